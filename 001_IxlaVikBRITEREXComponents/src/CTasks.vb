' Reads and writes task rows for the signed-in session, and keeps each task's linked notification
' and recurrence rows in step with it. Every database method takes its connection from the stored
' session. Insert, update and delete each open one transaction and pass a single command object to
' the notification and recurrence helpers, so child rows and the task row commit or roll back
' together. Readers either fill this collection, fill a CTags list passed in, or return a single
' CTask. The file export and Copy build the same text layout, and ApplyRecurrence moves a task's
' dates on to its next occurrence.
Option Explicit On 

Imports System.IO

Partial Public Class CTasks
    Inherits CAMFCollection

    ''' <summary>
    ''' The session given to the constructor. Every method uses it for the ADO mode of new commands,
    ''' for the database connection and for the data-viewer rights check, so it must be set before
    ''' any other member is called.
    ''' </summary>
    Private m_Session As CSession

    ''' <summary>
    ''' The parameterless constructor always throws, so every instance has to be built through the
    ''' session overload and m_Session is never left empty.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CTasks New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' Keeps the session and refuses it when no user is connected. Any failure, including the
    ''' not-connected case, is rethrown with a "CTasks New: " prefix, so the not-connected message
    ''' ends up with the prefix twice.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)

        Try
            m_Session = oSession

            ' Checked only here at construction; later calls do not test the connection state
            ' again.
            If Not m_Session.IsUserConnected Then
                Throw New Exception("CTasks New: User is not connected")
            End If

        Catch ex As Exception
            Throw New Exception("CTasks New: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the task whose TSK_ID matches TaskID, with its notification and recurrence objects
    ''' attached, or Nothing when no row matches. Any error is rethrown with a "CTasks Load: "
    ''' prefix.
    ''' </summary>
    Public Function Load(ByVal TaskID As Long) As CTask
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String
        Dim udtTask As CTask

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database
            udtTask = Nothing

            ' TSK_ID selects a single row, so the ORDER BY does not change the result. The ?
            ' placeholder is filled by the parameter added next.
            strSQL = "SELECT * FROM Tasks WHERE TSK_ID=? ORDER BY TSK_Name"
            cmdCommand.Parameters.Add("ID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = TaskID
            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            ' Only the first row is read. If the reader has no row, udtTask stays Nothing and the
            ' child loads below are skipped.
            If rsADOObject.Read Then
                udtTask = New CTask
                udtTask.GetValuesFromRS(rsADOObject)
            End If

            ' The reader is closed before the child objects are loaded. Those loads build their
            ' own collections from the same session and run their own queries.
            rsADOObject.Close()

            ' A NotificationID or RecurrenceID of 0 or less means no linked row, so that property
            ' is left as CTask set it.
            If Not udtTask Is Nothing Then
                If udtTask.NotificationID > 0 Then udtTask.Notification = New CNotifications(m_Session).Load(udtTask.NotificationID)
                If udtTask.RecurrenceID > 0 Then udtTask.Recurrence = New CRecurrences(m_Session).Load(udtTask.RecurrenceID)
            End If

        Catch ex As Exception
            udtTask = Nothing
            Throw New Exception("CTasks Load: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

        Return udtTask

    End Function

    ''' <summary>
    ''' Inserts the task together with any non-empty notification and recurrence in one transaction
    ''' and returns the new task ID, which is also written to oTask.ID. For a data-viewer session it
    ''' shows a message, rolls back and returns 0 without inserting anything.
    ''' </summary>
    Public Function Add(ByRef oTask As CTask) As Long
        Dim cmdCommand As CAMFADO.Command
        Dim oConnection As Object
        Dim oTransaction As Object
        Dim oRecurrences As CRecurrences
        Dim oNotifications As CNotifications
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)
        oRecurrences = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)

        Try
            oConnection = m_Session.Connect2Database
            oTransaction = oConnection.BeginTransaction
            cmdCommand.InnerCommand = oConnection.CreateCommand

            cmdCommand.Connection = oConnection
            cmdCommand.Transaction = oTransaction

            ' The rights check runs after the transaction has begun, so this branch rolls that
            ' transaction back before it leaves.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                oTransaction.Rollback()
                Exit Function
            End If

            ' Insert notifications and recurrences
            If Not oTask.Notification.IsEmpty Then
                ' The child rows are inserted first so that their new IDs can be stored on oTask
                ' and then written into the task row's foreign-key columns. They get the same
                ' command, which carries this transaction.
                oTask.NotificationID = CInt(oNotifications.Add(oTask.Notification, cmdCommand))
            End If

            If Not oTask.Recurrence.IsEmpty Then
                oTask.RecurrenceID = CInt(oRecurrences.Add(oTask.Recurrence, cmdCommand))
            End If

            ' insert data 
            strSQL = "INSERT INTO Tasks " & _
                    "(TSK_FolderID,TSK_RecurrenceID,TSK_NotificationID,TSK_CategoryID,TSK_Priority,TSK_StatusID,TSK_Name,TSK_Description,TSK_DueDate,TSK_StartDate,TSK_AssignedTo,TSK_Completed,TSK_DateCompleted,TSK_ColorCodingID) " & _
                    "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

            ' The placeholders are bound by position, so the fourteen parameters below have to be
            ' added in the same order as the column list. Inserting a column means adding its
            ' parameter at the matching place.
            cmdCommand.CommandText = strSQL

            ' Clears any parameters left on the shared command by the child inserts before the
            ' task's own values are bound. Otherwise the positional placeholders would shift.
            cmdCommand.Parameters.Clear()
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.FolderID
            cmdCommand.Parameters.Add("RecurrenceID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.RecurrenceID
            cmdCommand.Parameters.Add("NotificationID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.NotificationID
            cmdCommand.Parameters.Add("CategoryID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.CategoryID
            cmdCommand.Parameters.Add("Priority", cmdCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oTask.Priority
            cmdCommand.Parameters.Add("StatusID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.StatusID
            cmdCommand.Parameters.Add("Name", cmdCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oTask.Name
            cmdCommand.Parameters.Add("Description", cmdCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oTask.Description
            cmdCommand.Parameters.Add("DueDate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.DueDate
            cmdCommand.Parameters.Add("StartDate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.StartDate
            cmdCommand.Parameters.Add("AssignedTo", cmdCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oTask.AssignedTo
            cmdCommand.Parameters.Add("Completed", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.Completed
            cmdCommand.Parameters.Add("DateCompleted", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.DateCompleted
            cmdCommand.Parameters.Add("ColorCoding", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.ColorCodingID

            ' Parameters are cleared again after the insert because the identity query that
            ' follows takes no parameters.
            cmdCommand.ExecuteNonQuery()
            cmdCommand.Parameters.Clear()

            ' @@IDENTITY is read on the same connection and transaction right after the insert, so
            ' it returns the identity generated in this session. With the child rows inserted
            ' earlier, this is the task row's new ID.
            cmdCommand.CommandText = "SELECT @@IDENTITY"
            Add = CLng(cmdCommand.ExecuteScalar())
            oTask.ID = Add

            If oTask.DueDate <> Now Then
            End If

            ' The transaction is committed before the flags are reset. If the commit throws, oTask
            ' keeps its modified state and the catch block rolls back.
            oTransaction.Commit()
            oTask.ResetFlags()

        Catch ex As Exception
            Add = 0
            oTransaction.Rollback()
            Throw New Exception("CTasks Add: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same insert as Add, but it reports True or False. The new ID is set on oTask. A data
    ''' viewer gets False.
    ''' </summary>
    Public Function AddTasks(ByRef oTask As CTask) As Boolean
        ' Follows the same steps and parameter order as Add. The only differences are that success
        ' is reported by setting AddTasks to True after the commit, and the new ID is available
        ' only through oTask.ID.
        Dim cmdCommand As CAMFADO.Command
        Dim oConnection As Object
        Dim oTransaction As Object
        Dim oRecurrences As CRecurrences
        Dim oNotifications As CNotifications
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)
        oRecurrences = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)

        Try
            oConnection = m_Session.Connect2Database
            oTransaction = oConnection.BeginTransaction
            cmdCommand.InnerCommand = oConnection.CreateCommand

            cmdCommand.Connection = oConnection
            cmdCommand.Transaction = oTransaction

            ' When this exits early, AddTasks has not been assigned, so the Boolean default of
            ' False is returned.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                oTransaction.Rollback()
                Exit Function
            End If

            ' Insert notifications and recurrences
            If Not oTask.Notification.IsEmpty Then
                oTask.NotificationID = CInt(oNotifications.Add(oTask.Notification, cmdCommand))
            End If

            If Not oTask.Recurrence.IsEmpty Then
                oTask.RecurrenceID = CInt(oRecurrences.Add(oTask.Recurrence, cmdCommand))
            End If

            ' insert data 
            strSQL = "INSERT INTO Tasks " & _
                    "(TSK_FolderID,TSK_RecurrenceID,TSK_NotificationID,TSK_CategoryID,TSK_Priority,TSK_StatusID,TSK_Name,TSK_Description,TSK_DueDate,TSK_StartDate,TSK_AssignedTo,TSK_Completed,TSK_DateCompleted,TSK_ColorCodingID) " & _
                    "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

            cmdCommand.CommandText = strSQL

            cmdCommand.Parameters.Clear()
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.FolderID
            cmdCommand.Parameters.Add("RecurrenceID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.RecurrenceID
            cmdCommand.Parameters.Add("NotificationID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.NotificationID
            cmdCommand.Parameters.Add("CategoryID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.CategoryID
            cmdCommand.Parameters.Add("Priority", cmdCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oTask.Priority
            cmdCommand.Parameters.Add("StatusID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.StatusID
            cmdCommand.Parameters.Add("Name", cmdCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oTask.Name
            cmdCommand.Parameters.Add("Description", cmdCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oTask.Description
            cmdCommand.Parameters.Add("DueDate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.DueDate
            cmdCommand.Parameters.Add("StartDate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.StartDate
            cmdCommand.Parameters.Add("AssignedTo", cmdCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oTask.AssignedTo
            cmdCommand.Parameters.Add("Completed", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.Completed
            cmdCommand.Parameters.Add("DateCompleted", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.DateCompleted
            cmdCommand.Parameters.Add("ColorCoding", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.ColorCodingID

            cmdCommand.ExecuteNonQuery()
            cmdCommand.Parameters.Clear()

            cmdCommand.CommandText = "SELECT @@IDENTITY"
            ' The identity value is converted with CLng and stored straight on the task, in place
            ' of Add's return value.
            oTask.ID = CLng(cmdCommand.ExecuteScalar())
            If oTask.DueDate <> Now Then
            End If

            oTransaction.Commit()
            ' Set only after Commit succeeds, so True means the task and any child rows are
            ' stored.
            AddTasks = True
            oTask.ResetFlags()

        Catch ex As Exception
            AddTasks = False
            oTransaction.Rollback()
            Throw New Exception("CTasks Add: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes every column of oTask back to the row whose TSK_ID is oTask.ID, and in the same
    ''' transaction adds, updates or deletes the linked notification and recurrence rows to match
    ''' the task's objects. Errors roll back and are rethrown with a "CTasks Update: " prefix.
    ''' </summary>
    Public Function Update(ByRef oTask As CTask) As Long
        Dim cmdCommand As CAMFADO.Command
        Dim oConnection As Object
        Dim oTransaction As Object
        Dim oRecurrences As CRecurrences
        Dim oNotifications As CNotifications
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)
        oRecurrences = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)

        Try
            oConnection = m_Session.Connect2Database
            oTransaction = oConnection.BeginTransaction
            cmdCommand.InnerCommand = oConnection.CreateCommand

            cmdCommand.Connection = oConnection
            cmdCommand.Transaction = oTransaction


            ' Data viewers get a message and a rollback, and nothing is written.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                oTransaction.Rollback()
                Exit Function
            End If

            'notifications
            If oTask.Notification.IsEmpty Then
                ' An empty notification object with a stored ID means the user cleared it. The row
                ' is deleted and the ID reset to 0, so the task row below is saved with no link.
                If oTask.NotificationID > 0 Then
                    oNotifications.Delete(oTask.NotificationID, cmdCommand)
                    oTask.NotificationID = 0
                End If
            Else
                ' A notification that already has a row is written only when IsModified is set, so
                ' an unchanged child costs no extra statement.
                If oTask.NotificationID > 0 Then
                    If oTask.Notification.IsModified Then
                        oNotifications.Update(oTask.Notification, cmdCommand)
                    End If
                Else
                    ' A non-empty notification with no ID yet is inserted, and its new ID is kept
                    ' for the task row's TSK_NotificationID column.
                    oTask.NotificationID = CInt(oNotifications.Add(oTask.Notification, cmdCommand))
                End If
            End If

            'recurrences
            If oTask.Recurrence.IsEmpty Then
                ' Recurrences follow the same three cases as notifications: clear and delete,
                ' update only if modified, or insert and store the new ID.
                If oTask.RecurrenceID > 0 Then
                    oRecurrences.Delete(oTask.RecurrenceID, cmdCommand)
                    oTask.RecurrenceID = 0
                End If
            Else
                If oTask.RecurrenceID > 0 Then
                    If oTask.Recurrence.IsModified Then
                        oRecurrences.Update(oTask.Recurrence, cmdCommand)
                    End If
                Else
                    oTask.RecurrenceID = CInt(oRecurrences.Add(oTask.Recurrence, cmdCommand))
                End If
            End If

            'Update values 
            strSQL = "UPDATE Tasks set " & _
                        "TSK_FolderID=?,TSK_RecurrenceID=?,TSK_NotificationID=?,TSK_CategoryID=?,TSK_Priority=?,TSK_StatusID=?,TSK_Name=?,TSK_Description=?,TSK_DueDate=?,TSK_StartDate=?," & _
                        "TSK_AssignedTo=?,TSK_Completed=?,TSK_DateCompleted=?,TSK_DateLastUpdate=?,TSK_ColorCodingID=? " & _
                        "WHERE TSK_ID=?"

            ' Fifteen SET placeholders are followed by the WHERE placeholder. The parameters below
            ' must keep this order, with ID added last.
            cmdCommand.CommandText = strSQL

            cmdCommand.Parameters.Clear()
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.FolderID
            cmdCommand.Parameters.Add("RecurrenceID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.RecurrenceID
            cmdCommand.Parameters.Add("NotificationID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.NotificationID
            cmdCommand.Parameters.Add("CategoryID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.CategoryID
            cmdCommand.Parameters.Add("Priority", cmdCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oTask.Priority
            cmdCommand.Parameters.Add("StatusID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.StatusID
            cmdCommand.Parameters.Add("Name", cmdCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oTask.Name
            cmdCommand.Parameters.Add("Description", cmdCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oTask.Description
            cmdCommand.Parameters.Add("DueDate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.DueDate
            cmdCommand.Parameters.Add("StartDate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.StartDate
            cmdCommand.Parameters.Add("AssignedTo", cmdCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oTask.AssignedTo
            cmdCommand.Parameters.Add("Completed", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.Completed
            cmdCommand.Parameters.Add("DateCompleted", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = oTask.DateCompleted
            ' TSK_DateLastUpdate always gets the current local time of this call and is not read
            ' from oTask. After a save, oTask.DateLastUpdate therefore keeps its old value until
            ' the task is loaded again.
            cmdCommand.Parameters.Add("DateLastUpdate", cmdCommand.GetAdoType(AMFADOType.briterexDate)).Value = Now
            cmdCommand.Parameters.Add("ColorCoding", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.ColorCodingID

            ' Binds the WHERE TSK_ID placeholder. If oTask.ID matches no row, the update changes
            ' nothing and raises no error here, but the child changes above are still committed.
            cmdCommand.Parameters.Add("ID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oTask.ID

            cmdCommand.ExecuteNonQuery()

            ' Commits the child-row changes and the task row together. ResetFlags runs only after
            ' a commit that succeeded.
            oTransaction.Commit()

            oTask.ResetFlags()

        Catch ex As Exception
            oTransaction.Rollback()
            Throw New Exception("CTasks Update: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes the task's notification, its recurrence and then the task row in one transaction.
    ''' The task row is chosen by lngTaskID while the child rows come from oTask's IDs, so the
    ''' caller must pass the same task in both parameters.
    ''' </summary>
    Public Sub Delete(ByVal lngTaskID As Integer, ByVal oTask As CTask)
        Dim cmdCommand As CAMFADO.Command
        Dim oConnection As Object
        Dim oTransaction As Object
        Dim oRecurrences As CRecurrences
        Dim oNotifications As CNotifications
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)
        oRecurrences = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)

        Try
            oConnection = m_Session.Connect2Database
            oTransaction = oConnection.BeginTransaction
            cmdCommand.InnerCommand = oConnection.CreateCommand

            cmdCommand.Connection = oConnection
            cmdCommand.Transaction = oTransaction


            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                oTransaction.Rollback()
                Exit Sub
            End If

            ' Both child deletes are called even when the ID is 0. What that does is left to the
            ' notification and recurrence classes.
            oNotifications.Delete(oTask.NotificationID, cmdCommand)
            oRecurrences.Delete(oTask.RecurrenceID, cmdCommand)

            strSQL = "DELETE FROM Tasks " & _
                        "WHERE TSK_ID=?"

            cmdCommand.CommandText = strSQL

            cmdCommand.Parameters.Clear()
            ' The task ID is bound as a parameter, so the DELETE has a single positional
            ' placeholder.
            cmdCommand.Parameters.Add("ID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngTaskID

            cmdCommand.ExecuteNonQuery()

            oTransaction.Commit()

        Catch ex As Exception
            oTransaction.Rollback()
            Throw New Exception("CTasks Delete : " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Fills this collection with one folder's tasks ordered by start date. For folder 7 the
    ''' criteria text is "TSK_FolderID=7 ORDER BY TSK_StartDate", which LoadTasksWithCriteria turns
    ''' into "SELECT * FROM Tasks WHERE TSK_FolderID=7 ORDER BY TSK_StartDate".
    ''' </summary>
    Public Sub LoadTasks4Folder(ByVal lngFolderID As Integer)
        LoadTasksWithCriteria("TSK_FolderID=" & CStr(lngFolderID) & " ORDER BY TSK_StartDate")
    End Sub

    ''' <summary>
    ''' Does the same load as LoadTasks4Folder and returns True. A failed load throws instead of
    ''' returning False, so True is the only value a caller can ever get back.
    ''' </summary>
    Public Function LoadTasks4Folder1(ByVal lngFolderID As Integer) As Boolean
        LoadTasksWithCriteria("TSK_FolderID=" & CStr(lngFolderID) & " ORDER BY TSK_StartDate")
        Return True
    End Function

    ''' <summary>
    ''' Same query and fill as LoadTasksWithCriteria, but it also reports True when the rows have
    ''' been read. The text in strCriteria is placed as given after WHERE, so it may also carry an
    ''' ORDER BY.
    ''' </summary>
    Public Function LoadTasksWithCriteria1(ByRef strCriteria As String) As Boolean
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String
        Dim udtTask As CTask

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database
            strSQL = "SELECT * FROM Tasks"

            ' An empty criteria string leaves out the WHERE clause, so every task row is loaded.
            If strCriteria <> "" Then
                strSQL = strSQL & " WHERE " & strCriteria
            End If

            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            ' The collection is cleared only after the query has run. If ExecuteReader throws, the
            ' earlier contents are kept.
            Me.Clear()
            With rsADOObject
                While .Read
                    udtTask = New CTask
                    udtTask.GetValuesFromRS(rsADOObject)
                    Me.AddToCollection(CType(udtTask, CAMFItem))
                End While
            End With

            LoadTasksWithCriteria1 = True
            rsADOObject.Close()

        Catch ex As Exception
            LoadTasksWithCriteria1 = False
            Throw New Exception("CTasks LoadTasksWithCriteria : " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the contents of this collection with one new CTask per row of "SELECT * FROM Tasks"
    ''' plus the optional WHERE text. Only the task rows are read here; notification and recurrence
    ''' objects are not loaded, unlike in Load.
    ''' </summary>
    Public Sub LoadTasksWithCriteria(ByRef strCriteria As String)
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String
        Dim udtTask As CTask

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database
            strSQL = "SELECT * FROM Tasks"

            If strCriteria <> "" Then
                strSQL = strSQL & " WHERE " & strCriteria
            End If

            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            ' Each row becomes its own CTask, added through the base collection as a CAMFItem.
            Me.Clear()
            With rsADOObject
                While .Read
                    udtTask = New CTask
                    udtTask.GetValuesFromRS(rsADOObject)
                    Me.AddToCollection(CType(udtTask, CAMFItem))
                End While
            End With

            rsADOObject.Close()

        Catch ex As Exception
            Throw New Exception("CTasks LoadTasksWithCriteria : " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Fills the given CTags list with one tag per matching task, using the task ID as the tag ID
    ''' and the task name as its text. It uses the same criteria rules as LoadTasksWithCriteria, and
    ''' this collection is left unchanged.
    ''' </summary>
    Public Function LoadTaskTagsWithCriteria(ByRef udtTaskTags As CTags, ByRef strCriteria As String) As Boolean
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String
        Dim udtTaskTag As CTag
        Dim udtTask As CTask

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database

            ' One CTask is reused for every row only to read the columns. Each row still gets a
            ' new CTag, so the tags do not share state.
            udtTask = New CTask
            strSQL = "SELECT * FROM Tasks"

            If strCriteria <> "" Then
                strSQL = strSQL & " WHERE " & strCriteria
            End If

            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            udtTaskTags.Clear()
            With rsADOObject
                While .Read
                    ' Every row is read fully into the reused task, but only ID and Name are
                    ' copied out.
                    udtTask.GetValuesFromRS(rsADOObject)

                    udtTaskTag = New CTag
                    udtTaskTag.ID = udtTask.ID
                    udtTaskTag.Text = udtTask.Name

                    udtTaskTags.AddToCollection(CType(udtTaskTag, CAMFItem))
                End While
            End With

            LoadTaskTagsWithCriteria = True
            rsADOObject.Close()

        Catch ex As Exception
            LoadTaskTagsWithCriteria = False
            Throw New Exception("CTasks LoadTaskTagsWithCriteria : " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills udtStatusList with every row of lstTaskStatus, mapping TS_ID to the tag ID and TS_Name
    ''' to its text. The rows come in whatever order the database returns, since the query has no
    ''' ORDER BY.
    ''' </summary>
    Public Function LoadTaskStatusList(ByRef udtStatusList As CTags) As Boolean
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String
        Dim udtStatus As CTag

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database
            strSQL = "SELECT * FROM lstTaskStatus"

            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            udtStatusList.Clear()
            With rsADOObject
                While .Read
                    udtStatus = New CTag
                    ' The columns are read by name with CLng and CStr, so the table must have
                    ' TS_ID and TS_Name columns holding values that convert.
                    udtStatus.ID = CLng(rsADOObject.Item("TS_ID"))
                    udtStatus.Text = CStr(rsADOObject.Item("TS_Name"))

                    udtStatusList.AddToCollection(CType(udtStatus, CAMFItem))
                End While
            End With

            rsADOObject.Close()
            LoadTaskStatusList = True

        Catch ex As Exception
            LoadTaskStatusList = False
            Throw New Exception("CTasks LoadTaskStatusList: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as the status list but over lstTaskPriority, using TP_ID and TP_Name. The list
    ''' is cleared only after the query has run.
    ''' </summary>
    Public Function LoadTaskPriorityList(ByRef udtPriorityList As CTags) As Boolean
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String
        Dim udtPriority As CTag

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database
            strSQL = "SELECT * FROM lstTaskPriority"

            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            udtPriorityList.Clear()
            With rsADOObject
                While .Read
                    udtPriority = New CTag
                    udtPriority.ID = CLng(rsADOObject.Item("TP_ID"))
                    udtPriority.Text = CStr(rsADOObject.Item("TP_Name"))

                    udtPriorityList.AddToCollection(CType(udtPriority, CAMFItem))
                End While
            End With

            rsADOObject.Close()
            LoadTaskPriorityList = True

        Catch ex As Exception
            LoadTaskPriorityList = False
            Throw New Exception("CTasks LoadTaskPriorityList: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a single status by ID and returns it as a tag, or Nothing when no row matches.
    ''' Save2File and Copy each call it twice per task, first as a test and then for the text.
    ''' </summary>
    Public Function GetTaskStatus(ByVal StatusID As Integer) As CTag
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database

            GetTaskStatus = Nothing

            ' StatusID is an Integer that CStr turns into digits, so the built text is, for
            ' example, "SELECT * FROM lstTaskStatus WHERE TS_ID=3".
            strSQL = "SELECT * FROM lstTaskStatus WHERE TS_ID=" & CStr(StatusID)
            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader()

            ' Only the first matching row is used. The result was set to Nothing before the query,
            ' so a miss returns Nothing.
            If rsADOObject.Read Then
                GetTaskStatus = New CTag
                GetTaskStatus.ID = CLng(rsADOObject.Item("TS_ID"))
                GetTaskStatus.Text = CStr(rsADOObject.Item("TS_Name"))
            End If

            rsADOObject.Close()

        Catch ex As Exception
            GetTaskStatus = Nothing
            Throw New Exception("CTasks GetTaskStatus: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Priority counterpart of GetTaskStatus over lstTaskPriority. It returns Nothing when no TP_ID
    ''' matches.
    ''' </summary>
    Public Function GetTaskPriority(ByVal PriorityID As Integer) As CTag
        Dim cmdCommand As CAMFADO.Command
        Dim rsADOObject As Object
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database

            GetTaskPriority = Nothing

            strSQL = "SELECT * FROM lstTaskPriority WHERE TP_ID=" & CStr(PriorityID)
            cmdCommand.CommandText = strSQL

            rsADOObject = cmdCommand.ExecuteReader

            If rsADOObject.Read Then
                GetTaskPriority = New CTag
                GetTaskPriority.ID = CLng(rsADOObject.Item("TP_ID"))
                GetTaskPriority.Text = CStr(rsADOObject.Item("TP_Name"))
            End If

            rsADOObject.Close()

        Catch ex As Exception
            GetTaskPriority = Nothing
            Throw New Exception("CTasks GetTaskPriority: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes a readable text dump of the task, its notification and its recurrence to strFile and
    ''' returns True once the file is closed. Folder and category names are looked up through a
    ''' CNotes built on the same session. Errors are rethrown with a "CTasks Save2File: " prefix.
    ''' </summary>
    Public Function Save2File(ByRef oTask As CTask, ByRef strFile As String) As Boolean
        Dim oNotes As CNotes = New CNotes(m_Session)
        Dim FileStream As StreamWriter

        Try
            ' Both branches leave an empty file to write into. The StreamWriter path constructor
            ' overwrites an existing file, and File.CreateText creates a new one.
            If File.Exists(strFile) Then
                FileStream = New StreamWriter(strFile)
            Else
                FileStream = File.CreateText(strFile)
            End If

            With oTask
                With FileStream
                    .WriteLine("Name:   " & oTask.Name)
                    .WriteLine("Description:   " & oTask.Description)
                    .WriteLine("Folder:   " & oNotes.GetFolderName(oTask.FolderID))
                    .WriteLine("Category:   " & oNotes.GetCategoryName(oTask.CategoryID))
                    ' The status text is written only when the lookup finds a row. Otherwise the
                    ' label is written with nothing after it.
                    If Me.GetTaskStatus(oTask.StatusID) IsNot Nothing Then
                        .WriteLine("Status:   " & Me.GetTaskStatus(oTask.StatusID).Text)
                    Else
                        .WriteLine("Status:   ")
                    End If
                    .WriteLine("Priority:   " & oTask.Priority)
                    .WriteLine("Start date:   " & CStr(oTask.StartDate))
                    .WriteLine("Due date:   " & CStr(oTask.DueDate))
                    .WriteLine("Completed:   " & CStr(oTask.Completed))
                    .WriteLine("Date completed:   " & CStr(oTask.DateCompleted))
                    .WriteLine("Assigned to:   " & oTask.AssignedTo)
                    .WriteLine("Date last updated:   " & CStr(oTask.DateLastUpdate))

                    .WriteLine("Notification")
                    .WriteLine("Email to:   " & oTask.Notification.Email)
                    .WriteLine("CC:   " & oTask.Notification.CC)
                    .WriteLine("BCC:   " & oTask.Notification.BCC)
                    .WriteLine("Subject:   " & oTask.Notification.Subject)
                    .WriteLine("Message:   " & oTask.Notification.Message)
                    .WriteLine("Status:   " & CStr(oTask.Notification.Status))
                    .WriteLine("Sending date:   " & CStr(oTask.Notification.SendingDate))
                    .WriteLine("Message:   " & oTask.Notification.Message)
                    .WriteLine("Recurrence")

                    Dim Day, OccurDays As String
                    OccurDays = ""

                    ' The recurrence section depends on RType. Each type writes its own lines, and
                    ' REC_EMPTY writes only "Type:   Empty" and skips the end section below.
                    Select Case oTask.Recurrence.RType
                        Case CRecurrence.RecurrenceType.REC_EMPTY
                            .WriteLine("Type:   Empty")

                        Case CRecurrence.RecurrenceType.REC_DAILY
                            .WriteLine("Type:   Daily")
                            ' SubType 0 writes the day interval from Options1. For example,
                            ' Options1 of 3 writes "Occur every 3 day(s)". Any other SubType
                            ' writes "Every day".
                            If oTask.Recurrence.SubType = 0 Then .WriteLine("Sub type:   Occur every " & oTask.Recurrence.Options1 & " day(s)") Else .WriteLine("Sub type:   Every day")
                        Case CRecurrence.RecurrenceType.REC_WEEKLY

                            .WriteLine("Type:   Weekly")
                            .WriteLine("Occur every:   " & CStr(oTask.Recurrence.Options1) & " week(s)")
                            .WriteLine("Occur in the following days:")

                            If oTask.Recurrence.Monday Then _
                                OccurDays = OccurDays & "Monday "

                            If oTask.Recurrence.Tuesday Then _
                                OccurDays = OccurDays & "Tuesday "

                            If oTask.Recurrence.Wendsday Then _
                                OccurDays = OccurDays & "Wendsday "

                            If oTask.Recurrence.Thursday Then _
                                OccurDays = OccurDays & "Thursday "

                            If oTask.Recurrence.Friday Then _
                                OccurDays = OccurDays & "Friday "

                            If oTask.Recurrence.Saturday Then _
                                OccurDays = OccurDays & "Saturday "

                            If oTask.Recurrence.Sunday Then _
                                OccurDays = OccurDays & "Sunday "

                            .WriteLine(OccurDays)

                        Case CRecurrence.RecurrenceType.REC_MONTHLY
                            .WriteLine("Type:   Monthly")

                            If oTask.Recurrence.SubType = 0 Then
                                .WriteLine("Sub type:   Specified day")
                                ' For the monthly specified-day subtype, Options1 is written as it
                                ' is and Options2 as the month interval.
                                .WriteLine("Sub type:   " & oTask.Recurrence.Options1)
                                .WriteLine("Month interval:   " & oTask.Recurrence.Options2)
                            Else
                                .WriteLine("Sub type:   Specified weeks")
                                Day = "Day order:   "
                                ' WeekNumber 0 to 4 maps to First, Second, Third, Fourth and Last.
                                ' Any other value leaves only the "Day order:" label.
                                Select Case oTask.Recurrence.WeekNumber
                                    Case 0
                                        Day = Day & "First"
                                    Case 1
                                        Day = Day & "Second"
                                    Case 2
                                        Day = Day & "Third"
                                    Case 3
                                        Day = Day & "Fourth"
                                    Case 4
                                        Day = Day & "Last"
                                End Select

                                .WriteLine(Day)

                                ' Options1 goes to basGlobal.DayName, and Options2 is written as
                                ' the month interval.
                                .WriteLine("Day: " & basGlobal.DayName(oTask.Recurrence.Options1))
                                .WriteLine("Month interval: " & CStr(oTask.Recurrence.Options2))
                            End If

                        Case CRecurrence.RecurrenceType.REC_YEARLY
                            .WriteLine("Type:   Yearly")

                            If oTask.Recurrence.SubType = 0 Then
                                .WriteLine("Sub type:   Specified day")
                                ' Options1 is passed to MonthName plus one, so a stored 0 is
                                ' passed as 1. Options2 is then written as the day.
                                .WriteLine("Month: " & basGlobal.MonthName(oTask.Recurrence.Options1 + 1))
                                .WriteLine("Day: " & CStr(oTask.Recurrence.Options2))
                            Else
                                .WriteLine("Sub type: Specified week")

                                Day = "Day order:"
                                Select Case oTask.Recurrence.WeekNumber
                                    Case 0
                                        Day = Day & "First"
                                    Case 1
                                        Day = Day & "Second"
                                    Case 2
                                        Day = Day & "Third"
                                    Case 3
                                        Day = Day & "Fourth"
                                    Case 4
                                        Day = Day & "Last"
                                End Select

                                .WriteLine(Day)

                                .WriteLine("Day: " & basGlobal.DayName(oTask.Recurrence.Options1))
                                .WriteLine("Month: " & basGlobal.MonthName(oTask.Recurrence.Options2 + 1))
                            End If

                    End Select

                    ' End details are written only for non-empty recurrences. An OccurencesNo of 0
                    ' together with the zero OA date means no end. A zero EndDate with a count
                    ' such as 5 writes "Occurrences number:   5". Any other EndDate is written as
                    ' a short date.
                    If oTask.Recurrence.RType <> CRecurrence.RecurrenceType.REC_EMPTY Then
                        If oTask.Recurrence.OccurencesNo = 0 And oTask.Recurrence.EndDate = Date.FromOADate(0) Then
                            .WriteLine("End type:   No end")
                        Else
                            ' Date.FromOADate(0) is the value this code compares against to mean
                            ' that no end date has been set.
                            If oTask.Recurrence.EndDate = Date.FromOADate(0) Then
                                .WriteLine("Occurrences number:   " & CStr(oTask.Recurrence.OccurencesNo))
                            Else
                                If oTask.Recurrence.EndDate <> Date.FromOADate(0) Then
                                    .WriteLine("End on:   " & Format(oTask.Recurrence.EndDate, "Short Date"))
                                Else
                                    .WriteLine("End on:   No end")
                                End If
                            End If
                        End If
                    End If
                End With

                FileStream.Close()
                Save2File = True

            End With

        Catch ex As Exception
            Throw New Exception("CTasks Save2File: " & ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Builds the same labelled text as Save2File and returns it as a string, with each line ended
    ''' by vbCrLf. Nothing is written to disk.
    ''' </summary>
    Public Function Copy(ByRef oTask As CTask) As String
        Dim Day, OccurDays As String
        Dim oNotes As CNotes = New CNotes(m_Session)

        Try
            With oTask
                ' Copy starts out as Nothing. VB treats Nothing as an empty string when
                ' concatenating, so the first &= yields just this line.
                Copy &= "Name:   " & oTask.Name & vbCrLf
                Copy &= "Description:   " & oTask.Description & vbCrLf
                Copy &= "Folder:   " & oNotes.GetFolderName(oTask.FolderID) & vbCrLf
                Copy &= "Category:   " & oNotes.GetCategoryName(oTask.CategoryID) & vbCrLf
                If Me.GetTaskStatus(oTask.StatusID) IsNot Nothing Then
                    Copy &= "Status:   " & Me.GetTaskStatus(oTask.StatusID).Text & vbCrLf
                Else
                    Copy &= "Status:   " & vbCrLf
                End If
                Copy &= "Priority:   " & oTask.Priority & vbCrLf
                Copy &= "Start date:   " & CStr(oTask.StartDate) & vbCrLf
                Copy &= "Due date:   " & CStr(oTask.DueDate) & vbCrLf
                Copy &= "Completed:   " & CStr(oTask.Completed) & vbCrLf
                Copy &= "Date completed:   " & CStr(oTask.DateCompleted) & vbCrLf
                Copy &= "Assigned to:   " & oTask.AssignedTo & vbCrLf
                Copy &= "Date last updated:   " & CStr(oTask.DateLastUpdate) & vbCrLf
                Copy &= "Notification" & vbCrLf
                Copy &= "Email to:   " & oTask.Notification.Email & vbCrLf
                Copy &= "CC:   " & oTask.Notification.CC & vbCrLf
                Copy &= "BCC:   " & oTask.Notification.BCC & vbCrLf
                Copy &= "Subject:   " & oTask.Notification.Subject & vbCrLf
                Copy &= "Message:   " & oTask.Notification.Message & vbCrLf
                Copy &= "Status:   " & CStr(oTask.Notification.Status) & vbCrLf
                Copy &= "Sending date:   " & CStr(oTask.Notification.SendingDate) & vbCrLf
                Copy &= "Message:   " & oTask.Notification.Message & vbCrLf
                Copy &= "Recurrence" & vbCrLf

                OccurDays = ""

                ' The recurrence section mirrors Save2File line for line. The only difference is
                ' that some numbers are appended without CStr, relying on VB's implicit conversion
                ' in &.
                Select Case oTask.Recurrence.RType
                    Case CRecurrence.RecurrenceType.REC_EMPTY
                        Copy &= "Type:   Empty" & vbCrLf

                    Case CRecurrence.RecurrenceType.REC_DAILY
                        Copy &= "Type:   Daily" & vbCrLf
                        If oTask.Recurrence.SubType = 0 Then
                            Copy &= "Sub type:   Occur every " & oTask.Recurrence.Options1 & " day(s)" & vbCrLf
                        Else
                            Copy &= "Sub type:   Every day" & vbCrLf
                        End If
                    Case CRecurrence.RecurrenceType.REC_WEEKLY

                        Copy &= "Type:   Weekly" & vbCrLf
                        Copy &= "Occur every:   " & CStr(oTask.Recurrence.Options1) & " week(s)" & vbCrLf
                        Copy &= "Occur in the following days:" & vbCrLf

                        If oTask.Recurrence.Monday Then _
                            OccurDays = OccurDays & "Monday "

                        If oTask.Recurrence.Tuesday Then _
                            OccurDays = OccurDays & "Tuesday "

                        If oTask.Recurrence.Wendsday Then _
                            OccurDays = OccurDays & "Wendsday "

                        If oTask.Recurrence.Thursday Then _
                            OccurDays = OccurDays & "Thursday "

                        If oTask.Recurrence.Friday Then _
                            OccurDays = OccurDays & "Friday "

                        If oTask.Recurrence.Saturday Then _
                            OccurDays = OccurDays & "Saturday "

                        If oTask.Recurrence.Sunday Then _
                            OccurDays = OccurDays & "Sunday "

                        Copy &= OccurDays & vbCrLf

                    Case CRecurrence.RecurrenceType.REC_MONTHLY
                        Copy &= "Type:   Monthly" & vbCrLf

                        If oTask.Recurrence.SubType = 0 Then
                            Copy &= "Sub type:   Specified day" & vbCrLf
                            Copy &= "Sub type:   " & oTask.Recurrence.Options1 & vbCrLf
                            Copy &= "Month interval:   " & oTask.Recurrence.Options2 & vbCrLf
                        Else
                            Copy &= "Sub type:   Specified weeks" & vbCrLf
                            Day = "Day order:   "
                            Select Case oTask.Recurrence.WeekNumber
                                Case 0
                                    Day = Day & "First"
                                Case 1
                                    Day = Day & "Second"
                                Case 2
                                    Day = Day & "Third"
                                Case 3
                                    Day = Day & "Fourth"
                                Case 4
                                    Day = Day & "Last"
                            End Select

                            Copy &= Day & vbCrLf

                            Copy &= "Day: " & basGlobal.DayName(oTask.Recurrence.Options1) & vbCrLf
                            Copy &= "Month interval: " & oTask.Recurrence.Options2 & vbCrLf
                        End If

                    Case CRecurrence.RecurrenceType.REC_YEARLY
                        Copy &= "Type:   Yearly" & vbCrLf

                        If oTask.Recurrence.SubType = 0 Then
                            Copy &= "Sub type:   Specified day" & vbCrLf
                            ' Options1 is again passed to MonthName plus one, the same as in the
                            ' file export, so both outputs name the same month.
                            Copy &= "Month: " & basGlobal.MonthName(oTask.Recurrence.Options1 + 1) & vbCrLf
                            Copy &= "Day: " & oTask.Recurrence.Options2 & vbCrLf
                        Else
                            Copy &= "Sub type: Specified week" & vbCrLf

                            Day = "Day order:"
                            Select Case oTask.Recurrence.WeekNumber
                                Case 0
                                    Day = Day & "First"
                                Case 1
                                    Day = Day & "Second"
                                Case 2
                                    Day = Day & "Third"
                                Case 3
                                    Day = Day & "Fourth"
                                Case 4
                                    Day = Day & "Last"
                            End Select

                            Copy &= Day & vbCrLf

                            Copy &= "Day: " & basGlobal.DayName(oTask.Recurrence.Options1) & vbCrLf
                            Copy &= "Month: " & basGlobal.MonthName(oTask.Recurrence.Options2 + 1) & vbCrLf
                        End If

                End Select

                ' Applies the same end-type rules as Save2File, so the clipboard text and the file
                ' agree.
                If oTask.Recurrence.RType <> CRecurrence.RecurrenceType.REC_EMPTY Then
                    If oTask.Recurrence.OccurencesNo = 0 And oTask.Recurrence.EndDate = Date.FromOADate(0) Then
                        Copy &= "End type:   No end" & vbCrLf
                    Else
                        If oTask.Recurrence.EndDate = Date.FromOADate(0) Then
                            Copy &= "Occurrences number:   " & oTask.Recurrence.OccurencesNo & vbCrLf
                        Else
                            If oTask.Recurrence.EndDate <> Date.FromOADate(0) Then
                                Copy &= "End on:   " & Format(oTask.Recurrence.EndDate, "Short Date") & vbCrLf
                            Else
                                Copy &= "End on:   No end" & vbCrLf
                            End If
                        End If
                    End If
                End If

            End With

        Catch ex As Exception
            Throw New Exception("CTasks Copy: " & ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Moves a task that has a recurrence on to its next occurrence, in memory only. It shifts the
    ''' start and due dates, clears completion, counts down a limited recurrence and resets the
    ''' notification to not sent. It returns True only when a next date exists; a task with no
    ''' RecurrenceID, or no next date, is left unchanged and returns False.
    ''' </summary>
    Public Function ApplyRecurrence(ByVal oTask As CTask) As Boolean
        Dim TaskDate As Date
        Dim lngDays As Integer
        Dim oldid As Integer

        Try
            ApplyRecurrence = False

            'change start date and due date
            If oTask.RecurrenceID > 0 Then

                ' NextOccuranceDate is worked out from the current StartDate. The zero OA date
                ' returned from it means there is no further occurrence.
                TaskDate = oTask.Recurrence.NextOccuranceDate(oTask.StartDate)

                If TaskDate <> Date.FromOADate(0) Then
                    ' The gap in whole days between the old start and the next occurrence. For
                    ' example, a start on day 1 and a next occurrence on day 8 give lngDays = 7.
                    lngDays = CInt(DateDiff(DateInterval.Day, oTask.StartDate, TaskDate))

                    ' oldid is never assigned and so keeps its Integer default of 0. This line and
                    ' the later ones that use it set the task, recurrence and notification IDs,
                    ' and the task's link IDs, to 0.
                    oTask.ID = oldid

                    oTask.DateCompleted = Date.FromOADate(0)

                    ' The due date moves by the same number of days as the start, keeping the
                    ' start-to-due gap. With lngDays = 7, a due date on day 3 becomes day 10. A
                    ' due date still at the zero OA date is left unset.
                    If oTask.DueDate <> Date.FromOADate(0) Then _
                        oTask.DueDate = DateAdd(DateInterval.Day, lngDays, oTask.DueDate)

                    oTask.StartDate = TaskDate
                    oTask.Completed = 0
                    ' Completion is cleared and StatusID is set to -1 for the new occurrence.
                    oTask.StatusID = -1

                    'update recurrence
                    If oTask.RecurrenceID > 0 Then

                        'insert a new recurrence object
                        oTask.Recurrence.ID = oldid

                        ' A positive OccurencesNo counts down one use per move. A count of 3
                        ' becomes 2, and a count of 1 becomes 0, which also switches the type to
                        ' REC_EMPTY. A count of 0 means unlimited and is not changed.
                        If oTask.Recurrence.OccurencesNo > 0 Then
                            oTask.Recurrence.OccurencesNo -= 1
                            If oTask.Recurrence.OccurencesNo = 0 Then _
                                oTask.Recurrence.RType = CRecurrence.RecurrenceType.REC_EMPTY
                        End If

                        oTask.Recurrence.ResetFlags()
                        oTask.RecurrenceID = oldid

                    End If

                    'notifications
                    If oTask.NotificationID > 0 Then

                        oTask.Notification.ID = oldid
                        ' The notification is marked not sent with the zero OA date as its sending
                        ' date, so the next occurrence starts with it unsent.
                        oTask.Notification.Status = CNotification.NotificationStatus.NS_NOTSENT
                        oTask.Notification.SendingDate = Date.FromOADate(0)
                        oTask.Notification.ResetFlags()

                        oTask.NotificationID = oldid
                    End If

                    ' Flags are reset here and also in the catch block, so the object's IsModified
                    ' and IsNew state is cleared whether the move succeeds or fails.
                    oTask.ResetFlags()
                    ApplyRecurrence = True

                End If
            End If

        Catch ex As Exception
            ' The error text uses the prefix "CAlarm ApplyRecurrence: ".
            oTask.ResetFlags()
            ApplyRecurrence = False
            Throw New Exception("CAlarm ApplyRecurrence: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Accepts a sort column name only when it is non-empty and made up entirely of letters,
    ''' digits, underscores, dots and square brackets. "TSK_StartDate" and "[Tasks].[TSK_Name]"
    ''' pass; "TSK_Name DESC" fails because of the space. The Goto methods run this check before
    ''' joining OrderBy into their ORDER BY clause.
    ''' </summary>
    Private Function IsValidOrderBy(ByVal OrderBy As String) As Boolean
        If OrderBy Is Nothing OrElse OrderBy.Length = 0 Then Return False
        For Each ch As Char In OrderBy
            ' The first character outside the allowed set ends the check with False.
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "."c OrElse ch = "["c OrElse ch = "]"c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the first task in udtTask's folder under the chosen sort, or Nothing if the folder
    ''' is empty or the user declines to drop unsaved changes. TSK_ID is the second sort key, so
    ''' tasks with equal sort values always come in the same order.
    ''' </summary>
    Public Function GotoFirst(ByVal udtTask As CTask, ByVal OrderBy As String) As CTask
        Dim cmdCommand As CAMFADO.Command
        Dim lngReturn As Integer
        Dim rsADOObject As Object
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database

            ' When the current task is new or modified, the user is asked to confirm before any
            ' query runs. Answering No returns Nothing without touching the database.
            If udtTask.IsModified Or udtTask.IsNew Then
                lngReturn = CInt(MsgBox("All changes will be lost. Do you want to continue?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "BRITEREX Daily Planner and PIM"))

                If lngReturn = MsgBoxResult.No Then
                    GotoFirst = Nothing
                    Exit Function
                End If
            End If

            ' Sorting by category uses the category name through a LEFT JOIN on Categories rather
            ' than the numeric ID. Tasks with no matching category still appear, with a null name.
            If OrderBy = "TSK_CategoryID" Then
                strSQL = "SELECT Top 1 * FROM Tasks LEFT JOIN Categories ON Categories.CAT_ID =Tasks.TSK_CategoryID WHERE TSK_FolderID=? ORDER BY CAT_Name  ASC,TSK_ID ASC"
            Else
                ' Every OrderBy other than the category case must pass IsValidOrderBy before it is
                ' joined into the SQL. A rejected name throws, and the catch block rethrows it
                ' with the "CTask GotoFirst: " prefix.
                If Not IsValidOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
                strSQL = "SELECT Top 1 * FROM Tasks WHERE TSK_FolderID=? ORDER BY " & OrderBy & "  ASC,TSK_ID ASC"
            End If

            cmdCommand.CommandText = strSQL
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = udtTask.FolderID

            rsADOObject = cmdCommand.ExecuteReader()

            ' TOP 1 gives at most one row, so a single Read decides between a task and Nothing.
            If rsADOObject.Read Then
                GotoFirst = New CTask
                GotoFirst.GetValuesFromRS(rsADOObject)
                rsADOObject.Close()

            Else
                GotoFirst = Nothing

            End If

            rsADOObject.Close()

            ' A full garbage collection is forced, and the method waits for pending finalizers, on
            ' every successful navigation before it returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoFirst = Nothing
            Throw New Exception("CTask GotoFirst: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Mirror of GotoFirst with both sort keys descending. TOP 1 therefore picks the row that would
    ''' come last in ascending order.
    ''' </summary>
    Public Function GotoLast(ByVal udtTask As CTask, ByVal OrderBy As String) As CTask
        Dim cmdCommand As CAMFADO.Command
        Dim lngReturn As Integer
        Dim rsADOObject As Object
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database


            If udtTask.IsModified Or udtTask.IsNew Then
                lngReturn = CInt(MsgBox("All changes will be lost. Do you want to continue?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "BRITEREX Daily Planner and PIM"))

                If lngReturn = MsgBoxResult.No Then
                    GotoLast = Nothing
                    Exit Function
                End If
            End If

            ' The category case sorts by CAT_Name and then TSK_ID, both descending, matching the
            ' reverse of GotoFirst's order.
            If OrderBy = "TSK_CategoryID" Then
                strSQL = "SELECT Top 1 * FROM Tasks LEFT JOIN Categories ON Categories.CAT_ID =Tasks.TSK_CategoryID WHERE TSK_FolderID=? ORDER BY CAT_Name DESC ,TSK_ID DESC"
            Else
                If Not IsValidOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
                strSQL = "SELECT Top 1 * FROM Tasks WHERE TSK_FolderID=? ORDER BY " & OrderBy & " DESC, TSK_ID DESC"
            End If

            cmdCommand.CommandText = strSQL
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = udtTask.FolderID

            rsADOObject = cmdCommand.ExecuteReader()

            If rsADOObject.Read Then
                GotoLast = New CTask
                GotoLast.GetValuesFromRS(rsADOObject)
                rsADOObject.Close()

            Else
                GotoLast = Nothing

            End If

            rsADOObject.Close()

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoLast = Nothing
            Throw New Exception("CTask GotoLast: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the task right after udtTask in its folder under the chosen sort, by reading the
    ''' whole ordered folder until it passes udtTask's row. With IDs in order 5, 9, 12 and a current
    ''' ID of 9, it returns task 12. If the current task is last, or its ID is not in the result,
    ''' the result is Nothing.
    ''' </summary>
    Public Function GotoNext(ByVal udtTask As CTask, ByVal OrderBy As String) As CTask
        Dim cmdCommand As CAMFADO.Command
        Dim lngReturn As Integer
        Dim rsADOObject As Object
        Dim blnReturnNext As Boolean
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)
        GotoNext = Nothing

        Try
            cmdCommand.Connection = m_Session.Connect2Database

            If udtTask.IsModified Or udtTask.IsNew Then
                lngReturn = CInt(MsgBox("All changes will be lost. Do you want to continue?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "BRITEREX Daily Planner and PIM"))

                If lngReturn = MsgBoxResult.No Then
                    GotoNext = Nothing
                    Exit Function
                End If
            End If

            ' Uses the same sort keys as GotoFirst without TOP 1, so the position found by
            ' scanning agrees with the first and last rows.
            If OrderBy = "TSK_CategoryID" Then
                strSQL = "SELECT * FROM Tasks LEFT JOIN Categories ON Categories.CAT_ID =Tasks.TSK_CategoryID WHERE TSK_FolderID=?  ORDER BY CAT_Name ASC ,TSK_ID ASC"
            Else
                If Not IsValidOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
                strSQL = "SELECT * FROM Tasks WHERE TSK_FolderID=? ORDER BY " & OrderBy & " ASC ,TSK_ID ASC"
            End If

            cmdCommand.CommandText = strSQL
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexInteger)).Value = udtTask.FolderID

            rsADOObject = cmdCommand.ExecuteReader()
            ' The flag turns True once the current task's row is seen. The row read after that is
            ' the one returned.
            blnReturnNext = False

            ' Rows are read one at a time and the loop stops as soon as the next task is built.
            ' The time taken grows with the task's position in the folder.
            While rsADOObject.Read
                If blnReturnNext Then
                    GotoNext = New CTask
                    GotoNext.GetValuesFromRS(rsADOObject)
                    Exit While
                Else
                    ' The match is on TSK_ID, so the current task must already be saved. A new
                    ' task's ID finds no row, and the result is Nothing.
                    If rsADOObject.Item("TSK_ID") = udtTask.ID Then blnReturnNext = True
                End If
            End While

            rsADOObject.Close()

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()


        Catch ex As Exception
            GotoNext = Nothing
            Throw New Exception("CTasks GotoNext: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses the same scan as GotoNext over a descending sort, so the row after the current one in
    ''' that order is the previous task. With ascending IDs 5, 9, 12 and a current ID of 9, it
    ''' returns task 5. The first task in ascending order has nothing before it, and the result is
    ''' Nothing.
    ''' </summary>
    Public Function GotoPrevious(ByVal udtTask As CTask, ByVal OrderBy As String) As CTask
        Dim cmdCommand As CAMFADO.Command
        Dim lngReturn As Integer
        Dim rsADOObject As Object
        Dim blnReturnPrevious As Boolean
        Dim strSQL As String

        cmdCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            cmdCommand.Connection = m_Session.Connect2Database


            If udtTask.IsModified Or udtTask.IsNew Then
                lngReturn = CInt(MsgBox("All changes will be lost. Do you want to continue?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "BRITEREX Daily Planner and PIM"))

                If lngReturn = MsgBoxResult.No Then
                    GotoPrevious = Nothing
                    Exit Function
                End If
            End If

            If OrderBy = "TSK_CategoryID" Then
                strSQL = "SELECT * FROM Tasks LEFT JOIN Categories ON Categories.CAT_ID =Tasks.TSK_CategoryID WHERE TSK_FolderID=? ORDER BY CAT_Name DESC, TSK_ID DESC"
            Else
                If Not IsValidOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
                strSQL = "SELECT * FROM Tasks WHERE TSK_FolderID=? ORDER BY " & OrderBy & "  DESC ,TSK_ID DESC"
            End If

            cmdCommand.CommandText = strSQL
            cmdCommand.Parameters.Add("FolderID", cmdCommand.GetAdoType(AMFADOType.briterexInteger)).Value = udtTask.FolderID

            rsADOObject = cmdCommand.ExecuteReader
            ' GotoPrevious is not assigned before the Try, so when no row follows the match it
            ' returns Nothing, the default for a class type.
            blnReturnPrevious = False

            ' The loop stops as soon as the previous task has been read, as in GotoNext.
            While rsADOObject.Read

                If blnReturnPrevious Then
                    GotoPrevious = New CTask
                    GotoPrevious.GetValuesFromRS(rsADOObject)
                    Exit While
                Else
                    If rsADOObject.Item("TSK_ID") = udtTask.ID Then blnReturnPrevious = True
                End If
            End While

            rsADOObject.Close()

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()


        Catch ex As Exception
            GotoPrevious = Nothing
            Throw New Exception("CTasks GotoPrevious: " & ex.Message)
        Finally
            cmdCommand = Nothing
        End Try

    End Function

End Class
