' Holds one database session: it builds and stores a connection string for either SQL Server or an
' Access file, opens new connections from it on request, and remembers the logged-in user after
' CheckUser matches a Users row. CheckUser, GetObjectID, GetDBInfo and GetContactIDByPhoneNumber
' all open through the parameterless Connect2Database. A connection string must therefore be set
' first, through the four-argument Connect2Database or ConnectionString overload. The user-based
' properties need a successful CheckUser. convertDatabase copies an older Access file into a fresh
' template table by table, rewriting links between records through sorted maps from old IDs to new
' ones. CreateSQLDatabase reads a script stored in an Access file and runs it batch by batch
' against a SQL Server.
Imports System.Data.OleDb
Imports System.Windows.Forms
Public Class CSession
    ''' <summary>
    ''' Nothing until CheckUser finds a matching row; DisconnecttUser resets it to Nothing.
    ''' </summary>
    Private m_User As CUser = Nothing
    ''' <summary>
    ''' Last string built by the four-argument Connect2Database or ConnectionString overload; the
    ''' parameterless Connect2Database opens with it, so it stays empty until one of those runs.
    ''' </summary>
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' These four keep the arguments of the last connection build. They are stored before the
    ''' string is assembled, so they hold the new values even when the open that follows fails.
    ''' </summary>
    Private m_DatabasePath As String = ""
    Private m_Server As String = ""
    Private m_DatabaseUser As String = ""
    Private m_DatabasePass As String = ""

    'ADO Mode property
    'SqlDb - if the application is working with MS SQL Server
    'OleDb - if the application is working with Access Database (MDB)
    Private m_AdoMode As CAMFADO.ADOMODE = CAMFADO.ADOMODE.SqlDb

    ''' <summary>
    ''' Changing the mode affects only strings built and commands created afterwards; a connection
    ''' string already stored is not rewritten.
    ''' </summary>
    Public Property AdoMode() As CAMFADO.ADOMODE
        Set(ByVal Value As CAMFADO.ADOMODE)
            m_AdoMode = Value
        End Set
        Get
            Return m_AdoMode
        End Get
    End Property
    'Windows Authentication
    'True - trust to the account under which the application is running
    'False - Sql authentication
    Private m_WinAuth As Boolean = True
    ''' <summary>
    ''' Read only while a SQL Server string is built; Access strings ignore it.
    ''' </summary>
    Public Property WinAuth() As Boolean
        Set(ByVal Value As Boolean)
            m_WinAuth = Value
        End Set
        Get
            Return m_WinAuth
        End Get
    End Property

    ''' <summary>
    ''' Requires a successful CheckUser: with m_User Nothing this getter throws
    ''' NullReferenceException, as do the other user-based getters below, so IsUserConnected is the
    ''' test to make first.
    ''' </summary>
    Public ReadOnly Property UserID() As Long
        Get
            Return m_User.ID
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return m_User.Name
        End Get
    End Property

    Public ReadOnly Property IsDataViewer() As Boolean
        Get
            Return m_User.IsDataViewer
        End Get
    End Property
    Public ReadOnly Property IsDataEditor() As Boolean
        Get
            Return m_User.IsDataEditor
        End Get
    End Property
    Public ReadOnly Property IsAdministrator() As Boolean
        Get
            Return m_User.IsAdministrator
        End Get
    End Property
    Public ReadOnly Property IsUserConnected() As Boolean
        Get
            If m_User Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property DatabasePath() As String
        Get
            Return m_DatabasePath
        End Get
    End Property
    Public ReadOnly Property Server() As String
        Get
            Return m_Server
        End Get
    End Property
    Public ReadOnly Property DatabaseUser() As String
        Get
            Return m_DatabaseUser
        End Get
    End Property
    Public ReadOnly Property DatabasePass() As String
        Get
            Return m_DatabasePass
        End Get
    End Property

    ''' <summary>
    ''' Opens a fresh connection from the stored string on each call, using the current mode and
    ''' m_AdoCacheMode, and leaves closing it to the caller. Any failure, including an empty stored
    ''' string, returns Nothing instead of throwing.
    ''' </summary>
    Public Function Connect2Database() As Object
        Try
            Dim objDB As New CAMFADO.Connection(m_AdoMode, m_AdoCacheMode)
            ' ConnectionString can only be assigned on a closed connection, and Close on one that
            ' is not open does nothing, so closing first lets the assignment go through.
            objDB.InnerConnection.Close()
            objDB.InnerConnection.ConnectionString = m_ConnectionString
            objDB.InnerConnection.Open()
            Connect2Database = objDB.InnerConnection
        Catch ex As Exception
            Connect2Database = Nothing
        End Try
    End Function
    Public Sub set_cmds()
        set_commands(Me)
    End Sub

    ''' <summary>
    ''' Stores the arguments, builds the string for the current mode, then opens a new connection
    ''' with it. Example: SqlDb with WinAuth, Server "SRV" and DatabaseName "Db1" gives
    ''' "server=SRV;Trusted_Connection=true;database=Db1". In Access mode Server and UserName are
    ''' ignored and the login is always Admin; a nonempty Password adds the Jet database password.
    ''' Failures are rethrown with a prefix, after the fields and stored string have already been
    ''' overwritten.
    ''' </summary>
    Public Function Connect2Database(ByRef DatabaseName As String, ByRef UserName As String, ByRef Password As String, Optional ByVal Server As String = "") As Object
        Try
            m_DatabasePath = DatabaseName
            m_Server = Server
            m_DatabaseUser = UserName
            m_DatabasePass = Password

            Dim objDB As New CAMFADO.Connection(m_AdoMode)
            If m_AdoMode = CAMFADO.ADOMODE.SqlDb Then
                If Me.WinAuth Then
                    'Connect to SQL Database
                    'trust to the account under which the application is running
                    m_ConnectionString = "server=" + Server + ";Trusted_Connection=true;database=" + DatabaseName
                Else
                    'Connect to SQL Database
                    'authenticate using the provided login and password
                    m_ConnectionString = "server=" + Server + ";Trusted_Connection=false;database=" + DatabaseName + ";user id=" + UserName + ";password=" + Password
                End If
            Else
                'Connect to Access Database
                m_ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName + ";User ID=Admin" & IIf(Password <> "", ";" + "Jet OLEDB:Database Password=" + Password, "")
            End If
            objDB.InnerConnection.close()
            objDB.InnerConnection.ConnectionString = m_ConnectionString
            objDB.InnerConnection.Open()
            Connect2Database = objDB.InnerConnection
        Catch ex As Exception
            Throw New Exception("CSession Connect2Database: " + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Opens with the given string without storing it, so the parameterless overload keeps using
    ''' the previous m_ConnectionString; the cache mode is not passed here.
    ''' </summary>
    Public Function Connect2Database(ByRef ConnectionString As String) As Object
        Try
            Dim objDB As New CAMFADO.Connection(m_AdoMode)
            objDB.InnerConnection.ConnectionString = ConnectionString
            objDB.InnerConnection.Open()
            Connect2Database = objDB.InnerConnection
        Catch ex As Exception
            Throw New Exception("CSession Connect2DatabaseCS: " + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored string as is; it is empty before any build.
    ''' </summary>
    Public Function ConnectionString() As String
        Try
            ConnectionString = m_ConnectionString
        Catch e As Exception
            Throw New Exception("CSession ConnectionString: " + e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds and stores the same strings as the four-argument Connect2Database and updates the
    ''' stored path, server and credentials, but opens nothing; a later parameterless
    ''' Connect2Database uses the result. Example: Access mode, DatabaseName "db.mdb" and Password
    ''' "" give "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=db.mdb;User ID=Admin".
    ''' </summary>
    Public Function ConnectionString(ByVal DatabaseName As String, ByVal UserName As String, ByVal Password As String, Optional ByVal Server As String = "") As String
        Try
            m_DatabasePath = DatabaseName
            m_Server = Server
            m_DatabaseUser = UserName
            m_DatabasePass = Password

            If m_AdoMode = CAMFADO.ADOMODE.SqlDb Then
                If Me.WinAuth Then
                    'Connect to SQL Database
                    'trust to the account under which the application is running
                    m_ConnectionString = "server=" + Server + ";Trusted_Connection=true;" + _
                                         "database=" + DatabaseName
                Else
                    'Connect to SQL Database
                    'authenticate using the provided login and password
                    m_ConnectionString = "server=" + Server + ";Trusted_Connection=false;" + _
                                         "database=" + DatabaseName + ";user id=" + UserName + ";password=" + Password
                End If
            Else
                'Connect to Access Database
                m_ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName + ";User ID=Admin" & IIf(Password <> "", "; Jet OLEDB:Database Password=" + Password, "")
            End If

            ConnectionString = m_ConnectionString
        Catch e As Exception
            Throw New Exception("CSession ConnectionString: " + e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Looks up a Users row by name and password through a new connection from the stored string.
    ''' On a match the first row loads m_User and the result is True. With no match it returns False
    ''' and leaves any earlier m_User in place. Errors are rethrown with a prefix.
    ''' </summary>
    Public Function CheckUser(ByRef strConnectName As String, ByRef strConnectPwd As String) As Boolean
        Dim rs As Object
        Dim objCommand As New CAMFADO.Command(m_AdoMode)
        Try
            CheckUser = False
            objCommand.Connection = Me.Connect2Database
            Dim strSQL As String
            ' The ? placeholders are bound by position, so the Name parameter has to be added
            ' before Password.
            strSQL = "SELECT * FROM Users WHERE USR_Name=? AND USR_Password=?"
            objCommand.CommandText = strSQL
            objCommand.Parameters.Add("Name", objCommand.GetAdoType(AMFADOType.briterexVarChar))
            objCommand.Parameters(0).Value = strConnectName
            objCommand.Parameters.Add("Password", objCommand.GetAdoType(AMFADOType.briterexVarChar))
            objCommand.Parameters(1).Value = strConnectPwd

            'execute sql
            rs = objCommand.ExecuteReader
            If rs.Read Then
                m_User = New CUser
                m_User.GetValuesFromRS(rs)
                CheckUser = True
            End If
        Catch e As Exception
            Throw New Exception("CUsers CheckUser: " + e.Message)
        Finally
            ' rs is still Nothing when the failure comes before ExecuteReader, hence the check.
            If rs IsNot Nothing Then rs.Close()
            rs = Nothing
            objCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Clearing m_User makes IsUserConnected False; the stored connection string is kept, so later
    ''' connections still open.
    ''' </summary>
    Public Function DisconnecttUser()
        Try
            m_User = Nothing
        Catch e As Exception
            Throw New Exception("CSession DisconnectUser: " + e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds one level only. Every row among the first folder_counter rows whose column 2 equals
    ''' parentId becomes a child of node1, labelled with column 4; children are not recursed into.
    ''' Column 3 is a 1-based image number: "2" selects image index 1 for both states. A non-numeric
    ''' value in column 2 or 3 makes CDbl throw.
    ''' </summary>
    Public Sub fill_treeview(ByVal parentId As Integer, ByVal node1 As TreeNode, ByVal ar_folders(,) As String, ByVal folder_counter As Integer)
        Dim node2 As TreeNode
        Dim I As Integer
        For I = 0 To folder_counter - 1
            If CDbl(ar_folders(I, 2)) = parentId Then
                'Add folder to the folders tree 
                node2 = node1.Nodes.Add(ar_folders(I, 4))
                'determine the folder image (normal/new)
                'and set the appropriate imageindex
                node2.ImageIndex = CDbl(ar_folders(I, 3)) - 1
                node2.SelectedImageIndex = CDbl(ar_folders(I, 3)) - 1
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Each map turns an ID read from the old file into the ID the new file assigned to the same
    ''' record; convertDatabase fills them and reads them back when later tables point to earlier
    ''' ones.
    ''' </summary>
    Private folders_map As New SortedList()
    Private tasks_map As New SortedList()
    Private contacts_map As New SortedList()
    Private recs_map As New SortedList()
    ''' <summary>
    ''' Translates an old folder ID into its new one. An ID with no entry makes IndexOfKey return
    ''' -1, and GetByIndex then throws ArgumentOutOfRangeException, which ends whichever table block
    ''' made the call.
    ''' </summary>
    Private Function get_new_folder_ID(ByVal Folder_ID As Integer) As Long

        get_new_folder_ID = folders_map.GetByIndex(folders_map.IndexOfKey(Folder_ID))
    End Function
    ''' <summary>
    ''' Used only by the parameterless Connect2Database, which passes it to the connection wrapper.
    ''' </summary>
    Public m_AdoCacheMode As Boolean = True
    ''' <summary>
    ''' Keeps the old file as a backup and overwrites the original with the empty template from the
    ''' startup folder. It then reads each table of the backup and adds its rows to the new file
    ''' through the collection classes. The order matters: folders, categories, contacts,
    ''' recurrences, tasks, events, notes, alarms, users. That way every map is filled before a
    ''' later table looks it up.
    ''' </summary>
    Public Sub convertDatabase(ByVal databaseFile As String, ByVal password As String)
        Dim ocn As New OleDbConnection
        Dim ocmd As New OleDbCommand

        Try
            'backup the database file
            Dim databackup As String = System.IO.Path.GetDirectoryName(databaseFile) + "\" + System.IO.Path.GetFileNameWithoutExtension(databaseFile) + "_old" + System.IO.Path.GetExtension(databaseFile)
            FileCopy(databaseFile, databackup)
            ' From here the original path holds only the template, so a failure before the copies
            ' finish leaves the data only in the backup.
            FileCopy((Application.StartupPath + "\" + "BRITEREXEmpty.mdb"), databaseFile)

            ' The reading connection points at the backup, opened with the same password used for
            ' the new file below.
            ocn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databackup + ";User ID=Admin" & IIf(password <> "", ";" + "Jet OLEDB:Database Password=" + password, "")
            ocn.Open()
            ocmd.Connection = ocn

            Dim ord As OleDbDataReader
            Dim sql As String
            Dim oSession As CSession
            Dim lngID As Long
            Dim lngResult As Long

            ' Switches this session itself to Access mode and stores the new file's connection
            ' string, so the session handed to the collections below refers to the new file; the
            ' session stays in that mode afterwards.
            Me.AdoMode = CAMFADO.ADOMODE.OleDb
            Me.Connect2Database(databaseFile, "admin", password, "")
            oSession = Me
            ' Loads the template's Administrator row into m_User; if no row matches, m_User keeps
            ' its earlier value.
            oSession.CheckUser("Administrator", "")

            'clear the map before every attempt to 
            'convert the the database from old to new scheme
            'in case of connection

            'copy all folders
            Dim oFolders As CFolders = New CFolders(oSession)
            Dim oFolder As CFolder = New CFolder
            folders_map.Clear()
            ' Folders run outside any inner Try, so a failure here jumps to the outer handler and
            ' its opening-problem message. Ordering by FLD_ID puts a parent's mapping in place
            ' before its children only when the parent's old ID is lower, which get_new_folder_ID
            ' relies on.
            sql = "select * from folders order by FLD_ID"
            ocmd.CommandText = sql
            ord = ocmd.ExecuteReader()
            While (ord.Read())
                lngID = oFolders.FindFolderByName(ord("FLD_Name"))
                ' A folder whose name already exists in the new file is not added again; its old
                ' ID is mapped to the existing folder instead.
                If lngID <> 0 Then
                    folders_map.Add(ord("FLD_ID"), lngID)
                Else

                    oFolder.GetValuesFromRS(ord)
                    oFolder.ParentID = get_new_folder_ID(oFolder.ParentID)
                    oFolders.Add(oFolder)
                    folders_map.Add(ord("FLD_ID"), oFolder.ID)
                End If
                System.GC.WaitForPendingFinalizers()
                GC.Collect()
            End While
            ' The reader is closed before the shared command runs the next query, since one
            ' OleDbConnection allows a single open reader.
            ord.Close()
            System.GC.WaitForPendingFinalizers()
            GC.Collect()

            'copy all categories
            Try
                Dim oCats As CCategories = New CCategories(oSession)
                Dim oCat As CCategory = New CCategory
                sql = "select * from Categories"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oCat.GetValuesFromRS(ord)
                    oCats.Add(oCat)
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ' Each table block catches its own failure, closes the reader, sets lngResult and
                ' lets the conversion go on with the next table.
                ord.Close()
                lngResult = 1
            End Try


            'copy all contacts
            Try
                Dim oCons As CContacts = New CContacts(oSession)
                Dim oCon As CContact = New CContact
                sql = "select * from contacts"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oCon.GetValuesFromRS(ord)

                    oCon.FolderID = get_new_folder_ID(oCon.FolderID)
                    oCons.Add(oCon)
                    ' Recorded so that events of type B or A can point their LinkID at the new
                    ' contact.
                    contacts_map.Add(ord("CNT_ID"), oCon.ID)
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try

            'copy from recuarances
            Try
                Dim oRecs As CRecurrences = New CRecurrences(oSession)
                Dim oRec As CRecurrence = New CRecurrence
                sql = "select * from recurrences"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oRec.GetValuesFromRS(ord)
                    oRecs.Add(oRec)
                    recs_map.Add(ord("REC_ID"), oRec.ID)
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try

            'copy from tasks
            Try
                Dim oTasks As CTasks = New CTasks(oSession)
                Dim oTask As CTask = New CTask
                sql = "select * from tasks"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oTask.GetValuesFromRS(ord)
                    oTask.FolderID = get_new_folder_ID(oTask.FolderID)
                    ' The lookup uses the raw TSK_RecurrenceID column; tasks whose recurrence ID
                    ' is zero or less keep their value.
                    If oTask.RecurrenceID > 0 Then oTask.RecurrenceID = recs_map.GetByIndex(recs_map.IndexOfKey(ord("TSK_RecurrenceID")))

                    oTasks.Add(oTask)
                    ' Recorded so that events of type T can point their LinkID at the new task.
                    tasks_map.Add(ord("TSK_ID"), oTask.ID)
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try

            'events
            Try
                Dim oEvents As CEvents = New CEvents(oSession)
                Dim oEvent As CEvent = New CEvent
                Dim oRecurrences As CRecurrences = New CRecurrences(oSession)
                Dim oRecurrence As CRecurrence = New CRecurrence
                sql = "select * from events"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oEvent.GetValuesFromRS(ord)
                    oEvent.FolderID = get_new_folder_ID(oEvent.FolderID)

                    ' A recurrence is loaded back from the new file by its mapped ID and attached,
                    ' so the event is added with the new recurrence. Without one the ID is 0 and
                    ' an empty CRecurrence is attached.
                    If ord("EVE_RecurrenceID") > 0 Then
                        oRecurrence = oRecurrences.Load(recs_map.GetByIndex(recs_map.IndexOfKey(ord("EVE_RecurrenceID"))))
                        oEvent.RecurrenceID = oRecurrence.ID
                        oEvent.Recurrence = oRecurrence
                    Else
                        oEvent.RecurrenceID = 0
                        oEvent.Recurrence = New CRecurrence
                    End If

                    ' LinkID is remapped through the contacts map for types B and A and through
                    ' the tasks map for type T; other types keep the old value.
                    If oEvent.EType = "B" Or oEvent.EType = "A" Then
                        oEvent.LinkID = contacts_map.GetByIndex(contacts_map.IndexOfKey(oEvent.LinkID))
                    End If
                    If oEvent.EType = "T" Then
                        oEvent.LinkID = tasks_map.GetByIndex(tasks_map.IndexOfKey(oEvent.LinkID))
                    End If
                    oEvents.Add(oEvent)

                    ' Each added event gets an attempted ViewedEvents insert on its own new
                    ' connection and transaction: the negated new event ID, user 0 and the current
                    ' time. Failures here are swallowed, so the event itself stays added.
                    Dim ocm As New CAMFADO.Command(oSession.AdoMode)
                    Try
                        Dim oconn As Object
                        Dim otr As Object
                        oconn = oSession.Connect2Database()
                        otr = oconn.BeginTransaction()
                        ocm.InnerCommand = oconn.CreateCommand()
                        ocm.Connection = oconn
                        ocm.Transaction = otr
                        sql = "insert into ViewedEvents values(? ,?, ?)"
                        ocm.CommandText = sql
                        ocm.Parameters.Add("EventID", ocm.GetAdoType(AMFADOType.briterexBigInt)).Value = oEvent.ID * (-1)
                        ocm.Parameters.Add("UserID", ocm.GetAdoType(AMFADOType.briterexBigInt)).Value = 0
                        ocm.Parameters.Add("ViewAlarmDate", ocm.GetAdoType(AMFADOType.briterexDate)).Value = Now
                        ocm.ExecuteNonQuery()
                        otr.Commit()

                        'copying the events and recurrent events
                        If oEvent.StartDate < Today Then

                            ' Events that started before today also get their new ID and start
                            ' date written to EventDates through a second connection; the
                            ' parameter's name has no effect because ? binds by position, and a
                            ' failure is ignored.
                            Try
                                Dim ocm1 As New CAMFADO.Command(oSession.AdoMode)
                                Dim ocn1 As Object
                                Dim otr1 As Object
                                ocn1 = oSession.Connect2Database()
                                otr1 = ocn1.BeginTransaction()
                                ocm1.InnerCommand = ocn1.CreateCommand()
                                ocm1.Connection = ocn1
                                ocm1.Transaction = otr1

                                ocm1.CommandText = "INSERT INTO EventDates values(" + Convert.ToString(oEvent.ID) + ",?)"
                                ocm1.Parameters.Clear()
                                ocm1.Parameters.Add("FolderName", ocm1.GetAdoType(AMFADOType.briterexDate)).Value = oEvent.StartDate

                                ocm1.ExecuteNonQuery()
                                otr1.commit()
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try

            'notes
            Try
                Dim oNotes As CNotes = New CNotes(oSession)
                Dim oNote As CNote = New CNote
                sql = "select * from Notes"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oNote.GetValuesFromRS(ord)
                    oNote.FolderID = get_new_folder_ID(oNote.FolderID)

                    oNotes.Add(oNote)
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try

            'alarms
            Try
                Dim oalarms As CAlarms = New CAlarms(oSession)
                Dim oalarm As CAlarm = New CAlarm
                sql = "select * from Alarms"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oalarm.GetValuesFromRS(ord)
                    oalarm.FolderID = get_new_folder_ID(oalarm.FolderID)

                    ' Alarms keep no attachment or recurrence links in the new file, so both are
                    ' reset to 0 before adding.
                    oalarm.AttachementID = 0
                    oalarm.RecurrenceID = 0

                    oalarms.Add(oalarm)
                    ' Unlike events, only alarms that started before today get a ViewedAlarms row:
                    ' the negated new alarm ID, user 0 and the current time. Failures are ignored.
                    If oalarm.StartDate < Today Then
                        Dim ocm As New CAMFADO.Command(oSession.AdoMode)
                        Try
                            Dim oconn As Object
                            Dim otr As Object
                            oconn = oSession.Connect2Database()
                            otr = oconn.BeginTransaction()
                            ocm.InnerCommand = oconn.CreateCommand()
                            ocm.Connection = oconn
                            ocm.Transaction = otr
                            sql = "insert into ViewedAlarms values(? ,?, ?)"
                            ocm.CommandText = sql
                            ocm.Parameters.Add("AlarmID", ocm.GetAdoType(AMFADOType.briterexBigInt)).Value = oalarm.ID * (-1)
                            ocm.Parameters.Add("UserID", ocm.GetAdoType(AMFADOType.briterexBigInt)).Value = 0
                            ocm.Parameters.Add("ViewAlarmDate", ocm.GetAdoType(AMFADOType.briterexDate)).Value = Now
                            ocm.ExecuteNonQuery()
                            otr.Commit()
                        Catch ex As Exception

                        End Try

                    End If

                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try

            'users
            Try
                Dim oUsers As CUsers = New CUsers(oSession)
                Dim oUser As CUser = New CUser
                ' Users, like categories, are copied as read with no ID remapping.
                sql = "select * from Users"
                ocmd.CommandText = sql
                ord = ocmd.ExecuteReader()
                While (ord.Read())
                    oUser.GetValuesFromRS(ord)
                    oUsers.Add(oUser)
                    System.GC.WaitForPendingFinalizers()
                    GC.Collect()
                End While
                ord.Close()
            Catch ex As Exception
                ord.Close()
                lngResult = 1
            End Try


            ' A table that stopped at a failing row leaves the new file without the rest of its
            ' rows, which stay in the backup.
            If lngResult <> 0 Then
                ' Exit Sub skips the restart message below; the backup path is shown so the user
                ' can find the rows that were not copied.
                MsgBox("Some data could not be converted! The old database is kept as " + databackup, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Sub
            End If

        Catch e As Exception
            ' Reached when the backup copy, the template copy, opening either file, the login or
            ' the folder copy fails.
            MsgBox("There is problem opening this database!", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
            Exit Sub
        End Try

        ' This message appears only when every table block succeeded.
        MsgBox("Please, restart the application in order to complete the conversion!", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

    End Sub
    ''' <summary>
    ''' Reads a stored creation script from a local Access file, connects to the server with the
    ''' given SQL credentials and runs the script batch by batch. It returns True only after every
    ''' batch has run. Any exception returns False with no message, and so does a No answer to the
    ''' overwrite prompt. m_AdoMode and the stored connection fields stay as the last
    ''' Connect2Database call left them: on success, the server connection with an empty database
    ''' name.
    ''' </summary>
    Public Function CreateSQLDatabase(ByVal localDataBaseName As String, ByVal localUserName As String, ByVal localUserPass As String, ByVal Server As String, ByVal UserName As String, ByVal Password As String) As Boolean
        Try
            'This function creates new SQL database on the existing Server.
            'The application creates a new database according to the provided information.
            '
            'PARAMETERS
            'localDataBaseName - the full path to the MDB database on the local disk
            '                   that contains the initial SQL script to be executed in order to create 
            '                   the new MS SQL Server Database.
            'localUserName - user name for the database.
            'localUserPass - password for the database.
            'Server - the name of the SQL Server
            'UserName - user name for the SQL SERVER
            '
            CreateSQLDatabase = False
            If Not System.IO.File.Exists(localDataBaseName) Then
                MsgBox("The local database does not exist. The application can not create SQL database", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            'read the sql script first
            m_AdoMode = CAMFADO.ADOMODE.OleDb
            Dim objCommand As New CAMFADO.Command(m_AdoMode)
            Dim SQLScript As String
            Dim rs As Object


            objCommand.Connection = Me.Connect2Database(localDataBaseName, localUserName, localUserPass)
            Dim strSQL As String
            strSQL = "SELECT SQL_SCRIPT1 FROM SQL_SCRIPT"
            objCommand.CommandText = strSQL
            'execute sql
            rs = objCommand.ExecuteReader
            ' Up to two rows of SQL_SCRIPT1 are read and joined in the order returned, so a script
            ' longer than one field can span two rows; null fields count as empty.
            If rs.Read Then
                SQLScript = NVL(rs.Item("SQL_SCRIPT1"), "")

            End If
            If rs.Read Then
                SQLScript = SQLScript & NVL(rs.Item("SQL_SCRIPT1"), "")

            End If

            rs.Close()
            ' The trailing line break lets a final GO still match the separator used by Split
            ' below.
            SQLScript = SQLScript + vbCrLf
            ' The placeholder is replaced by the application's startup folder, matched
            ' case-insensitively.
            SQLScript = Replace(SQLScript, "$BRITEREX_SQL_DATABASE_PATH$", Application.StartupPath, 1, -1, CompareMethod.Text)
            Dim sqlScriptSplitted() As String
            ' Splitting on GO plus a line break, compared as text, breaks the script into batches.
            ' GO is a batch separator rather than a statement SQL Server executes, so each batch
            ' has to be sent separately.
            sqlScriptSplitted = Split(SQLScript, "GO" + vbCrLf, -1, CompareMethod.Text)

            'check if the BRITEREX database already exists
            Dim i As Long
            m_AdoMode = CAMFADO.ADOMODE.SqlDb
            objCommand = New CAMFADO.Command(m_AdoMode)
            ' An empty database name connects to the login's default database, and the existence
            ' check then queries master.dbo.sysdatabases by its full name.
            objCommand.Connection = Me.Connect2Database("", UserName, Password, Server)
            objCommand.CommandText = "SELECT count(*) FROM master.dbo.sysdatabases WHERE name = N'BRITEREX'"
            i = objCommand.ExecuteScalar
            If i > 0 Then
                'the BRITEREX database already exists
                'ask the user what to do
                If MsgBox("The selected MS SQL Server already contains BRITEREX database." + vbCrLf + _
                       "The existing database and all data that belong to it will be lost. Do you want to continue?", _
                       MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "BRITEREX Daily Planner and PIM") = MsgBoxResult.No Then

                    'the user selected not to continue.
                    Exit Function
                End If
                ' After a Yes answer, a fresh server connection is opened before the script runs.
                objCommand.Connection.Close()
                objCommand.Connection = Me.Connect2Database("", UserName, Password, Server)
            End If

            Cursor.Current = Cursors.WaitCursor
            For i = 0 To sqlScriptSplitted.GetLength(0) - 1
                Debug.Write(sqlScriptSplitted(i))
                ' Blank batches, such as the one left after the last separator, are skipped.
                If Trim(sqlScriptSplitted(i)) <> "" Then
                    objCommand.CommandText = sqlScriptSplitted(i)
                    objCommand.ExecuteNonQuery()
                End If
            Next i
            Cursor.Current = Cursors.WaitCursor

            MsgBox("The MS SQL Server database was created successfully.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

            CreateSQLDatabase = True
        Catch e As Exception
            CreateSQLDatabase = False
            Cursor.Current = Cursors.WaitCursor
        End Try
    End Function
    'Returns unique ID from the sequence SeqID
    'The sequence is held into the _SEQ table
    'If the Sequence does not exist, the system resets it to 1
    Public Function GetUniqueIDFromSeq(ByVal lngSeqID As Integer, ByRef lngID As Integer, Optional ByVal lngBatchSize As Integer = 1) As Integer

    End Function
    Public Function ClearError()

    End Function
    Public Function GetEntireErrorDesc()

    End Function

    Private mvarstrErrDescription
    Friend Shared mvarstrConnectString As String
    Public Function BeginTransaction()

    End Function
    Private mvarblnTransactionStarted As Boolean
    Public Function TransactionStarted() As Boolean

    End Function

    ''' <summary>
    ''' Runs strSearch unchanged on a new connection and copies ID and FolderID from its first row.
    ''' True means the query ran, not that a row was found: with no rows, both ByRef values keep
    ''' what the caller passed. The connection is closed in Finally, and errors are rethrown with a
    ''' prefix.
    ''' </summary>
    Public Function GetObjectID(ByRef strSearch As String, ByRef lngID As Integer, ByRef lngFolderID As Integer) As Boolean
        'Search for specific ID based on Subject
        'Used in NewEvent and NewNote creations
        'to check if object with the same Subject
        'have been already created before.
        'strSearch is that query; it names its columns ID and FolderID.
        Dim rs As Object
        Dim strConnection As String
        Dim objConnection As Object
        Dim strSQL As String

        Try
            Dim objCmd As New CAMFADO.Command(m_AdoMode)
            strConnection = mvarstrConnectString
            objConnection = Me.Connect2Database()
            objCmd.Connection = objConnection
            objCmd.CommandText = strSearch
            rs = objCmd.ExecuteReader()

            If rs.Read Then
                lngID = rs.Item("ID")
                lngFolderID = rs.Item("FolderID")
            End If
            GetObjectID = True
        Catch e As Exception
            GetObjectID = False
            Throw New Exception("CSession GetObjectID: " + e.Message)
        Finally
            objConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the first row of _VersionInfo into the two ByRef strings, with nulls becoming empty
    ''' strings. An empty table returns False and leaves both unchanged. Errors are rethrown with a
    ''' prefix.
    ''' </summary>
    Public Function GetDBInfo(ByRef strVersion As String, ByRef strType As String) As Boolean


        Try

            Dim rs As Object
            Dim objCmd As New CAMFADO.Command(m_AdoMode)
            Dim strConnection As String
            Dim strSQL As String
            strConnection = mvarstrConnectString

            GetDBInfo = False
            objCmd.Connection = Me.Connect2Database()
            strSQL = "SELECT * FROM _VersionInfo"
            objCmd.CommandText = strSQL
            'execute sql
            rs = objCmd.ExecuteReader()
            If rs.Read Then
                strVersion = NVL(rs.Item("VI_Version"), "")
                strType = NVL(rs.Item("VI_Type"), "")
                GetDBInfo = True
            End If
        Catch e As Exception
            GetDBInfo = False
            Throw New Exception("CSession GetDBInfo: " + e.Message)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns CNT_ID of the first contact whose phone, mobile, work phone or work fax exactly
    ''' equals strNumber, or -1 when none matches. Errors are rethrown with a prefix, and the
    ''' connection is closed in Finally.
    ''' </summary>
    Public Function GetContactIDByPhoneNumber(ByRef strNumber As String) As Integer
        Dim objConnection As Object
        Dim strConnection As String
        Dim strSQL As String
        Try
            Dim rs As Object
            Dim objCmd As New CAMFADO.Command(m_AdoMode)
            Dim strQuery As String

            strConnection = mvarstrConnectString

            objConnection = Me.Connect2Database()
            objCmd.Connection = objConnection
            strQuery = "SELECT * FROM Contacts WHERE CNT_PHONE='" + strNumber + _
                        "' or CNT_MobilePhone='" + strNumber + _
                        "' or CNT_WorkPhone='" + strNumber + _
                        "' or CNT_WorkFax='" + strNumber + "'"

            GetContactIDByPhoneNumber = -1
            objCmd.CommandText = strQuery
            'execute sql
            rs = objCmd.ExecuteReader()
            If rs.Read Then
                GetContactIDByPhoneNumber = rs.Item("CNT_ID")
            End If
        Catch e As Exception
            GetContactIDByPhoneNumber = -1
            Throw New Exception("CSession GetContactIDByPhoneNumber: " + e.Message)
        Finally
            objConnection.close()
        End Try
    End Function


End Class
