Imports System.Net
Imports IxlaVik.BRITEREXComponents
Imports AlreZa.AlreZa
Imports AlreZa.AlreZa.CAMFIO

''' <summary>
''' Starts the SQL Server stand-in (bin/SqlServer.exe) on a free port and a new folder, and makes
''' the BRITEREX database on it with CSession.CreateSQLDatabase from a copy of BRITEREXEmpty.mdb.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable
    ''' <summary>
    ''' "host,port" is the form SqlClient takes for a server with a given port.
    ''' </summary>
    Public ReadOnly Server As String
    ''' <summary>
    ''' A unique data folder for this server, deleted in Dispose.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "SqlServer" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A new Access database from which CreateSQLDatabase builds the server's copy.
    ''' </summary>
    Public ReadOnly Local As String = Databases.NewDatabase()
    ''' <summary>
    ''' Created and Texts record the result of the first Create, which the constructor runs once,
    ''' for a test to check later.
    ''' </summary>
    Public ReadOnly Created As Boolean
    Public ReadOnly Texts As List(Of String)
    Private ReadOnly m_Process As Process

    Public Sub New()
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Server = "127.0.0.1," & port
        Dim info As New ProcessStartInfo("mono", Path.Combine(Programs.BinDir, "SqlServer.exe") & " " & port & " " & m_Folder)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        m_Process = Process.Start(info)
        m_Process.StandardOutput.ReadLine()
        ' The success box that Create shows is answered "OK", and its text is kept.
        Using boxes As New MessageBoxes()
            Created = Create()
            Texts = boxes.Texts
        End Using
    End Sub

    ''' <summary>
    ''' Works from a session on the local copy with Windows authentication off, and builds the
    ''' database on Server with login sa and an empty password. Tests call it again to reach the
    ''' overwrite question.
    ''' </summary>
    Public Function Create() As Boolean
        Dim s = Databases.OpenSession(Local)
        s.WinAuth = False
        Return s.CreateSQLDatabase(Local, "Admin", "", Server, "sa", "")
    End Function

    ' A session as a caller opens one on SQL Server with a SQL login, logged in as Administrator.
    Public Function OpenSession() As CSession
        ' SqlDb mode with a SQL login instead of Windows authentication.
        Dim s As New CSession With {.AdoMode = CAMFADO.ADOMODE.SqlDb, .WinAuth = False}
        s.ConnectionString("BRITEREX", "sa", "", Server)
        Assert.True(s.CheckUser("Administrator", ""))
        Return s
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and waited for before its folder is deleted.
        m_Process.Kill()
        m_Process.WaitForExit()
        Directory.Delete(m_Folder, True)
    End Sub
End Class

