// Stands in for the Jet 4.0 OLE DB provider: an Access file named by "Data Source=" is a SQLite
// file at that path. The connections of one process to one file share one SQLite connection, and
// a transaction begun while another is open is a savepoint inside it.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SqlServer")]
namespace JetOleDb
{
    // One open file. Open connections, open readers and taken savepoints each hold it; the SQLite
    // connection closes when the last lets go, so a connection's Close never breaks another's work.
    internal class JetDatabase
    {
        static readonly Dictionary<string, JetDatabase> open = new Dictionary<string, JetDatabase>();
        internal readonly SqliteConnection Sqlite;
        internal readonly List<JetTransaction> Savepoints = new List<JetTransaction>();
        readonly string path;
        int users;

        static JetDatabase() { JetSql.RegisterFunctions(); }

        JetDatabase(string path)
        {
            this.path = path;
            Sqlite = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, FailIfMissing = true }.ToString());
            Sqlite.Open();
        }

        internal static JetDatabase Attach(string path)
        {
            lock (open)
            {
                JetDatabase db;
                if (!open.TryGetValue(path, out db))
                {
                    if (!File.Exists(path)) throw new FileNotFoundException("Could not find file '" + path + "'.");
                    open[path] = db = new JetDatabase(path);
                }
                db.users++;
                return db;
            }
        }

        internal void Hold() { lock (open) users++; }

        internal void Release()
        {
            lock (open)
                if (--users == 0)
                {
                    open.Remove(path);
                    Sqlite.Dispose();
                }
        }

        internal void Run(string sql)
        {
            using (var command = Sqlite.CreateCommand())
            {
                command.CommandText = sql;
                command.ExecuteNonQuery();
            }
        }
    }

    public class JetConnection
    {
        JetDatabase db;

        public JetConnection() { }
        public JetConnection(string connectionString) { ConnectionString = connectionString; }

        // Provider, User ID and Jet OLEDB:Database Password are accepted and not used.
        public string ConnectionString { get; set; }

        internal bool IsOpen { get { return db != null; } }

        internal JetDatabase Database
        {
            get
            {
                if (db == null) throw new InvalidOperationException("The connection's current state is closed.");
                return db;
            }
        }

        public void Open()
        {
            Close();
            var keys = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            db = JetDatabase.Attach(Path.GetFullPath(((string)keys["Data Source"]).Replace('\\', '/')));
        }

        public void Close()
        {
            if (db == null) return;
            db.Release();
            db = null;
        }

        public JetCommand CreateCommand() { return new JetCommand(null, this); }

        public JetTransaction BeginTransaction() { return new JetTransaction(this); }
    }

    // The savepoint is taken when the first command runs in the transaction, so one begun and then
    // left without a statement holds nothing. Ending one also ends those taken inside it.
    public class JetTransaction
    {
        static int count;
        readonly JetConnection connection;
        JetDatabase db;
        string name;
        bool ended;

        internal JetTransaction(JetConnection connection) { this.connection = connection; }

        internal void Start()
        {
            if (name != null || ended) return;
            db = connection.Database;
            name = "jet" + ++count;
            db.Run("SAVEPOINT " + name);
            db.Savepoints.Add(this);
            db.Hold();
        }

        public void Commit() { End(false); }

        public void Rollback() { End(true); }

        void End(bool rollback)
        {
            ended = true;
            int at = db == null ? -1 : db.Savepoints.IndexOf(this);
            if (at < 0) return;
            if (rollback) db.Run("ROLLBACK TO " + name);
            db.Run("RELEASE " + name);
            while (db.Savepoints.Count > at)
            {
                db.Savepoints[at].ended = true;
                db.Savepoints.RemoveAt(at);
                db.Release();
            }
        }
    }
}
