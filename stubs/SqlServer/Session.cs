// Stands in for Microsoft SQL Server: a session's database and transaction, and T-SQL run on the
// Jet stand-in's engine (JetOleDb), turned into the Jet SQL that the engine takes.
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using JetOleDb;

namespace SqlServer
{
    static class Server
    {
        internal static string Folder;
        // Requests run one at a time: the sessions share the engine's connection to a file.
        internal static readonly object Lock = new object();
        internal static readonly List<Session> Sessions = new List<Session>();

        // A database NAME is the file NAME.mdf in the folder, its name matched without regard to case.
        internal static string FileOf(string name)
        {
            return Directory.GetFiles(Folder, "*.mdf").FirstOrDefault(f => string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase));
        }

        internal static string[] Names() { return Directory.GetFiles(Folder, "*.mdf").Select(Path.GetFileNameWithoutExtension).ToArray(); }
    }

    class Result
    {
        internal List<Column> Columns;
        internal List<object[]> Rows = new List<object[]>();
        internal ushort Command;
        internal long Count;
        internal string NewDatabase, OldDatabase;
    }

    class Session
    {
        static readonly Regex Tokens = new Regex(@"--[^\n]*|N?'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|@@?\w+|\w+(?:\s*\.\s*\w*)*|\s+|\S");
        static readonly Dictionary<string, string> DateParts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "d", "d" }, { "dd", "d" }, { "day", "d" }, { "dy", "d" }, { "y", "d" }, { "w", "d" }, { "dw", "d" }, { "weekday", "d" }, { "yyyy", "yyyy" }, { "yy", "yyyy" }, { "year", "yyyy" }, { "q", "q" }, { "qq", "q" }, { "quarter", "q" },
            { "m", "m" }, { "mm", "m" }, { "month", "m" }, { "wk", "w" }, { "ww", "w" }, { "week", "w" },
            { "h", "h" }, { "hh", "h" }, { "hour", "h" }, { "n", "n" }, { "mi", "n" }, { "minute", "n" }, { "s", "s" }, { "ss", "s" }, { "second", "s" }
        };
        internal string Database;
        string loginDatabase;
        JetConnection connection;
        JetTransaction transaction;

        internal void Login(string database)
        {
            if (Server.FileOf(database) == null) throw new SqlError(4060, "Database '" + database + "' does not exist.");
            Database = loginDatabase = database;
            Server.Sessions.Add(this);
        }

        // A connection taken again from the client's pool starts over in the login's database.
        internal void Reset()
        {
            if (transaction != null) transaction.Rollback();
            Detach();
            Database = loginDatabase;
        }

        internal void Close()
        {
            Reset();
            Server.Sessions.Remove(this);
        }

        void Detach()
        {
            transaction = null;
            if (connection != null) connection.Close();
            connection = null;
        }

        JetConnection Connection
        {
            get
            {
                if (connection != null) return connection;
                var file = Server.FileOf(Database);
                if (file == null) throw new SqlError(911, "Database '" + Database + "' does not exist.");
                connection = new JetConnection("Data Source=" + file);
                connection.Open();
                return connection;
            }
        }

        internal void Begin()
        {
            if (transaction != null) throw new SqlError(50000, "A transaction is already open.");
            transaction = Connection.BeginTransaction();
        }

        internal void End(bool rollback)
        {
            if (transaction == null) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            if (rollback) transaction.Rollback(); else transaction.Commit();
            transaction = null;
        }

        // T-SQL to Jet SQL: @name parameters become "?" bound in order, N'..' plain literals,
        // GetDate() Now(), a bare DateDiff datepart Jet's quoted interval, master.dbo.sysdatabases
        // the list of databases; comments go. CREATE/DROP DATABASE, USE and IF [NOT] EXISTS run here.
        internal Result Execute(string sql, Dictionary<string, object> parameters)
        {
            var text = new StringBuilder();
            var values = new List<object>();
            var tokens = Tokens.Matches(sql).Cast<Match>().Select(m => m.Value).ToList();
            for (int i = 0; i < tokens.Count; i++)
            {
                string token = tokens[i];
                if (token.StartsWith("--")) continue;
                if (token.StartsWith("N'")) token = token.Substring(1);
                else if (token.StartsWith("@") && !token.StartsWith("@@"))
                {
                    object value;
                    if (!parameters.TryGetValue(token, out value)) throw new SqlError(137, "Must declare the scalar variable \"" + token + "\".");
                    values.Add(value);
                    token = "?";
                }
                else if (Is(token, "GetDate")) token = "Now";
                else if (Is(token, "DateDiff") && Next(tokens, i) == "(" && DateParts.ContainsKey(Next(tokens, At(tokens, i))))
                {
                    i = At(tokens, At(tokens, i));
                    text.Append("DateDiff('" + DateParts[tokens[i]] + "'");
                    continue;
                }
                else if (Regex.IsMatch(token, @"^(master\s*\.\s*(dbo)?\s*\.\s*)?sysdatabases$", RegexOptions.IgnoreCase))
                    token = "(SELECT column1 AS name FROM (VALUES " + string.Join(", ", Server.Names().Select(n => "('" + n.Replace("'", "''") + "')")) + "))";
                // A sysdatabases reference has just become a one-column list with only name,
                // whereas SQL Server's sysdatabases view has more columns, such as dbid.
                text.Append(token);
            }
            sql = text.ToString().Trim();
            var words = sql.Split((char[])null, 4, StringSplitOptions.RemoveEmptyEntries);
            string first = words.Length > 0 ? words[0].ToUpperInvariant() : "";
            if (first == "") return new Result();
            if (first == "IF") return If(sql, values);
            if (first == "USE") return Use(Name(words[1]));
            if ((first == "CREATE" || first == "DROP") && words.Length > 2 && Is(words[1], "DATABASE")) return DatabaseStatement(first == "CREATE", Name(words[2]));
            return Run(sql, values);
        }

        Result Run(string sql, List<object> values)
        {
            var command = new JetCommand(sql, Connection) { Transaction = transaction };
            foreach (var value in values) command.Parameters.Add("", OleDbType.Variant).Value = value;
            var result = new Result();
            var sqlite = command.Prepare().ExecuteReader();
            var reader = new JetDataReader(sqlite, command.Connection.Database, null);
            try
            {
                if (sqlite.FieldCount > 0)
                {
                    while (reader.Read())
                    {
                        var row = new object[sqlite.FieldCount];
                        for (int i = 0; i < row.Length; i++) row[i] = reader[i];
                        result.Rows.Add(row);
                    }
                    result.Columns = Enumerable.Range(0, sqlite.FieldCount).Select(i => Column.Of(sqlite.GetName(i), sqlite.GetDataTypeName(i), result.Rows.Select(r => r[i]))).ToList();
                    result.Command = 0xC1;
                    result.Count = result.Rows.Count;
                }
            }
            finally { reader.Close(); }
            string first = sql.Split((char[])null, 2, StringSplitOptions.RemoveEmptyEntries)[0].ToUpperInvariant();
            if (first == "INSERT" || first == "UPDATE" || first == "DELETE")
            {
                result.Command = (ushort)(first == "INSERT" ? 0xC3 : first == "UPDATE" ? 0xC5 : 0xC4);
                result.Count = sqlite.RecordsAffected;
            }
            return result;
        }

        // IF [NOT] EXISTS (query) statement
        Result If(string sql, List<object> values)
        {
            var match = Regex.Match(sql, @"^IF\s+(NOT\s+)?EXISTS\s*\(", RegexOptions.IgnoreCase);
            // SQL Server's IF takes any Boolean condition; here anything other than IF [NOT]
            // EXISTS (query) fails with error 156.
            if (!match.Success) throw new SqlError(156, "Only IF [NOT] EXISTS (query) statement is supported.");
            int depth = 1, end = match.Length;
            for (; depth > 0; end++) depth += sql[end] == '(' ? 1 : sql[end] == ')' ? -1 : 0;
            string query = sql.Substring(match.Length, end - 1 - match.Length);
            int marks = query.Count(c => c == '?');
            bool exists = Run(query, values.Take(marks).ToList()).Rows.Count > 0;
            if (exists == match.Groups[1].Success) return new Result();
            // The statement after the condition runs with no parameters, so any @name in it fails
            // with error 137, although SQL Server lets the whole batch use the sp_executesql
            // parameters.
            return Execute(sql.Substring(end), new Dictionary<string, object>());
        }

        Result Use(string name)
        {
            var file = Server.FileOf(name);
            if (file == null) throw new SqlError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
            if (transaction != null) throw new SqlError(50000, "USE is not allowed in a transaction.");
            Detach();
            var result = new Result { OldDatabase = Database, NewDatabase = Path.GetFileNameWithoutExtension(file) };
            Database = result.NewDatabase;
            return result;
        }

        // A dropped database's sessions let go of its file and stay in it by name, as in a new one
        // made with that name.
        Result DatabaseStatement(bool create, string name)
        {
            var file = Server.FileOf(name);
            if (create)
            {
                if (file != null) throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                File.Create(Path.Combine(Server.Folder, name + ".mdf")).Close();
            }
            else
            {
                if (file == null) throw new SqlError(3701, "Cannot drop the database '" + name + "', because it does not exist.");
                // Sessions still in the database are detached and its file is deleted, whereas SQL
                // Server refuses to drop a database that is in use.
                foreach (var session in Server.Sessions)
                    if (string.Equals(session.Database, name, StringComparison.OrdinalIgnoreCase)) session.Detach();
                File.Delete(file);
            }
            return new Result();
        }

        // The next token that is not white space, and its index.
        static int At(List<string> tokens, int i)
        {
            do i++; while (i < tokens.Count && tokens[i].Trim() == "");
            return i;
        }

        static string Next(List<string> tokens, int i) { i = At(tokens, i); return i < tokens.Count ? tokens[i] : ""; }

        static string Name(string word) { return word.Trim('[', ']', ';'); }

        static bool Is(string token, string word) { return string.Equals(token, word, StringComparison.OrdinalIgnoreCase); }
    }

    // A result column's TDS type: by the column's declared type, else by its first value.
    class Column
    {
        internal static readonly DateTime Epoch = new DateTime(1900, 1, 1);
        internal string Name;
        internal byte Type, Length;

        internal static Column Of(string name, string declared, IEnumerable<object> values)
        {
            declared = declared.ToLowerInvariant();
            object sample = values.FirstOrDefault(v => !(v is DBNull));
            // Decimal, numeric and money columns go out as 8-byte float (0x6D), and any type not
            // matched below goes out as nvarchar(max); SQL Server sends each column in its own
            // type.
            var column = new Column { Name = name, Type = 0xE7 };
            if (declared == "bit" || declared == "" && sample is bool) { column.Type = 0x68; column.Length = 1; }
            else if (declared.Contains("int") || declared == "" && (sample is long || sample is int))
            { column.Type = 0x26; column.Length = (byte)(declared == "smallint" ? 2 : declared == "int" ? 4 : 8); }
            else if (declared.Contains("date") || declared == "" && sample is DateTime) { column.Type = 0x6F; column.Length = 8; }
            else if (Regex.IsMatch(declared, "real|float|double|decimal|numeric|money") || declared == "" && (sample is double || sample is decimal)) { column.Type = 0x6D; column.Length = 8; }
            else if (Regex.IsMatch(declared, "image|blob|binary") || declared == "" && sample is byte[]) column.Type = 0xA5;
            return column;
        }

        internal static void Write(Stream to, Column column, object value)
        {
            bool isNull = value == null || value is DBNull;
            if (column.Type == 0xE7 || column.Type == 0xA5)
            {
                byte[] bytes = isNull ? null : column.Type == 0xA5 ? value as byte[] ?? Encoding.UTF8.GetBytes(value.ToString()) : Encoding.Unicode.GetBytes(Convert.ToString(value));
                Tds.Write(to, BitConverter.GetBytes(bytes == null ? -1L : bytes.Length));
                if (bytes == null) return;
                if (bytes.Length > 0) { Tds.Write(to, BitConverter.GetBytes(bytes.Length)); Tds.Write(to, bytes); }
                Tds.Write(to, BitConverter.GetBytes(0));
                return;
            }
            if (isNull) { to.WriteByte(0); return; }
            to.WriteByte(column.Length);
            switch (column.Type)
            {
                case 0x68: to.WriteByte((byte)(Convert.ToBoolean(value) ? 1 : 0)); break;
                case 0x6D: Tds.Write(to, BitConverter.GetBytes(Convert.ToDouble(value))); break;
                case 0x6F:
                    var date = Convert.ToDateTime(value);
                    Tds.Write(to, BitConverter.GetBytes((int)(date.Date - Epoch).TotalDays));
                    Tds.Write(to, BitConverter.GetBytes((uint)Math.Round(date.TimeOfDay.TotalMilliseconds * 3 / 10)));
                    break;
                default:
                    long number = Convert.ToInt64(value);
                    Tds.Write(to, column.Length == 2 ? BitConverter.GetBytes((short)number) : column.Length == 4 ? BitConverter.GetBytes((int)number) : BitConverter.GetBytes(number));
                    break;
            }
        }
    }
}