''' <summary>
''' SqlDb mode on the SQL Server stand-in: the database made from the script in SQL_SCRIPT, the
''' library's writes and reads through SqlClient, and CAMFIO's Access export and import.
''' </summary>
Public Class SqlServerTests
    Implements IClassFixture(Of SqlServerFixture)
    ''' <summary>
    ''' Through IClassFixture, xUnit builds one fixture for the class, so every test here shares one
    ''' server and database.
    ''' </summary>
    Private ReadOnly m_Server As SqlServerFixture
    Private ReadOnly s As CSession

    Public Sub New(ByVal server As SqlServerFixture)
        m_Server = server
        ' Each test instance opens its own session on the shared server.
        s = server.OpenSession()
    End Sub

    <Fact>
    Public Sub CreateSQLDatabaseMakesTheDatabaseAndAsksBeforeOverwritingIt()
        Assert.True(m_Server.Created)
        Assert.Equal({"The MS SQL Server database was created successfully."}, m_Server.Texts)
        Assert.Equal("Administrator", s.UserName)
        ' A second Create finds the database and asks before overwriting; "No" makes it return
        ' False after one box.
        Using boxes As New MessageBoxes("No")
            Assert.False(m_Server.Create())
            Assert.StartsWith("The selected MS SQL Server already contains BRITEREX database.", Assert.Single(boxes.Texts))
        End Using
        ' The two helpers run at once, each clicking only its own caption: "Yes" for the question
        ' and "OK" for the success box.
        Using yes As New MessageBoxes("Yes"), ok As New MessageBoxes()
            Assert.True(m_Server.Create())
        End Using
        ' After the database is made again, the Administrator login still works.
        Assert.True(m_Server.OpenSession().IsAdministrator)
    End Sub

    <Fact>
    Public Sub ContactWithBirthdayIsAddedLoadedUpdatedAndDeleted()
        Dim contacts As New CContacts(s)
        Dim c As New CContact With {.FolderID = 1, .FirstName = "Ann", .LastName = "Lee", .BirthDate = #3/3/1990#}
        ' Add returns the new ID and also sets c.ID.
        Dim id = contacts.Add(c)
        Assert.Equal(id, c.ID)
        Dim events As New CEvents(s)
        ' A contact with a birth date gets a linked event, found by EVE_LinkID, whose StartDate is
        ' the birth date.
        Assert.True(events.LoadEventsWithCriteria("EVE_LinkID=" & c.ID))
        Assert.Equal(#3/3/1990#, CType(Assert.Single(events), CEvent).StartDate)
        Dim l = contacts.Load(c.ID)
        Assert.Equal({"Lee", "Ann"}, {l.LastName, l.FirstName})
        l.LastName = "Lim"
        Assert.True(contacts.Update(l))
        Assert.Equal("Lim", contacts.Load(c.ID).LastName)
        contacts.Delete(c.ID)
        Assert.Null(contacts.Load(c.ID))
        ' Deleting the contact also removes its birthday event; the load still returns True with
        ' no rows.
        Assert.True(events.LoadEventsWithCriteria("EVE_LinkID=" & c.ID))
        Assert.Empty(events)
    End Sub

    <Fact>
    Public Sub EventsLoadByDayAndContactsStepInOrder()
        Dim events As New CEvents(s)
        ' Two events on different days, so the Date overload below must pick by day.
        For Each start In {#9/1/2025 10:00:00 AM#, #9/2/2025 9:00:00 AM#}
            events.Add(New CEvent With {.FolderID = 700, .EventText = "Day " & start.Day, .StartDate = start, .EndDate = start.AddHours(1), .EType = "E"})
        Next
        Assert.True(events.LoadEventsWithCriteria(#9/2/2025#))
        Assert.Equal("Day 2", CType(Assert.Single(events), CEvent).EventText)

        Dim contacts As New CContacts(s)
        ' The contacts are added as B, A, C, so navigation by CNT_LastName has to sort by name.
        Dim added = {"B", "A", "C"}.Select(Function(name) New CContact With {.FolderID = 701, .LastName = name}).ToList()
        added.ForEach(Sub(c) contacts.AddContacts(c))
        Dim first = contacts.GotoFirst(added(0), "CNT_LastName")
        ' From A the next contact is B, and from B (added(0)) the next is C.
        Assert.Equal({"A", "B", "C"}, {first.LastName, contacts.GotoNext(first, "CNT_LastName").LastName, contacts.GotoNext(added(0), "CNT_LastName").LastName})
        ' There is no contact after C, so GotoNext gives Nothing.
        Assert.Null(contacts.GotoNext(added(2), "CNT_LastName"))
    End Sub

    <Fact>
    Public Sub EveryNowBecomesGetDate()
        Dim command As New CAMFADO.Command(CAMFADO.ADOMODE.SqlDb)
        command.Connection = s.Connect2Database()
        ' In SqlDb mode, executing the command rewrites each Now() into GetDate() in CommandText
        ' itself, as the next assertion reads it back.
        command.CommandText = "SELECT COUNT(*) FROM Users WHERE Now() >= Now()"
        command.ExecuteScalar()
        Assert.Equal("SELECT COUNT(*) FROM Users WHERE GetDate() >= GetDate()", command.CommandText)
    End Sub

    <Fact>
    Public Sub FolderExportedToAccessImportsBack()
        Dim io As New CAMFIO(s)
        Dim folders As New CFolders(s)
        ' Both folders hang under the main notes folder.
        Dim source As New CFolder With {.Name = "Export", .ItemsType = CFolder.FolderType.FT_NOTES, .ParentID = folders.GetMainFolderID(CFolder.FolderType.FT_NOTES)}
        folders.Add(source)
        Dim target As New CFolder With {.Name = "Import", .ItemsType = CFolder.FolderType.FT_NOTES, .ParentID = source.ParentID}
        folders.Add(target)
        Dim notes As New CNotes(s)
        ' A unique title makes the later load find only this test's notes in the shared database.
        Dim title = "Plan " & Guid.NewGuid().ToString("N")
        notes.Add(New CNote With {.FolderID = source.ID, .Title = title, .Text = "Write it"})
        Dim file = Path.Combine(Path.GetTempPath(), "SqlServer" & Guid.NewGuid().ToString("N") & ".mdb")
        Using boxes As New MessageBoxes()
            ' One export box and one import box are shown, each reporting a count of 1.
            Assert.True(io.ExportFolder2File(source, file, EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL))
            Assert.True(io.ImportFile2Folder(target, file, IMPORT_FILE_FORMAT.IMP_MDB))
            Assert.Equal({"Successfully exported 1 items.", "Successfully imported 1 items. Errors on importing 0 items."}, boxes.Texts)
        End Using
        ' The Access import keeps the file's folder IDs: the copy comes back beside the note.
        notes.LoadNotesWithCriteria1("NOT_Title='" & title & "'")
        ' Both the original note and the imported copy come back with the note's text.
        Assert.Equal({"Write it", "Write it"}, notes.Cast(Of CNote).Select(Function(n) n.Text))
    End Sub
End Class
