// Stands in for the Jet 4.0 OLE DB provider: Jet SQL turned into SQLite SQL, parameter values
// bound as Jet would store them, and Jet's DateDiff, Now, Year and Month as SQLite functions.
// Dates are stored as text "yyyy-MM-dd HH:mm:ss", which sorts and compares in time order.
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Globalization;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace JetOleDb
{
    internal static class JetSql
    {
        const string DateForm = "yyyy-MM-dd HH:mm:ss";
        static readonly Regex Tokens = new Regex(@"'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|@@\w+|\d+(?:\.\d+)?|\w+|<>|<=|>=|!=|\S");
        static readonly Regex DateText = new Regex(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$");
        static readonly string[] Comparisons = { "=", "<>", "!=", "<", ">", "<=", ">=" };
        static readonly string[] TextTypes = { "text", "memo", "varchar", "char", "longtext" };

        internal static bool IsDate(string text) { return DateText.IsMatch(text); }

        // Rewrites what SQLite lacks: SELECT TOP n (LIMIT n), @@IDENTITY (last_insert_rowid()),
        // '&' and '+' beside a string literal ('||'), and in CREATE TABLE int IDENTITY(1,1) (an
        // autoincrement key). Text compares ignore case: a string literal or text parameter
        // right of a comparison, and text columns that CREATE TABLE makes, get COLLATE NOCASE.
        internal static string Translate(string sql, JetParameterCollection parameters, SqliteParameterCollection bound)
        {
            var tokens = new List<string>();
            foreach (Match match in Tokens.Matches(sql)) tokens.Add(match.Value);
            bool create = tokens.Count > 0 && Is(tokens[0], "CREATE");
            var output = new List<string>();
            string top = null;
            for (int i = 0; i < tokens.Count; i++)
            {
                string token = tokens[i], before = i > 0 ? tokens[i - 1] : "", after = i + 1 < tokens.Count ? tokens[i + 1] : "";
                bool compared = Array.IndexOf(Comparisons, before) >= 0;
                if (token == "?")
                {
                    if (bound.Count >= parameters.Count) throw new InvalidOperationException("No value given for one or more required parameters.");
                    object value = Bind(parameters[bound.Count]);
                    bound.Add(new SqliteParameter { Value = value });
                    output.Add(compared && value is string ? "? COLLATE NOCASE" : "?");
                }
                else if (token.StartsWith("'"))
                    output.Add(compared ? token + " COLLATE NOCASE" : token);
                else if (token == "&" || token == "+" && (before.StartsWith("'") || after.StartsWith("'")))
                    output.Add("||");
                else if (Is(token, "TOP") && (Is(before, "SELECT") || Is(before, "DISTINCT")) && i + 1 < tokens.Count)
                    top = tokens[++i];
                else if (Is(token, "@@IDENTITY"))
                    output.Add("last_insert_rowid()");
                else if (create && Is(token, "IDENTITY"))
                {
                    output[output.Count - 1] = "INTEGER PRIMARY KEY AUTOINCREMENT";
                    if (after == "(") while (tokens[i] != ")") i++;
                }
                else if (create && Array.IndexOf(TextTypes, token.ToLowerInvariant()) >= 0 && before != "(" && before != ",")
                {
                    output.Add(token);
                    if (after == "(") while (tokens[i] != ")") output.Add(tokens[++i]);
                    output.Add("COLLATE NOCASE");
                }
                else
                    output.Add(token);
            }
            return string.Join(" ", output) + (top != null ? " LIMIT " + top : "");
        }

        static bool Is(string token, string word) { return string.Equals(token, word, StringComparison.OrdinalIgnoreCase); }

        // Dates (and values of date parameters) as sortable text; a DBDate keeps the day only.
        static object Bind(JetParameter parameter)
        {
            object value = parameter.Value;
            if (value == null || value is DBNull) return DBNull.Value;
            var type = parameter.OleDbType;
            if (type == OleDbType.Date || type == OleDbType.DBDate || type == OleDbType.DBTimeStamp)
                try { value = Convert.ToDateTime(value); }
                catch (FormatException e) { throw new InvalidCastException("Failed to convert parameter value from a " + value.GetType().Name + " to a DateTime.", e); }
            if (value is DateTime)
                return (type == OleDbType.DBDate ? ((DateTime)value).Date : (DateTime)value).ToString(DateForm, CultureInfo.InvariantCulture);
            if (value is Enum) return Convert.ToInt64(value);
            // Text in a whole-number parameter becomes a number, as Jet converts it (Year(x) = ?).
            if (value is string && (type == OleDbType.Integer || type == OleDbType.BigInt || type == OleDbType.SmallInt)) return Convert.ToInt64(value, CultureInfo.InvariantCulture);
            return value;
        }

        static DateTime ToDate(object value)
        {
            var text = value as string;
            return text != null ? DateTime.Parse(text) : DateTime.FromOADate(Convert.ToDouble(value));
        }

        internal static void RegisterFunctions()
        {
            SqliteFunction.RegisterFunction(typeof(DateDiffFunction));
            SqliteFunction.RegisterFunction(typeof(NowFunction));
            SqliteFunction.RegisterFunction(typeof(YearFunction));
            SqliteFunction.RegisterFunction(typeof(MonthFunction));
        }

        // DateDiff counts the boundaries of the interval passed between the two dates, as Jet does:
        // 'd' counts midnights, 'm' month starts, 'w' whole weeks of days.
        [SqliteFunction(Name = "DATEDIFF", Arguments = 3, FuncType = FunctionType.Scalar)]
        class DateDiffFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (args[1] is DBNull || args[2] is DBNull) return DBNull.Value;
                string interval = Convert.ToString(args[0]).ToLowerInvariant();
                long count = Units(interval, ToDate(args[2])) - Units(interval, ToDate(args[1]));
                return interval == "w" ? count / 7 : count;
            }

            static long Units(string interval, DateTime date)
            {
                switch (interval)
                {
                    case "yyyy": return date.Year;
                    case "q": return date.Year * 4 + (date.Month - 1) / 3;
                    case "m": return date.Year * 12 + date.Month - 1;
                    case "h": return date.Ticks / TimeSpan.TicksPerHour;
                    case "n": return date.Ticks / TimeSpan.TicksPerMinute;
                    case "s": return date.Ticks / TimeSpan.TicksPerSecond;
                    default: return date.Ticks / TimeSpan.TicksPerDay;
                }
            }
        }

        [SqliteFunction(Name = "NOW", Arguments = 0, FuncType = FunctionType.Scalar)]
        class NowFunction : SqliteFunction
        {
            public override object Invoke(object[] args) { return DateTime.Now.ToString(DateForm, CultureInfo.InvariantCulture); }
        }

        [SqliteFunction(Name = "YEAR", Arguments = 1, FuncType = FunctionType.Scalar)]
        class YearFunction : SqliteFunction
        {
            public override object Invoke(object[] args) { return args[0] is DBNull ? (object)DBNull.Value : ToDate(args[0]).Year; }
        }

        [SqliteFunction(Name = "MONTH", Arguments = 1, FuncType = FunctionType.Scalar)]
        class MonthFunction : SqliteFunction
        {
            public override object Invoke(object[] args) { return args[0] is DBNull ? (object)DBNull.Value : ToDate(args[0]).Month; }
        }
    }
}
