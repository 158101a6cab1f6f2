' Reads and writes rows of the Folders table and keeps loaded CFolder objects in this collection,
' which inherits from CAMFCollection. Methods that open their own connection build a Command in
' the session's ADO mode and connect through the CSession given to the constructor. Query methods
' either return one value or folder, or clear this collection and refill it with CFolder objects
' built by GetValuesFromRS. Writes come in two kinds: some open, use and commit their own
' transaction, while others take a caller's command so that several changes share the caller's
' transaction. Errors are rethrown as new exceptions prefixed with the class and method name,
' except in FindFolderByName, which returns 0 instead.
Option Explicit On
Imports IxlaVik.BRITEREXComponents.CAMFADO

Public Class CFolders
    Inherits CAMFCollection
    ' ************************************************************
    ' CFolders object
    ' Manages a collection of CFolder
    ' Class supports binding in the database, Insert/Update
    ' Methods:        LoadRootFolders, 
    '                 LoadChildFolders, 
    '                 LoadFoldersWithCriteria - load folders in the collection
    '                 Add, updateFolder, delete - manage folders in the database
    ' ************************************************************
    'Variables used for this class
    Private m_Session As CSession
    Private oUsers As CUsers
    Private oEvents As CEvents
    Private oAlarms As CAlarms
    Private oContacts As CContacts
    Private oNotes As CNotes
    Private oTasks As CTasks
    ''' <summary>
    ''' Result buffer for LoadChildFolderRecursive, kept across its nested calls on this instance.
    ''' </summary>
    Private SubFoldersString As String

    ''' <summary>
    ''' The parameterless constructor always throws, so every usable instance has been given a
    ''' session through the other overload.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CFolders New: Invalid constructor call - use Session object ")
    End Sub
    ''' <summary>
    ''' Every later database call on this collection goes through the stored m_Session.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        'Class constructor to set the session used to connect to the database
        m_Session = oSession
    End Sub
    Public Function Load(ByVal FolderID As Integer) As CFolder
        'Load a specific folder using as search criteria a FolderID
        'if folder was found a new CFolder object is returned
        'if folder is not found a Nothing folder is returned
        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        oCmd = New Command(m_Session.AdoMode)

        Try
            oCmd.Connection = m_Session.Connect2Database()
            strSQL = "SELECT * FROM Folders WHERE FLD_ID=" & FolderID
            oCmd.CommandText = strSQL
            oRs = oCmd.ExecuteReader
            ' Only the first row is used. When no row matches, Load is never assigned, so the
            ' function returns Nothing.
            If oRs.Read Then
                Load = New CFolder
                Load.GetValuesFromRS(oRs)
            End If
            oRs.Close()
        Catch ex
            ' Clearing the result has no effect for the caller because the exception is thrown
            ' right after.
            Load = Nothing
            Throw New Exception("CFolders Load: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the folder itself when its FLD_ParentID is 0, and otherwise the folder that Load
    ''' returns for its parent ID. It returns Nothing when FolderID has no row. For example, folder
    ''' 12 with parent 3 returns folder 3.
    ''' </summary>
    Public Function GetRoot4Folder(ByVal FolderID As Integer) As CFolder
        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        oCmd = New Command(m_Session.AdoMode)

        Try
            oCmd.Connection = m_Session.Connect2Database()
            GetRoot4Folder = Nothing
            strSQL = "SELECT * FROM Folders WHERE FLD_ID=" & FolderID
            oCmd.CommandText = strSQL
            oRs = oCmd.ExecuteReader
            If oRs.Read Then
                If oRs.Item("FLD_ParentID") = 0 Then
                    GetRoot4Folder = New CFolder
                    GetRoot4Folder.GetValuesFromRS(oRs)
                    oRs.Close()
                Else
                    ' Load opens its own command and connection, while this reader is still open.
                    GetRoot4Folder = Load(oRs.Item("FLD_ParentID"))
                    oRs.Close()
                End If
            End If
            oRs.Close()
        Catch ex
            Throw New Exception("CFolders GetRoot4Folder: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' strCriteria is a raw SQL condition placed after WHERE, so "FLD_Type=3 AND FLD_ParentID=0"
    ''' gives "SELECT FLD_ID FROM Folders WHERE FLD_Type=3 AND FLD_ParentID=0". An empty criteria
    ''' queries the whole table. The result is the FLD_ID of the first row returned, or -1 when
    ''' there is none.
    ''' </summary>
    Public Function GetFolderIDByCriteria(ByRef strCriteria As String) As Integer
        Dim oCmd As Command
        Dim sConnect As String
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        oCmd = New Command(m_Session.AdoMode)

        Try
            'Get the connect2database string and initiate the Connection
            sConnect = mvarstrConnectString

            oCmd.Connection = m_Session.Connect2Database()
            strSQL = "SELECT FLD_ID FROM Folders"

            If strCriteria <> "" Then
                strSQL = strSQL & " WHERE " & strCriteria
            End If


            oCmd.CommandText = strSQL
            oRs = oCmd.ExecuteReader
            If oRs.Read Then
                GetFolderIDByCriteria = oRs.Item("FLD_ID")
            Else
                GetFolderIDByCriteria = -1
            End If
            oRs.Close()
        Catch ex
            GetFolderIDByCriteria = -1
            Throw New Exception("CFolders GetFolderIDByCriteria: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Inserts the folder in its own transaction, returns the new ID and writes that ID into
    ''' oFolder.ID. Options and Protected are always stored as 0 here, while the overload with a
    ''' command stores mvarblnProtected.
    ''' </summary>
    Public Function Add(ByRef oFolder As CFolder) As Long
        Dim oCmd As Command
        Dim ex As Exception
        Dim oCn As Object
        Dim oTrans As Object
        Dim oNotifications As CNotifications
        Dim oRecur As CRecurrences


        oCmd = New Command(m_Session.AdoMode)
        oRecur = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)

        Try

            ' Data-viewer sessions get a message box, and the method returns 0 without touching
            ' the database.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", vbExclamation Or vbOKOnly, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            'Initiate a transaction using the Connection object
            oCn = m_Session.Connect2Database()
            ' The insert and the identity read share this transaction, so both see the same new
            ' row before it is committed.
            oTrans = oCn.BeginTransaction

            ' The inner command is created from the same connection that owns the transaction, so
            ' the statements run inside it.
            oCmd.InnerCommand = oCn.CreateCommand()
            oCmd.Connection = oCn
            oCmd.Transaction = oTrans

            'Initiate a command with an insert statement

            oCmd.CommandText = "INSERT INTO Folders " & _
                                "(FLD_Name, FLD_Description, FLD_ParentID,FLD_Type,FLD_Options,FLD_DateLastUpdate,FLD_Protected) VALUES (?,?,?,?,?,?,?)"


            ' The ? placeholders are filled in the order the parameters are added, so these Add
            ' calls must follow the order of the column list.
            oCmd.Parameters.Clear()
            oCmd.Parameters.Add("FolderName", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oFolder.mvarstrName
            oCmd.Parameters.Add("FolderDesc", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oFolder.mvarstrDescription
            oCmd.Parameters.Add("ParentId", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder.mvarlngParentID
            oCmd.Parameters.Add("Type", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder.mvarenmType
            oCmd.Parameters.Add("Options", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = 0
            oCmd.Parameters.Add("DateLastUpdate", oCmd.GetAdoType(AMFADOType.briterexDate)).Value = Now()
            oCmd.Parameters.Add("Protected", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = 0
            oCmd.ExecuteNonQuery()


            'retrieve the record Id
            oCmd.Parameters.Clear()    'do not consider the insert command parameters

            ' @@IDENTITY runs on the same connection right after the insert, so it returns the
            ' identity generated for the new row.
            oCmd.CommandText = "SELECT @@IDENTITY"
            Add = oCmd.ExecuteScalar

            oFolder.ID = Add

            'commit all operations
            oTrans.Commit()

            ' ResetFlags runs only after the commit succeeds, so the flags stay set when the
            ' insert fails.
            oFolder.ResetFlags()


        Catch ex
            ' Rollback undoes the insert, so a failed Add leaves no row and returns 0 before the
            ' exception is rethrown.
            Add = 0
            'rollback all operations in this transaction
            oTrans.Rollback()

            Throw New Exception("CFolders Add: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try


    End Function
    ''' <summary>
    ''' The caller supplies a command already bound to a connection and transaction. This method
    ''' neither begins nor commits a transaction, so the caller must commit or roll back. oCommand
    ''' is late-bound, so its members are resolved at run time.
    ''' </summary>
    Public Function Add(ByRef oFolder As CFolder, ByVal oCommand As Object) As Long
        'Add method that supports Transactions; the calling object is provided with an existing Command object
        Try

            Dim ex As Exception

            Try
                If m_Session.IsDataViewer Then
                    MsgBox("You don't have rights to insert/edit data", vbExclamation Or vbOKOnly, "BRITEREX Daily Planner and PIM")
                    Exit Function
                End If

                'Initiate a command with an insert statement

                oCommand.CommandText = "INSERT INTO Folders " & _
                                    "(FLD_Name, FLD_Description, FLD_ParentID,FLD_Type,FLD_Options,FLD_DateLastUpdate,FLD_Protected) VALUES (?,?,?,?,?,?,?)"


                oCommand.Parameters.Clear()
                oCommand.Parameters.Add("FolderName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oFolder.mvarstrName
                oCommand.Parameters.Add("FolderDesc", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oFolder.mvarstrDescription
                oCommand.Parameters.Add("ParentId", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder.mvarlngParentID
                oCommand.Parameters.Add("Type", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder.mvarenmType
                oCommand.Parameters.Add("Options", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = 0
                oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = Now()
                ' Unlike the first overload, the folder's own protected flag is stored.
                oCommand.Parameters.Add("Protected", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder.mvarblnProtected
                oCommand.ExecuteNonQuery()

                'retrieve the record Id
                oCommand.Parameters.Clear()    'do not consider the insert command parameters
                ' The identity is read through the caller's command, which is still on the
                ' connection that ran the insert.
                oCommand.CommandText = "SELECT @@IDENTITY"
                Add = oCommand.ExecuteScalar
                oFolder.ID = Add

                oFolder.ResetFlags()

            Catch ex
                Add = 0
                Throw New Exception("CFolders Add: " & ex.Message)

            End Try

        Finally
            ' oCommand is passed ByVal, so this only clears the local reference, and the caller
            ' can keep using its command for more statements.
            oCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parameterized lookup that returns an empty string when no folder has this ID.
    ''' </summary>
    Public Function GetFolderName(ByVal FolderID As Object) As String
        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        GetFolderName = ""
        oCmd = New Command(m_Session.AdoMode)

        Try
            oCmd.Connection = m_Session.Connect2Database()
            ' The ID is passed as a parameter rather than joined into the SQL text.
            strSQL = "SELECT FLD_Name FROM Folders WHERE FLD_ID=?"
            oCmd.CommandText = strSQL
            oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = FolderID
            oRs = oCmd.ExecuteReader
            If oRs.Read Then
                GetFolderName = oRs("FLD_Name")
            End If
            oRs.Close()
        Catch ex
            Throw New Exception("CFolders GetFolderName: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fills this collection with the top-level folders, those with FLD_ParentID 0, sorted by name
    ''' through LoadFoldersWithCriteria.
    ''' </summary>
    Public Function LoadRootFolders(ByRef udtFolders As CFolders) As Boolean
        LoadRootFolders = LoadFoldersWithCriteria("FLD_ParentID=0")
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose FLD_ID equals oFolder.ID and stamps the current
    ''' time. If no row matches, the update affects nothing and the transaction still commits
    ''' without error.
    ''' </summary>
    Public Sub updateFolder(ByRef oFolder As CFolder)
        Dim oCmd As Command
        Dim oCn As Object
        Dim oTrans As Object
        Dim ex As Exception


        oCmd = New Command(m_Session.AdoMode)

        Try

            'Initiate a transaction using the Connection object
            oCn = m_Session.Connect2Database()
            oTrans = oCn.BeginTransaction

            'Initiate a command with an update statement
            oCmd.Connection = oCn
            oCmd.Transaction = oTrans
            oCmd.CommandText = "UPDATE Folders set FLD_Name=?, FLD_Description=?, FLD_ParentID=?, FLD_Type=?, FLD_Options=?, FLD_DateLastUpdate=?, FLD_Protected=?  WHERE FLD_ID=?"
            oCmd.Parameters.Add("mvarstrName", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oFolder.mvarstrName
            oCmd.Parameters.Add("mvarstrDescription", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oFolder.mvarstrDescription
            oCmd.Parameters.Add("mvarlngParentID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = oFolder.mvarlngParentID
            oCmd.Parameters.Add("mvarenmType", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = oFolder.mvarenmType
            oCmd.Parameters.Add("mvarlngOptions ", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = oFolder.mvarlngOptions
            oCmd.Parameters.Add("DateLastUpdate", oCmd.GetAdoType(AMFADOType.briterexDate)).Value = Now()
            oCmd.Parameters.Add("Protected", oCmd.GetAdoType(AMFADOType.briterexBoolean)).Value = oFolder.mvarblnProtected
            ' The ID is added last because its placeholder comes last, in the WHERE clause.
            oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder.ID

            oCmd.ExecuteNonQuery()

            oTrans.Commit()

            ' Change flags are reset only after a successful commit.
            oFolder.ResetFlags()
        Catch ex
            oCmd = Nothing
            Throw New Exception("CFolders updateFolder: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Removes only the row with this ID, in its own transaction. Folders that have this ID as
    ''' parent are not touched by this statement.
    ''' </summary>
    Public Sub delete(ByVal folderId As Integer)
        Dim oCmd As Command
        Dim oCn As Object
        Dim oTrans As Object
        Dim ex As Exception


        oCmd = New Command(m_Session.AdoMode)

        Try

            'Initiate a transaction using the Connection object
            oCn = m_Session.Connect2Database()
            oTrans = oCn.BeginTransaction

            'Initiate a command with a delete statement
            oCmd.Connection = oCn
            oCmd.Transaction = oTrans
            oCmd.CommandText = "delete from Folders  WHERE FLD_ID=?"
            oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = folderId

            oCmd.ExecuteNonQuery()

            oTrans.Commit()
        Catch ex
            oCmd = Nothing
            Throw New Exception("CFolders delete: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Fills this collection with the direct children of lngParentId, one level only, sorted by
    ''' name.
    ''' </summary>
    Public Function LoadChildFolders(ByRef udtFolders As CFolders, ByVal lngParentId As Integer) As Boolean
        LoadChildFolders = LoadFoldersWithCriteria("FLD_ParentID=" & lngParentId)
    End Function
    ''' <summary>
    ''' strCriteria is a raw SQL condition, and ORDER BY FLD_NAME is always added. Returns True
    ''' after loading. When the session's user is not connected, it returns False and leaves the
    ''' collection unchanged.
    ''' </summary>
    Public Function LoadFoldersWithCriteria(ByRef strCriteria As String) As Boolean
        'Load Folders using the input criteria
        'fills this collection with the Folders found
        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        oCmd = New Command(m_Session.AdoMode)

        Try
            'check m_session
            If (m_Session.IsUserConnected) Then
                'Initiate the Connection object
                oCmd.Connection = m_Session.Connect2Database()

                strSQL = "SELECT * FROM Folders"
                If strCriteria <> "" Then
                    strSQL = strSQL & " WHERE " & strCriteria
                End If
                'order items by Name
                strSQL = strSQL & " ORDER BY FLD_NAME "


                oCmd.CommandText = strSQL
                oRs = oCmd.ExecuteReader
                Dim oFld As CFolder
                ' Clearing first makes the result replace earlier contents. A query with no rows
                ' leaves the collection empty and still returns True.
                Me.Clear()
                With oRs
                    Do While .Read()
                        oFld = New CFolder
                        oFld.GetValuesFromRS(oRs)
                        Me.AddToCollection(oFld)
                    Loop
                End With
                oRs.Close()

                LoadFoldersWithCriteria = True
            End If

        Catch ex
            LoadFoldersWithCriteria = False
            Throw New Exception("CFolders LoadFoldersWithCriteria: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Matches the name exactly through a parameter and uses only the first row. The collection is
    ''' cleared but nothing is added to it. Any error is swallowed and gives 0, so 0 means either no
    ''' match or a failure.
    ''' </summary>
    Public Function FindFolderByName(ByRef strCriteria As String) As Long
        'Find a folder by its name
        'return the ID of the folder or 0 if nothing was found
        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception
        Dim oFolder As CFolder
        Dim blnFound As Boolean

        oCmd = New Command(m_Session.AdoMode)
        FindFolderByName = 0
        blnFound = False
        Try
            'Initiate the Connection object
            oCmd.Connection = m_Session.Connect2Database()

            strSQL = "SELECT * FROM Folders where FLD_Name=?"
            oCmd.CommandText = strSQL
            oCmd.Parameters.Add("FLD_Name", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = strCriteria

            oRs = oCmd.ExecuteReader

            Me.Clear()
            With oRs
                If .Read Then
                    oFolder = New CFolder
                    oFolder.GetValuesFromRS(oRs)
                    FindFolderByName = oFolder.ID
                    blnFound = True
                End If
            End With
            oRs.Close()

        Catch ex
            blnFound = False

        Finally
            oCmd = Nothing
        End Try

        ' blnFound is True only when a row was read without error, so a failed read always yields
        ' 0.
        If blnFound Then
            Return FindFolderByName
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns the ID of the protected top-level folder of the given type, or 0 when none exists.
    ''' </summary>
    Public Function GetMainFolderID(ByVal type As Integer) As Integer

        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        oCmd = New Command(m_Session.AdoMode)

        Try
            'Initiate the Connection object
            oCmd.Connection = m_Session.Connect2Database()

            strSQL = "SELECT FLD_ID FROM Folders WHERE FLD_TYPE=" & type & " and FLD_ParentID=0 and FLD_Protected=1"

            oCmd.CommandText = strSQL
            oRs = oCmd.ExecuteReader

            If oRs.Read Then
                GetMainFolderID = oRs("FLD_ID")
            Else
                GetMainFolderID = 0
            End If

            oRs.Close()

        Catch ex
            GetMainFolderID = 0
            Throw New Exception("CFolders GetMainFolderID: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row through the caller's command, so the deletion commits or rolls back with the
    ''' caller's transaction. Earlier parameters on the command are cleared first.
    ''' </summary>
    Public Sub DeleteFolder(ByVal lngFolderID As Integer, ByVal oCommand As Object)
        Dim ex As Exception
        Try
            oCommand.CommandText = "DELETE FROM Folders WHERE FLD_ID=?"

            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngFolderID
            oCommand.ExecuteNonQuery()

        Catch ex
            Throw New Exception("CFolders DeleteFolder: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes type 8 folders described as 'Month' that no Journals row references through
    ''' JOR_FolderID, using the caller's command and transaction.
    ''' </summary>
    Public Sub DeleteEmptyFoldersMonth(ByVal oCommand As Object)
        Dim ex As Exception
        Try
            oCommand.CommandText = "DELETE FROM Folders WHERE FLD_Type =8 AND FLD_Description='Month' AND  NOT EXISTS (SELECT * FROM Journals WHERE JOR_FolderID=FLD_ID)"
            oCommand.ExecuteNonQuery()

        Catch ex
            Throw New Exception("CFolders DeleteEmptyFoldersMonth: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes type 8 folders described as 'Year' that have no child folders. The alias Folders2
    ''' lets the subquery compare the outer row with its possible children. When this runs after
    ''' DeleteEmptyFoldersMonth in the same transaction, year folders whose months were just removed
    ''' also qualify.
    ''' </summary>
    Public Sub DeleteEmptyFoldersYear(ByVal oCommand As Object)
        Dim ex As Exception
        Try
            oCommand.CommandText = "DELETE FROM Folders WHERE FLD_Type =8 AND FLD_Description='Year' AND  NOT EXISTS (SELECT * FROM Folders as Folders2 WHERE  Folders.FLD_ID=Folders2.FLD_ParentID)"
            oCommand.ExecuteNonQuery()

        Catch ex
            Throw New Exception("CFolders DeleteEmptyFoldersYear: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the given ID followed by the IDs of all its descendants, each with a leading comma.
    ''' Callers pass Nested as False. True is used only by the recursive calls, so that they append
    ''' to the same buffer instead of resetting it.
    ''' </summary>
    Public Function LoadChildFolderRecursive(ByVal FolderID As Object, Optional ByVal Nested As Boolean = False) As String
        Dim oCmd As Command
        Dim oRs As Object
        Dim strSQL As String
        Dim ex As Exception

        oCmd = New Command(m_Session.AdoMode)

        Try
            If Not Nested Then SubFoldersString = ""
            SubFoldersString = SubFoldersString & "," & FolderID

            ' When the user is not connected, the result holds only the starting ID, for example
            ' ",5".
            If (m_Session.IsUserConnected) Then
                'Initiate the Connection object
                oCmd.Connection = m_Session.Connect2Database()

                strSQL = "SELECT * FROM Folders WHERE FLD_ParentID = ?"


                ' SubFoldersString is an instance field, emptied by the outer call and added to
                ' by the nested ones. Each ID is written with a leading comma before its
                ' children are visited, depth first. For example, folder 5 with children 7 and
                ' 9 gives ",5,7,9".
                oCmd.CommandText = strSQL
                oCmd.Parameters.Clear()
                oCmd.Parameters.Add("ParentId", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = FolderID

                oRs = oCmd.ExecuteReader
                With oRs
                    Do While .Read()
                        ' Each nested call returns a value that is not used, because the result
                        ' builds up in SubFoldersString.
                        Me.LoadChildFolderRecursive(oRs.Item("FLD_ID"), True)
                    Loop
                End With
                oRs.Close()
            End If

        Catch ex
            LoadChildFolderRecursive = FolderID
            Throw New Exception("CFolders LoadChildFolderRecursive: " & ex.Message)
        Finally
            oCmd = Nothing
            ' The Finally block assigns last, so the buffer built so far is always the value set
            ' as the result.
            LoadChildFolderRecursive = SubFoldersString
        End Try
    End Function
End Class
