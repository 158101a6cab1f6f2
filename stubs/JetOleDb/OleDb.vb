' Stands in for the Jet 4.0 OLE DB provider's System.Data.OleDb classes that a VB project names:
' compiled into the project, thin over the stand-in in JetOleDb.dll, which does the work.
Namespace Global.System.Data.OleDb
    Friend Class OleDbConnection
        Inherits JetOleDb.JetConnection
    End Class

    Friend Class OleDbCommand
        Inherits JetOleDb.JetCommand
        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(MyBase.ExecuteReader())
        End Function
    End Class

    Friend Class OleDbDataReader
        Inherits JetOleDb.JetDataReader
        Public Sub New(ByVal reader As JetOleDb.JetDataReader)
            MyBase.New(reader)
        End Sub
    End Class
End Namespace
