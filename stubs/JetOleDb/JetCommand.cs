// Stands in for the Jet 4.0 OLE DB provider: commands with positional "?" parameters, their
// readers, and a data adapter with a command builder, over the SQLite connection of JetConnection.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using Mono.Data.Sqlite;

namespace JetOleDb
{
    public class JetCommand
    {
        public JetCommand() { }
        public JetCommand(string commandText, JetConnection connection)
        {
            CommandText = commandText;
            Connection = connection;
        }

        public string CommandText { get; set; }
        /// <summary>
        /// CommandType is stored and never read, so the text always runs as SQL, unlike
        /// OleDbCommand, which also runs StoredProcedure and TableDirect commands.
        /// </summary>
        public CommandType CommandType { get; set; }
        public JetConnection Connection { get; set; }
        public JetTransaction Transaction { get; set; }
        readonly JetParameterCollection parameters = new JetParameterCollection();
        public JetParameterCollection Parameters { get { return parameters; } }

        internal SqliteCommand Prepare()
        {
            var db = Connection.Database;
            // A command with no Transaction still runs on a connection with a pending transaction,
            // inside the open savepoint, unlike OleDbCommand, which throws
            // InvalidOperationException in that case.
            if (Transaction != null) Transaction.Start();
            var command = db.Sqlite.CreateCommand();
            command.CommandText = JetSql.Translate(CommandText, parameters, command.Parameters);
            return command;
        }

        public int ExecuteNonQuery()
        {
            using (var command = Prepare()) return command.ExecuteNonQuery();
        }

        public JetDataReader ExecuteReader() { return ExecuteReader(CommandBehavior.Default); }

        /// <summary>
        /// Only CloseConnection is acted on here; SchemaOnly, SingleRow and the other behaviors are
        /// ignored, unlike OleDbCommand, which honors them.
        /// </summary>
        public JetDataReader ExecuteReader(CommandBehavior behavior)
        {
            var reader = Prepare().ExecuteReader();
            return new JetDataReader(reader, Connection.Database, behavior == CommandBehavior.CloseConnection ? Connection : null);
        }

        public object ExecuteScalar()
        {
            var reader = ExecuteReader();
            try { return reader.Read() ? reader[0] : null; }
            finally { reader.Close(); }
        }
    }

    public class JetParameter
    {
        public string ParameterName { get; set; }
        public OleDbType OleDbType { get; set; }
        public object Value { get; set; }
    }

    // Parameters bind by position to the "?" markers; those past the last marker are not used.
    public class JetParameterCollection
    {
        readonly List<JetParameter> list = new List<JetParameter>();

        public JetParameter Add(string parameterName, OleDbType oleDbType)
        {
            var parameter = new JetParameter { ParameterName = parameterName, OleDbType = oleDbType };
            list.Add(parameter);
            return parameter;
        }

        public JetParameter this[int index] { get { return list[index]; } }
        public int Count { get { return list.Count; } }
        public void Clear() { list.Clear(); }
    }

    public class JetDataReader
    {
        SqliteDataReader reader;
        readonly JetDatabase db;
        readonly JetConnection closes;

        internal JetDataReader(SqliteDataReader reader, JetDatabase db, JetConnection closes)
        {
            this.reader = reader;
            this.db = db;
            this.closes = closes;
            db.Hold();
        }

        // Takes over another reader, for the System.Data.OleDb class that a project compiles in.
        protected JetDataReader(JetDataReader from)
        {
            reader = from.reader;
            db = from.db;
            closes = from.closes;
            from.reader = null;
        }

        /// <summary>
        /// After Close the inner reader is null, so Read throws NullReferenceException here, unlike
        /// OleDbDataReader, which throws InvalidOperationException.
        /// </summary>
        public bool Read() { return reader.Read(); }

        // Dates come back as DateTime: a date column's text, and an expression's text in the stored
        // date form (MAX(date), Now()).
        public object this[int ordinal]
        {
            get
            {
                object value;
                try { value = reader.GetValue(ordinal); }
                catch (FormatException) { return DateTime.Parse(reader.GetString(ordinal)); }
                var text = value as string;
                if (text != null && reader.GetDataTypeName(ordinal) == "" && JetSql.IsDate(text)) return DateTime.Parse(text);
                // Whole numbers come back as Int32, Jet's Long Integer (AutoNumber keys too).
                if (value is long && (long)value >= int.MinValue && (long)value <= int.MaxValue) return (int)(long)value;
                return value;
            }
        }

        public object this[string name] { get { return this[reader.GetOrdinal(name)]; } }
        public int GetInt32(int ordinal) { return Convert.ToInt32(this[ordinal]); }
        public DateTime GetDateTime(int ordinal) { return (DateTime)this[ordinal]; }
        public bool IsDBNull(int ordinal) { return reader.IsDBNull(ordinal); }

        public void Close()
        {
            if (reader == null) return;
            reader.Close();
            reader = null;
            db.Release();
            if (closes != null) closes.Close();
        }
    }

    // Fill and Update open the connection when it is closed and close it again, as a data adapter does.
    public class JetDataAdapter
    {
        readonly JetCommand select;
        internal readonly SqliteDataAdapter Inner = new SqliteDataAdapter();
        internal SqliteCommandBuilder Builder;

        public JetDataAdapter(string selectCommandText, JetConnection selectConnection)
        {
            select = new JetCommand(selectCommandText, selectConnection);
        }

        public int Fill(DataSet dataSet, string srcTable) { return Run(() => Inner.Fill(dataSet, srcTable)); }

        public int Update(DataSet dataSet, string srcTable) { return Run(() => Inner.Update(dataSet, srcTable)); }

        int Run(Func<int> work)
        {
            var connection = select.Connection;
            bool wasClosed = !connection.IsOpen;
            if (wasClosed) connection.Open();
            try
            {
                // The SQLite connection is new when the file was closed in between.
                if (Inner.SelectCommand == null || Inner.SelectCommand.Connection != connection.Database.Sqlite)
                {
                    Inner.SelectCommand = select.Prepare();
                    if (Builder != null) Builder.RefreshSchema();
                }
                return work();
            }
            finally
            {
                if (wasClosed) connection.Close();
            }
        }
    }

    public class JetCommandBuilder
    {
        public JetCommandBuilder(JetDataAdapter adapter)
        {
            adapter.Builder = new SqliteCommandBuilder(adapter.Inner);
        }
    }
}
