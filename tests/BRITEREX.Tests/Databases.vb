Imports IxlaVik.BRITEREXComponents

' The library keeps its connection pool in shared fields, and message boxes are answered on the
' test's thread: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens a session as the library's caller does on a new copy of BRITEREXEmpty.mdb.
''' </summary>
Public Module Databases
    Public Function NewDatabase() As String
        Dim file = Path.Combine(Path.GetTempPath(), "BRITEREX" & Guid.NewGuid().ToString("N") & ".mdb")
        IO.File.Copy(Path.Combine(Programs.BinDir, "BRITEREXEmpty.mdb"), file)
        Return file
    End Function

    Public Function OpenSession(Optional ByVal file As String = Nothing, Optional ByVal user As String = "Administrator", Optional ByVal password As String = "") As CSession
        Dim session As New CSession
        session.AdoMode = CAMFADO.ADOMODE.OleDb
        session.ConnectionString(If(file, NewDatabase()), "Admin", "")
        session.set_cmds()
        Assert.True(session.CheckUser(user, password))
        Return session
    End Function
End Module
