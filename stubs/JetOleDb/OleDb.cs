// Stands in for the Jet 4.0 OLE DB provider's System.Data.OleDb classes that a C# project names:
// compiled into the project, thin over the stand-in in JetOleDb.dll, which does the work.
namespace System.Data.OleDb
{
    internal class OleDbConnection : JetOleDb.JetConnection
    {
        public OleDbConnection(string connectionString) : base(connectionString) { }
    }

    internal class OleDbCommand : JetOleDb.JetCommand
    {
        public OleDbCommand(string cmdText, OleDbConnection connection) : base(cmdText, connection) { }
        public new OleDbDataReader ExecuteReader(CommandBehavior behavior) { return new OleDbDataReader(base.ExecuteReader(behavior)); }
    }

    internal class OleDbDataReader : JetOleDb.JetDataReader
    {
        public OleDbDataReader(JetOleDb.JetDataReader reader) : base(reader) { }
    }

    internal class OleDbDataAdapter : JetOleDb.JetDataAdapter
    {
        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection) : base(selectCommandText, selectConnection) { }
    }

    internal class OleDbCommandBuilder : JetOleDb.JetCommandBuilder
    {
        public OleDbCommandBuilder(OleDbDataAdapter adapter) : base(adapter) { }
    }
}
