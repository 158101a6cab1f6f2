Partial Public Class CAlarms
    Inherits CAMFCollection

    ''' <summary>
    ''' Session given at construction. Every method uses it for the ADO mode, the database
    ''' connection, the viewer-rights check and the current user ID.
    ''' </summary>
    Private m_Session As CSession
    ''' <summary>
    ''' This constructor always throws, so an instance can only be built through the constructor
    ''' that takes a session.
    ''' </summary>
    Sub New()
        Throw New Exception("CAlarms New: Invalid constructor call - use Session object ")
    End Sub
    ''' <summary>
    ''' Stores the session and requires a connected user. Any error here is rewrapped with the class
    ''' prefix. That includes a Nothing session, which fails when IsUserConnected is read.
    ''' </summary>
    Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If m_Session.IsUserConnected = False Then
                Throw New Exception("CAlarms New: User is not connected")
            End If
        Catch ex As Exception
            Throw New Exception("CAlarms New: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Reads one alarm row by key, then fills in the linked notification, recurrence and
    ''' attachement through their own collection classes. Returns Nothing when no row has that key.
    ''' On any error it throws with the "CAlarms Load:" prefix and returns no object.
    ''' </summary>
    Public Function Load(ByVal AlarmID As Long) As CAlarm
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim r As Object
        Dim oAlarm As CAlarm = Nothing
        Try
            ' The connection comes from the session. No transaction is used because this path only
            ' reads.
            cmd.Connection = m_Session.Connect2Database()
            cmd.CommandText = "SELECT * FROM Alarms WHERE ALA_ID=?"
            ' The ? placeholder is positional, so the parameter name "ID" plays no part in
            ' binding. The alarm key is sent as a big integer to match the Long argument.
            cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = AlarmID
            r = cmd.ExecuteReader()
            ' Only the first row is read. If no row matches, oAlarm stays Nothing, and the child
            ' loading below is skipped.
            If r.Read Then
                oAlarm = New CAlarm
                oAlarm.GetValuesFromRS(r)
            End If
            ' The reader is closed before the children are loaded. Each child Load below opens its
            ' own query through the same session.
            r.Close()
            If Not oAlarm Is Nothing Then
                ' A link ID of zero or less means "no linked row", so the matching object property
                ' is left unset. For example, an alarm with NotificationID 0 and RecurrenceID 7
                ' gets only its Recurrence filled.
                If oAlarm.NotificationID > 0 Then oAlarm.Notification = New CNotifications(m_Session).Load(oAlarm.NotificationID)
                If oAlarm.RecurrenceID > 0 Then oAlarm.Recurrence = New CRecurrences(m_Session).Load(oAlarm.RecurrenceID)
                If oAlarm.AttachementID > 0 Then oAlarm.Attachement = New CAttachements(m_Session).Load(oAlarm.AttachementID)
            End If
            r = Nothing
            cmd = Nothing
        Catch ex As Exception
            oAlarm = Nothing
            Throw New Exception("CAlarms Load: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
        ' Assigned after the Try, so it is reached only when no exception was thrown.
        Load = oAlarm
    End Function
    ''' <summary>
    ''' Inserts a new alarm together with its non-empty attachement, notification and recurrence,
    ''' all in one transaction. The children are written first so that their new keys can be stored
    ''' in the alarm row. Returns the new ALA_ID and also stores it in oAlarm.ID. A data viewer gets
    ''' a message box and a result of 0, because Exit Function leaves the Long return value at its
    ''' default.
    ''' </summary>
    Public Function Add(ByRef oAlarm As CAlarm) As Long
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim mycn As Object
        Dim tr As Object
        Dim oRecurrences As CRecurrences = New CRecurrences(m_Session)
        Dim oNotifications As CNotifications = New CNotifications(m_Session)
        Dim oAttachements As CAttachements = New CAttachements(m_Session)
        Dim lngAlarmID As Long
        Try
            ' The rights check runs before any connection or transaction is opened. The user sees
            ' only the message box, and no exception reaches the caller.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            mycn = m_Session.Connect2Database()
            ' Every statement below shares this transaction. A failure in any child insert, or in
            ' the alarm insert itself, rolls back everything written so far, including children
            ' already inserted.
            tr = mycn.BeginTransaction()

            ' The command is bound to the connection and the transaction before the child calls.
            ' Each child Add receives this same cmd, so its statements run inside tr too.
            cmd.InnerCommand = mycn.CreateCommand()
            cmd.Connection = mycn
            cmd.Transaction = tr

            ' Attachement
            If Not oAlarm.Attachement Is Nothing Then
                ' An empty attachement is skipped, and AttachementID keeps whatever value the
                ' alarm already holds. The new key is read back from the child object after its
                ' Add, so that Add must set Attachement.ID.
                If Not oAlarm.Attachement.IsEmpty Then
                    oAttachements.Add(oAlarm.Attachement, cmd)
                    oAlarm.AttachementID = oAlarm.Attachement.ID
                End If
            End If
            ' Notification
            If Not oAlarm.Notification Is Nothing Then
                ' Same rule as the attachement: only a non-empty notification is inserted, and its
                ' ID is copied into the alarm's link field afterwards.
                If Not oAlarm.Notification.IsEmpty Then
                    oNotifications.Add(oAlarm.Notification, cmd)
                    oAlarm.NotificationID = oAlarm.Notification.ID
                End If
            End If
            ' Recurrence
            If Not oAlarm.Recurrence Is Nothing Then
                ' Same rule for the recurrence. Its new key must be in oAlarm.RecurrenceID before
                ' the alarm INSERT below reads it.
                If Not oAlarm.Recurrence.IsEmpty Then
                    oRecurrences.Add(oAlarm.Recurrence, cmd)
                    oAlarm.RecurrenceID = oAlarm.Recurrence.ID
                End If
            End If
            ' The eleven ? markers are filled in the order the parameters are added below. Each
            ' Add call must therefore keep the column order of this list.
            cmd.CommandText = "INSERT INTO Alarms (ALA_FolderID,ALA_CategoryID,ALA_NotificationID,ALA_RecurrenceID,ALA_AttachementID,ALA_Text,ALA_StartDate,ALA_ReminderDate,ALA_Status,ALA_Reminder,ALA_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?)"
            ' Clearing removes any parameters that the child Add calls left on the shared command.
            cmd.Parameters.Clear()
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.FolderID
            cmd.Parameters.Add("CategoryID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.CategoryID
            cmd.Parameters.Add("NotificationID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.NotificationID
            cmd.Parameters.Add("RecurrenceID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.RecurrenceID
            cmd.Parameters.Add("AttachementID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.AttachementID
            cmd.Parameters.Add("Text", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oAlarm.Text
            cmd.Parameters.Add("StartDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oAlarm.StartDate
            cmd.Parameters.Add("ReminderDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oAlarm.ReminderDate
            cmd.Parameters.Add("Status", cmd.GetAdoType(AMFADOType.briterexSmallInt)).Value = oAlarm.Status
            cmd.Parameters.Add("Reminder", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.Reminder
            cmd.Parameters.Add("ColorCoding", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.ColorCodingID
            ' ExecuteScalar runs the INSERT, and its return value is not used.
            cmd.ExecuteScalar()
            cmd.Parameters.Clear()
            ' @@IDENTITY returns the last identity value generated on this connection. It must
            ' therefore run on the same connection directly after the alarm insert, not after one
            ' of the child inserts. For example, if the insert created row 42, lngAlarmID becomes
            ' 42.
            cmd.CommandText = "SELECT @@IDENTITY"
            lngAlarmID = CType(cmd.ExecuteScalar(), Long)

            oAlarm.ID = lngAlarmID
            tr.Commit() ' Once flags are reset, the alarm cannot be modified until the alarm is reloaded -> commit
            ' ResetFlags runs only after a successful commit. An exception before this point
            ' leaves the alarm's change flags as they were.
            oAlarm.ResetFlags()

            Add = lngAlarmID
        Catch ex As Exception
            ' Rollback may fail, for example when tr was never assigned because the connection
            ' failed. Even then the Finally still throws, and its exception replaces the rollback
            ' error, so the caller sees the original message with the "CAlarm Add:" prefix.
            Try
                tr.Rollback()
            Finally
                Throw New Exception("CAlarm Add: " & ex.Message)
            End Try
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the same transactional sequence as Add: children first, then the alarm row, then the
    ''' identity read. The new key is left only in oAlarm.ID. Returns True on success and False when
    ''' a data viewer is refused. Any database failure ends in an exception, not in a False return.
    ''' </summary>
    Public Function AddAlarms(ByRef oAlarm As CAlarm) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim mycn As Object
        Dim tr As Object
        Dim oRecurrences As CRecurrences = New CRecurrences(m_Session)
        Dim oNotifications As CNotifications = New CNotifications(m_Session)
        Dim oAttachements As CAttachements = New CAttachements(m_Session)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            mycn = m_Session.Connect2Database()
            ' One transaction covers the child inserts and the alarm insert, so they either all
            ' commit or all roll back together.
            tr = mycn.BeginTransaction()

            cmd.InnerCommand = mycn.CreateCommand()
            cmd.Connection = mycn
            cmd.Transaction = tr

            ' Attachement
            If Not oAlarm.Attachement Is Nothing Then
                If Not oAlarm.Attachement.IsEmpty Then
                    ' The child key is taken from the child object after its Add, just as in Add
                    ' above. The shared cmd keeps the child write inside tr.
                    oAttachements.Add(oAlarm.Attachement, cmd)
                    oAlarm.AttachementID = oAlarm.Attachement.ID
                End If
            End If
            ' Notification
            If Not oAlarm.Notification Is Nothing Then
                If Not oAlarm.Notification.IsEmpty Then
                    oNotifications.Add(oAlarm.Notification, cmd)
                    oAlarm.NotificationID = oAlarm.Notification.ID
                End If
            End If
            ' Recurrence
            If Not oAlarm.Recurrence Is Nothing Then
                If Not oAlarm.Recurrence.IsEmpty Then
                    oRecurrences.Add(oAlarm.Recurrence, cmd)
                    oAlarm.RecurrenceID = oAlarm.Recurrence.ID
                End If
            End If
            ' The placeholder order and parameter order match Add exactly. A column added to one
            ' method's INSERT needs the same change in the other.
            cmd.CommandText = "INSERT INTO Alarms (ALA_FolderID,ALA_CategoryID,ALA_NotificationID,ALA_RecurrenceID,ALA_AttachementID,ALA_Text,ALA_StartDate,ALA_ReminderDate,ALA_Status,ALA_Reminder,ALA_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?)"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.FolderID
            cmd.Parameters.Add("CategoryID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.CategoryID
            cmd.Parameters.Add("NotificationID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.NotificationID
            cmd.Parameters.Add("RecurrenceID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.RecurrenceID
            cmd.Parameters.Add("AttachementID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.AttachementID
            cmd.Parameters.Add("Text", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oAlarm.Text
            cmd.Parameters.Add("StartDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oAlarm.StartDate
            cmd.Parameters.Add("ReminderDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oAlarm.ReminderDate
            cmd.Parameters.Add("Status", cmd.GetAdoType(AMFADOType.briterexSmallInt)).Value = oAlarm.Status
            cmd.Parameters.Add("Reminder", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.Reminder
            cmd.Parameters.Add("ColorCoding", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.ColorCodingID
            cmd.ExecuteScalar()
            cmd.Parameters.Clear()
            ' This must follow the alarm INSERT on the same connection, so that the identity read
            ' is the alarm's key and not a child's.
            cmd.CommandText = "SELECT @@IDENTITY"
            oAlarm.ID = CType(cmd.ExecuteScalar(), Long)
            tr.Commit() ' Once flags are reset, the alarm cannot be modified until the alarm is reloaded -> commit
            oAlarm.ResetFlags()
            AddAlarms = True
        Catch ex As Exception
            ' On failure this assignment has no visible effect, because the Finally below always
            ' throws.
            AddAlarms = False
            Try
                tr.Rollback()
            Finally
                Throw New Exception("CAlarm AddAlarms: " & ex.Message)
            End Try
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Brings the stored alarm and its linked rows in line with the in-memory object, all inside
    ''' one transaction. The function has no declared return type and never assigns a result, so
    ''' callers receive Nothing. They learn of success only from the absence of an exception. A data
    ''' viewer is refused with a message box before anything is opened.
    ''' </summary>
    Public Function Update(ByRef oAlarm As CAlarm)
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim mycn As Object
        Dim tr As Object
        Dim oRecurrences As CRecurrences = New CRecurrences(m_Session)
        Dim oNotifications As CNotifications = New CNotifications(m_Session)
        Dim oAttachements As CAttachements = New CAttachements(m_Session)
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            mycn = m_Session.Connect2Database()
            ' Child deletes, updates and inserts share this transaction with the alarm UPDATE, so
            ' a later failure also undoes them.
            tr = mycn.BeginTransaction()

            cmd.InnerCommand = mycn.CreateCommand()
            cmd.Connection = mycn
            cmd.Transaction = tr

            ' Attachement : if new create new, else delete and insert or update
            If Not oAlarm.Attachement Is Nothing Then
                If oAlarm.Attachement.IsEmpty Then
                    ' For example, if the user cleared an attachement whose AttachementID was 12,
                    ' row 12 is deleted and the alarm row is then written with AttachementID 0. An
                    ' empty attachement with ID 0 needs no action.
                    If oAlarm.AttachementID > 0 Then
                        oAttachements.Delete(oAlarm.AttachementID, cmd)
                        oAlarm.AttachementID = 0
                    End If
                Else ' Update 
                    If oAlarm.AttachementID > 0 Then
                        ' An unchanged child is not rewritten, so no statement is issued for it.
                        If oAlarm.Attachement.IsModified Then
                            oAttachements.Update(oAlarm.Attachement, cmd)
                        End If
                    Else ' Add
                        ' Here the new key comes from the return value of Add, not from the
                        ' child's ID property as in Add above.
                        oAlarm.AttachementID = oAttachements.Add(oAlarm.Attachement, cmd)
                    End If
                End If
            End If
            ' Notification      
            If Not oAlarm.Notification Is Nothing Then
                ' Same four-way rule as the attachement. A notification emptied by the user has
                ' its row deleted, and NotificationID becomes 0 before the alarm row is written.
                If oAlarm.Notification.IsEmpty Then
                    If oAlarm.NotificationID > 0 Then
                        oNotifications.Delete(oAlarm.NotificationID, cmd)
                        oAlarm.NotificationID = 0
                    End If
                Else ' Update
                    ' An existing notification is rewritten only when IsModified is set.
                    If oAlarm.NotificationID > 0 Then
                        If oAlarm.Notification.IsModified Then
                            oNotifications.Update(oAlarm.Notification, cmd)
                        End If
                    Else ' Add
                        oAlarm.NotificationID = oNotifications.Add(oAlarm.Notification, cmd)
                    End If
                End If
            End If

            ' Recurrence
            If Not oAlarm.Recurrence Is Nothing Then
                ' Same four-way rule for the recurrence. Every link ID is settled before the
                ' UPDATE below reads the three link fields.
                If oAlarm.Recurrence.IsEmpty Then
                    If oAlarm.RecurrenceID > 0 Then
                        oRecurrences.Delete(oAlarm.RecurrenceID, cmd)
                        oAlarm.RecurrenceID = 0
                    End If
                Else ' Update
                    If oAlarm.RecurrenceID > 0 Then
                        If oAlarm.Recurrence.IsModified Then
                            oRecurrences.Update(oAlarm.Recurrence, cmd)
                        End If
                    Else ' Add
                        ' A recurrence added during an edit gets its key from the return value of
                        ' Add, and that key is written into ALA_RecurrenceID below.
                        oAlarm.RecurrenceID = oRecurrences.Add(oAlarm.Recurrence, cmd)
                    End If
                End If
            End If


            ' Thirteen positional markers: the twelve SET columns in order, then the key for the
            ' WHERE clause last. The parameters below must be added in exactly that order.
            cmd.CommandText = "UPDATE Alarms SET ALA_FolderID=?,ALA_CategoryID=?,ALA_NotificationID=?,ALA_RecurrenceID=?,ALA_AttachementID=?,ALA_Text=?,ALA_StartDate=?,ALA_ReminderDate=?,ALA_Status=?,ALA_Reminder=?,ALA_ColorCodingID=?,ALA_DateLastUpdate=? WHERE ALA_ID=?"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.FolderID
            cmd.Parameters.Add("CategoryID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.CategoryID
            cmd.Parameters.Add("NotificationID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.NotificationID
            cmd.Parameters.Add("RecurrenceID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.RecurrenceID
            cmd.Parameters.Add("AttachementID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.AttachementID
            cmd.Parameters.Add("Text", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oAlarm.Text
            cmd.Parameters.Add("StartDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oAlarm.StartDate
            cmd.Parameters.Add("ReminderDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oAlarm.ReminderDate
            cmd.Parameters.Add("Status", cmd.GetAdoType(AMFADOType.briterexSmallInt)).Value = oAlarm.Status
            cmd.Parameters.Add("Reminder", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.Reminder
            cmd.Parameters.Add("ColorCoding", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.ColorCodingID
            ' The last-update stamp uses this machine's local clock, not the database server's
            ' clock.
            cmd.Parameters.Add("DateLastUpdate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = Now
            ' The row is matched by oAlarm.ID. If no row has that key, nothing is updated, and the
            ' transaction still commits.
            cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.ID
            cmd.ExecuteScalar()
            tr.Commit()
            ' Flags are reset only after the commit. A rolled-back update leaves the alarm still
            ' marked as modified.
            oAlarm.ResetFlags()
        Catch ex As Exception
            Try
                tr.Rollback()
            Finally
                Throw New Exception("CAlarm Update: " & ex.Message)
            End Try
        Finally
            cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the alarm row and its loaded, non-empty child rows in one transaction. The alarm row
    ''' is chosen by oAlarm.ID. Returns True after the commit, or False when a data viewer is
    ''' refused. Failures are rethrown with the "CAlarm Delete:" prefix.
    ''' </summary>
    Public Function Delete(ByVal oAlarm As CAlarm, ByVal lngAlarmID As Integer) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim mycn As Object, tr As Object
        Dim oRecurrences As CRecurrences = New CRecurrences(m_Session)
        Dim oNotifications As CNotifications = New CNotifications(m_Session)
        Dim oAttachements As CAttachements = New CAttachements(m_Session)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            mycn = m_Session.Connect2Database()
            tr = mycn.BeginTransaction()
            cmd.InnerCommand = mycn.CreateCommand()
            cmd.Connection = mycn
            cmd.Transaction = tr

            ' If alarm contains a recurrence, notification or attachement then delete them
            If Not oAlarm.Recurrence Is Nothing Then
                If Not oAlarm.Recurrence.IsEmpty Then
                    oRecurrences.Delete(oAlarm.RecurrenceID, cmd)
                End If
            End If
            If Not oAlarm.Notification Is Nothing Then
                If Not oAlarm.Notification.IsEmpty Then
                    oNotifications.Delete(oAlarm.NotificationID, cmd)
                End If
            End If
            If Not oAlarm.Attachement Is Nothing Then
                If Not oAlarm.Attachement.IsEmpty Then
                    oAttachements.Delete(oAlarm.AttachementID, cmd)
                End If
            End If
            ' The alarm row is deleted after its children, inside the same transaction, so a
            ' failure here also restores the children.
            cmd.CommandText = "DELETE FROM Alarms WHERE ALA_ID=?"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oAlarm.ID
            ' If no row matches, nothing is deleted, and the method still commits and returns
            ' True.
            cmd.ExecuteNonQuery()
            tr.Commit()
            Delete = True
        Catch ex As Exception
            Try
                tr.Rollback()
            Finally
                Throw New Exception("CAlarm Delete: " & ex.Message)
            End Try
        Finally
            cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The Integer argument widens to Long, so overload resolution picks the folder-ID overload of
    ''' LoadAlarmsWithCriteria rather than the String criteria overload.
    ''' </summary>
    Public Function LoadAlarms4Folder(ByVal lngFolderID As Integer) As Boolean
        LoadAlarms4Folder = LoadAlarmsWithCriteria(lngFolderID)
    End Function

    ''' <summary>
    ''' Replaces the collection's contents with every alarm in one folder, sorted by text. Each item
    ''' gets only its own row values through GetValuesFromRS. Unlike Load, no notification,
    ''' recurrence or attachement is attached.
    ''' </summary>
    Public Function LoadAlarmsWithCriteria(ByVal folderID As Long) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim oAlarm As CAlarm
        Try
            cmd.Connection = m_Session.Connect2Database()
            cmd.CommandText = "SELECT * FROM Alarms WHERE ALA_FolderID=? ORDER BY ALA_Text"
            cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = folderID
            Dim r As Object
            r = cmd.ExecuteReader()
            ' Clear runs only after ExecuteReader has succeeded. A failed query therefore keeps
            ' the previous contents, while a failure during reading leaves a partial list.
            Clear()
            While r.Read
                oAlarm = New CAlarm
                oAlarm.GetValuesFromRS(r)
                ' Rows are added in the query's ALA_Text order, so the collection keeps that
                ' order.
                AddToCollection(oAlarm)
            End While
            r.Close()
            LoadAlarmsWithCriteria = True
        Catch ex As Exception
            LoadAlarmsWithCriteria = False
            Throw New Exception("CAlarms LoadAlarmsWithCriteria: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every alarm matching a caller-supplied WHERE text, sorted by text. The criteria is
    ''' inserted verbatim with no parameters. For example, "ALA_Status=1" runs "SELECT * FROM Alarms
    ''' WHERE ALA_Status=1 ORDER BY ALA_Text", and an empty string loads all alarms.
    ''' </summary>
    Public Function LoadAlarmsWithCriteria(ByVal strCriteria As String) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim oAlarm As CAlarm
        Try
            cmd.Connection = m_Session.Connect2Database()
            cmd.CommandText = "SELECT * FROM Alarms"
            ' An empty criteria adds no WHERE clause, so the query covers the whole table.
            If strCriteria = "" Then
            Else
                cmd.CommandText = cmd.CommandText + " WHERE " + strCriteria
            End If
            cmd.CommandText = cmd.CommandText + " ORDER BY ALA_Text"
            Dim r As Object
            r = cmd.ExecuteReader()
            ' As in the folder overload, the old contents are dropped only after the query has
            ' started successfully.
            Clear()
            While r.Read
                oAlarm = New CAlarm
                oAlarm.GetValuesFromRS(r)
                AddToCollection(oAlarm)
            End While
            r.Close()
            LoadAlarmsWithCriteria = True
        Catch ex As Exception
            LoadAlarmsWithCriteria = False
            Throw New Exception("CAlarms LoadAlarmsWithCriteria: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every alarm whose reminder falls on the same calendar day as reminderDate, sorted by
    ''' text. The previous collection contents are replaced.
    ''' </summary>
    Public Function LoadAlarmsInReminderDate(ByVal reminderDate As Date) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim oAlarm As CAlarm
        Try
            cmd.Connection = m_Session.Connect2Database()
            ' datediff with the 'd' interval counts day boundaries, so the time of day is ignored.
            ' A reminder at 09:30 and a parameter at midnight of the same day differ by 0 and
            ' match.
            cmd.CommandText = "SELECT * FROM Alarms WHERE datediff('d',ALA_ReminderDate,?)=0 ORDER BY ALA_Text"
            ' The parameter is named "ID" but carries the date. Binding is positional, so the name
            ' has no effect.
            cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexDate)).Value = reminderDate
            Dim r As Object
            r = cmd.ExecuteReader()
            Clear()
            While r.Read
                oAlarm = New CAlarm
                oAlarm.GetValuesFromRS(r)
                AddToCollection(oAlarm)
            End While
            r.Close()
            LoadAlarmsInReminderDate = True
        Catch ex As Exception
            LoadAlarmsInReminderDate = False
            Throw New Exception("CAlarms LoadAlarmsInReminderDate: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes a plain-text report of one alarm to strFile: its fields, its notification, then its
    ''' recurrence rule and end condition. Folder and category IDs are turned into names through
    ''' CNotes lookups. oAlarm.Notification and oAlarm.Recurrence must both be set, because they are
    ''' read without a Nothing check. Returns True on success, and any error is rethrown with the
    ''' "CAlarm Save2File:" prefix.
    ''' </summary>
    Public Function Save2File(ByVal oAlarm As CAlarm, ByRef strFile As String) As Boolean
        Dim oNotes As CNotes = New CNotes(m_Session)
        Dim myStream As System.IO.StreamWriter
        Dim strTmp As String
        Try
            ' Both branches start the file from empty. StreamWriter(path) overwrites an existing
            ' file, and CreateText creates a new one.
            If System.IO.File.Exists(strFile) = True Then
                myStream = New System.IO.StreamWriter(strFile)
            Else
                myStream = System.IO.File.CreateText(strFile)
            End If
            myStream.WriteLine("Text:   " & oAlarm.Text)
            myStream.WriteLine("Folder:   " & oNotes.GetFolderName(oAlarm.FolderID))
            myStream.WriteLine("Category:   " & oNotes.GetCategoryName(oAlarm.CategoryID))
            ' Dates are joined with the default Date-to-String conversion, so their layout follows
            ' the current culture.
            myStream.WriteLine("Start date:   " & oAlarm.StartDate)
            myStream.WriteLine("Reminder:   " & CStr(oAlarm.Reminder))
            myStream.WriteLine("Date last updated:   " & oAlarm.DateLastUpdate)
            myStream.WriteLine("Notification")
            myStream.WriteLine("Email to:   " & oAlarm.Notification.Email)
            myStream.WriteLine("CC:   " & oAlarm.Notification.CC)
            myStream.WriteLine("BCC:   " & oAlarm.Notification.BCC)
            myStream.WriteLine("Subject:   " & oAlarm.Notification.Subject)
            myStream.WriteLine("Message:   " & oAlarm.Notification.Message)
            myStream.WriteLine("Status:   " & CStr(oAlarm.Notification.Status))
            myStream.WriteLine("Sending date:   " & CStr(oAlarm.Notification.SendingDate))
            myStream.WriteLine("Message:   " & oAlarm.Notification.Message)
            ' Recurrence
            myStream.WriteLine("Recurrence")
            ' strTmp collects either the weekday names or the day-order label, depending on the
            ' branch taken below.
            strTmp = ""
            Select Case oAlarm.Recurrence.RType
                Case CRecurrence.RecurrenceType.REC_EMPTY
                    myStream.WriteLine("Type:   Empty")
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_DAILY
                    myStream.WriteLine("Type:   Daily")
                    ' For a daily recurrence, SubType 0 means "every Options1 days". For example,
                    ' Options1 = 3 prints "Occur every 3 day(s)". Any other SubType prints "Every
                    ' day".
                    If oAlarm.Recurrence.SubType = 0 Then
                        myStream.WriteLine("Sub type:   Occur every " & CStr(oAlarm.Recurrence.Options1) & " day(s)")
                    Else
                        myStream.WriteLine("Sub type:   Every day")
                    End If
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_WEEKLY
                    myStream.WriteLine("Type:   Weekly")
                    ' For a weekly recurrence, Options1 is printed as the week interval.
                    myStream.WriteLine("Occur every:   " & CStr(oAlarm.Recurrence.Options1) & " week(s)")
                    myStream.WriteLine("Occur in the following days:")
                    ' Each set weekday flag is appended in Monday-to-Sunday order, followed by a
                    ' space. With Monday and Friday set, the line reads "Monday Friday ".
                    If oAlarm.Recurrence.Monday Then strTmp = strTmp & "Monday "
                    If oAlarm.Recurrence.Tuesday Then strTmp = strTmp & "Tuesday "
                    If oAlarm.Recurrence.Wendsday Then strTmp = strTmp & "Wendsday "
                    If oAlarm.Recurrence.Thursday Then strTmp = strTmp & "Thursday "
                    If oAlarm.Recurrence.Friday Then strTmp = strTmp & "Friday "
                    If oAlarm.Recurrence.Saturday Then strTmp = strTmp & "Saturday "
                    If oAlarm.Recurrence.Sunday Then strTmp = strTmp & "Sunday "
                    myStream.WriteLine(strTmp)
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_MONTHLY
                    myStream.WriteLine("Type:   Monthly")
                    ' For a monthly recurrence, SubType 0 prints Options1 as the day and Options2
                    ' as the month interval. Otherwise WeekNumber gives the day order, Options1
                    ' the weekday and Options2 the interval.
                    If oAlarm.Recurrence.SubType = 0 Then
                        myStream.WriteLine("Sub type:   Specified day")
                        myStream.WriteLine("Sub type:   " & CStr(oAlarm.Recurrence.Options1))
                        myStream.WriteLine("Month interval:   " & CStr(oAlarm.Recurrence.Options2))
                    Else
                        myStream.WriteLine("Sub type:   Specified weeks")
                        strTmp = "Day order:   "
                        ' WeekNumber 0 to 4 maps to First through Last. Any other value matches no
                        ' case, and only the label "Day order:   " is written.
                        Select Case oAlarm.Recurrence.WeekNumber
                            Case 0
                                strTmp = (strTmp & "First")
                                Exit Select
                            Case 1
                                strTmp = (strTmp & "Second")
                                Exit Select
                            Case 2
                                strTmp = (strTmp & "Third")
                                Exit Select
                            Case 3
                                strTmp = (strTmp & "Fourth")
                                Exit Select
                            Case 4
                                strTmp = (strTmp & "Last")
                                Exit Select
                        End Select
                        myStream.WriteLine(strTmp)
                        ' Options1 is passed unchanged to basGlobal.DayName in the monthly and
                        ' yearly week-based forms.
                        myStream.WriteLine("Day: " & basGlobal.DayName(oAlarm.Recurrence.Options1))
                        myStream.WriteLine("Month interval: " & CStr(oAlarm.Recurrence.Options2))
                    End If
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_YEARLY
                    myStream.WriteLine("Type:   Yearly")
                    ' For a yearly recurrence, SubType 0 prints a month from Options1 and a day
                    ' from Options2. The other sub type prints a day order, a weekday from
                    ' Options1 and a month from Options2.
                    If oAlarm.Recurrence.SubType = 0 Then
                        myStream.WriteLine("Sub type:   Specified day")
                        ' Options1 is shifted by one before the month lookup, so a stored 0 is
                        ' passed as 1.
                        myStream.WriteLine("Month: " & basGlobal.MonthName(oAlarm.Recurrence.Options1 + 1))
                        myStream.WriteLine("Day: " & CStr(oAlarm.Recurrence.Options2))
                    Else
                        myStream.WriteLine("Sub type: Specified week")
                        strTmp = "Day order:"
                        Select Case oAlarm.Recurrence.WeekNumber
                            Case 0
                                strTmp = (strTmp & "First")
                                Exit Select
                            Case 1
                                strTmp = (strTmp & "Second")
                                Exit Select
                            Case 2
                                strTmp = (strTmp & "Third")
                                Exit Select
                            Case 3
                                strTmp = (strTmp & "Fourth")
                                Exit Select
                            Case 4
                                strTmp = (strTmp & "Last")
                                Exit Select
                        End Select
                        myStream.WriteLine(strTmp)
                        myStream.WriteLine("Day: " & basGlobal.DayName(oAlarm.Recurrence.Options1))
                        ' Here the month comes from Options2 and is shifted by one, the same way
                        ' Options1 is shifted in the specified-day form.
                        myStream.WriteLine("Month: " & basGlobal.MonthName(oAlarm.Recurrence.Options2 + 1))
                    End If
                    Exit Select
            End Select
            ' The end condition is written only for a non-empty recurrence. Date.FromOADate(0),
            ' the OLE Automation zero date, is treated as "no end date". A count of 0 with no end
            ' date prints "No end". For example, count 5 with no end date prints "Occurrences
            ' number: 5". Any set end date prints "End on" with the short date, even when a count
            ' is also stored.
            If oAlarm.Recurrence.RType <> CRecurrence.RecurrenceType.REC_EMPTY Then
                If oAlarm.Recurrence.OccurencesNo = 0 And oAlarm.Recurrence.EndDate = Date.FromOADate(0) Then
                    myStream.WriteLine("End type:   No end")
                Else
                    If oAlarm.Recurrence.EndDate = Date.FromOADate(0) Then
                        myStream.WriteLine("Occurrences number:   " & CStr(oAlarm.Recurrence.OccurencesNo))
                    Else
                        If oAlarm.Recurrence.EndDate <> Date.FromOADate(0) Then
                            myStream.WriteLine("End on:   " & Format(oAlarm.Recurrence.EndDate, "Short Date"))
                        Else
                            myStream.WriteLine("End on:   empty date")
                        End If
                    End If
                End If
            End If
            ' Closing flushes the buffered text to disk. Until then the file may be incomplete.
            myStream.Close()
            Save2File = True
        Catch ex As Exception
            Throw New Exception("CAlarm Save2File: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds the same report as Save2File as a string of CRLF-terminated lines, for example for
    ''' the clipboard. It has the same requirement that Notification and Recurrence are set. Type
    ''' lines here read "Type : ..." where the file report writes "Type:   ...".
    ''' </summary>
    Public Function Copy(ByVal oAlarm As CAlarm) As String
        Dim oNotes As CNotes = New CNotes(m_Session)
        Dim strTmp As String = ""
        Try
            strTmp = strTmp & "Text:   " & oAlarm.Text & vbCrLf
            strTmp = strTmp & "Folder:   " & oNotes.GetFolderName(oAlarm.FolderID) & vbCrLf
            strTmp = strTmp & "Category:   " & oNotes.GetCategoryName(oAlarm.CategoryID) & vbCrLf
            strTmp = strTmp & "Start date:   " & oAlarm.StartDate & vbCrLf
            strTmp = strTmp & "Reminder:   " & CStr(oAlarm.Reminder) & vbCrLf
            strTmp = strTmp & "Date last updated:   " & oAlarm.DateLastUpdate & vbCrLf
            strTmp = strTmp & "Notification" & vbCrLf
            strTmp = strTmp & "Email to:   " & oAlarm.Notification.Email & vbCrLf
            strTmp = strTmp & "CC:   " & oAlarm.Notification.CC & vbCrLf
            strTmp = strTmp & "BCC:   " & oAlarm.Notification.BCC & vbCrLf
            strTmp = strTmp & "Subject:   " & oAlarm.Notification.Subject & vbCrLf
            strTmp = strTmp & "Message:   " & oAlarm.Notification.Message & vbCrLf
            strTmp = strTmp & "Status:   " & CStr(oAlarm.Notification.Status) & vbCrLf
            strTmp = strTmp & "Sending date:   " & CStr(oAlarm.Notification.SendingDate) & vbCrLf
            strTmp = strTmp & "Message:   " & oAlarm.Notification.Message & vbCrLf
            ' Recurrence
            strTmp = strTmp & "Recurrence" & vbCrLf
            ' strDay collects either the weekday names or the day-order label, as strTmp does in
            ' Save2File.
            Dim strDay As String = ""
            Select Case oAlarm.Recurrence.RType
                Case CRecurrence.RecurrenceType.REC_EMPTY
                    strTmp = strTmp & "Type : Empty" & vbCrLf
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_DAILY
                    strTmp = strTmp & "Type : Daily" & vbCrLf
                    ' SubType 0 prints "every Options1 days". Any other SubType prints "Every
                    ' day", matching the file report.
                    If oAlarm.Recurrence.SubType = 0 Then
                        strTmp = strTmp & "Sub type:   Occur every " & CStr(oAlarm.Recurrence.Options1) & " day(s)" & vbCrLf
                    Else
                        strTmp = strTmp & "Sub type:   Every day" & vbCrLf
                    End If
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_WEEKLY
                    strTmp = strTmp & "Type : Weekly" & vbCrLf
                    strTmp = strTmp & "Occur every:   " & CStr(oAlarm.Recurrence.Options1) & " week(s)" & vbCrLf
                    strTmp = strTmp & "Occur in the following days:" & vbCrLf
                    ' Weekdays are appended in Monday-to-Sunday order, each followed by a space,
                    ' before being added as one line.
                    If oAlarm.Recurrence.Monday Then strDay = strDay & "Monday "
                    If oAlarm.Recurrence.Tuesday Then strDay = strDay & "Tuesday "
                    If oAlarm.Recurrence.Wendsday Then strDay = strDay & "Wendsday "
                    If oAlarm.Recurrence.Thursday Then strDay = strDay & "Thursday "
                    If oAlarm.Recurrence.Friday Then strDay = strDay & "Friday "
                    If oAlarm.Recurrence.Saturday Then strDay = strDay & "Saturday "
                    If oAlarm.Recurrence.Sunday Then strDay = strDay & "Sunday "
                    strTmp = strTmp & strDay & vbCrLf
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_MONTHLY
                    strTmp = strTmp & "Type : Monthly" & vbCrLf
                    If oAlarm.Recurrence.SubType = 0 Then
                        strTmp = strTmp & "Sub type:   Specified day" & vbCrLf
                        strTmp = strTmp & "Sub type:   " & CStr(oAlarm.Recurrence.Options1) & vbCrLf
                        strTmp = strTmp & "Month interval:   " & CStr(oAlarm.Recurrence.Options2) & vbCrLf
                    Else
                        strTmp = strTmp & "Sub type:   Specified weeks" & vbCrLf
                        strDay = "Day order:   "
                        ' WeekNumber 0 to 4 maps to First through Last. Other values leave only
                        ' the "Day order:   " label.
                        Select Case oAlarm.Recurrence.WeekNumber
                            Case 0
                                strDay = strDay & "First"
                                Exit Select
                            Case 1
                                strDay = strDay & "Second"
                                Exit Select
                            Case 2
                                strDay = strDay & "Third"
                                Exit Select
                            Case 3
                                strDay = strDay & "Fourth"
                                Exit Select
                            Case 4
                                strDay = strDay & "Last"
                                Exit Select
                        End Select
                        strTmp = strTmp & strDay & vbCrLf
                        strTmp = strTmp & "Day: " & basGlobal.DayName(oAlarm.Recurrence.Options1) & vbCrLf
                        strTmp = strTmp & "Month interval: " & CStr(oAlarm.Recurrence.Options2) & vbCrLf
                    End If
                    Exit Select
                Case CRecurrence.RecurrenceType.REC_YEARLY
                    strTmp = strTmp & "Type : Yearly" & vbCrLf
                    If oAlarm.Recurrence.SubType = 0 Then
                        strTmp = strTmp & "Sub type:   Specified day" & vbCrLf
                        ' As in the file report, Options1 is shifted by one before the month
                        ' lookup.
                        strTmp = strTmp & "Month: " & basGlobal.MonthName(oAlarm.Recurrence.Options1 + 1) & vbCrLf
                        strTmp = strTmp & "Day: " & CStr(oAlarm.Recurrence.Options2) & vbCrLf
                    Else
                        strTmp = strTmp & "Sub type: Specified week" & vbCrLf
                        strDay = "Day order:"
                        Select Case oAlarm.Recurrence.WeekNumber
                            Case 0
                                strDay = strDay & "First"
                                Exit Select
                            Case 1
                                strDay = strDay & "Second"
                                Exit Select
                            Case 2
                                strDay = strDay & "Third"
                                Exit Select
                            Case 3
                                strDay = strDay & "Fourth"
                                Exit Select
                            Case 4
                                strDay = strDay & "Last"
                                Exit Select
                        End Select
                        strTmp = strTmp & strDay & vbCrLf
                        strTmp = strTmp & "Day: " & basGlobal.DayName(oAlarm.Recurrence.Options1) & vbCrLf
                        strTmp = strTmp & "Month: " & basGlobal.MonthName(oAlarm.Recurrence.Options2 + 1) & vbCrLf
                    End If
                    Exit Select
            End Select
            ' The same end-condition rules as Save2File: no count and the zero date mean no end,
            ' only the zero date means a count, and otherwise the end date is shown.
            If oAlarm.Recurrence.RType <> CRecurrence.RecurrenceType.REC_EMPTY Then
                If oAlarm.Recurrence.OccurencesNo = 0 And oAlarm.Recurrence.EndDate = Date.FromOADate(0) Then
                    strTmp = strTmp & "End type:   No end" & vbCrLf
                Else
                    If oAlarm.Recurrence.EndDate = Date.FromOADate(0) Then
                        strTmp = strTmp & "Occurrences number:   " & CStr(oAlarm.Recurrence.OccurencesNo) & vbCrLf
                    Else
                        If oAlarm.Recurrence.EndDate <> Date.FromOADate(0) Then
                            strTmp = strTmp & "End on:   " & Format(oAlarm.Recurrence.EndDate, "Short Date") & vbCrLf
                        Else
                            strTmp = strTmp & "End on:   empty Date" & vbCrLf
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception("CAlarm Copy: " & ex.Message)
        End Try
        ' Assigned after the Try, so it is reached only when no exception was thrown.
        Copy = strTmp
    End Function
    ''' <summary>
    ''' Decides whether the current user should still be shown this alarm for dtmDate. The answer is
    ''' returned through blnShow, while the function result only reports that the query ran (True).
    ''' blnShow becomes False when a ViewedAlarms row for this alarm and user has a VA_Date equal to
    ''' dtmDate. MarkSeenByUser writes such rows.
    ''' </summary>
    Public Function SeenByUser(ByVal dtmDate As Date, ByRef blnShow As Boolean, ByVal oAlarm As CAlarm) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim r As Object
        Dim strCommand As String
        Try
            cmd.Connection = m_Session.Connect2Database()
            ' The alarm ID and the session's user ID are written into the SQL text directly. No
            ' parameters are bound on this command.
            strCommand = "SELECT * FROM ViewedAlarms WHERE VA_AlarmID=" & oAlarm.ID & " AND VA_UserID=" & m_Session.UserID
            cmd.CommandText = strCommand
            r = cmd.ExecuteReader()
            ' blnShow starts as True and is switched off by any matching row. If there are no
            ' rows, the alarm is shown.
            blnShow = True ' Suppose it takes place
            While r.Read
                ' The comparison includes the time of day. For example, a row stored for 08:00
                ' does not match a dtmDate of 08:05 on the same day.
                If dtmDate = r.Item("VA_Date") Then blnShow = False
            End While
            r.Close()
            SeenByUser = True
        Catch ex As Exception
            SeenByUser = False
            Throw New Exception("CAlarm SeenByUser: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Records that the current user has seen this alarm for dtmDate, so a later SeenByUser call
    ''' with the same date sets blnShow to False. No check for an existing row is made, so repeated
    ''' calls insert repeated rows. Returns True on success and rethrows failures.
    ''' </summary>
    Public Function MarkSeenByUser(ByVal dtmDate As Date, ByVal oAlarm As CAlarm) As Boolean
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim r As Object
        Dim strCommand As String
        Try
            cmd.Connection = m_Session.Connect2Database()
            ' The date goes into the SQL as quoted text, produced by the implicit Date-to-String
            ' conversion of the current culture. The stored value therefore depends on how the
            ' database parses that text.
            strCommand = "INSERT INTO ViewedAlarms (VA_AlarmID,VA_UserID,VA_Date) VALUES (" & oAlarm.ID & "," & m_Session.UserID & ",'" & dtmDate & "')"
            cmd.CommandText = strCommand
            ' ExecuteReader runs the INSERT. The reader it returns has no rows and is just closed.
            r = cmd.ExecuteReader()
            MarkSeenByUser = True
            r.Close()
        Catch ex As Exception
            MarkSeenByUser = False
            Throw New Exception("CAlarm MarkSeenByUser: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first alarm of the current alarm's folder in the given sort order, or Nothing
    ''' when the folder is empty or the user declines to discard unsaved changes. The current object
    ''' is not saved or changed. The caller is expected to replace it with the returned alarm.
    ''' </summary>
    Public Function GotoFirst(ByVal oAlarm As CAlarm, ByVal OrderBy As String) As CAlarm
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim strSQL As String
        Dim mR As Object
        Dim lngAnswer As Integer
        Try
            cmd.Connection = m_Session.Connect2Database()
            ' The prompt comes before any query. Answering No returns Nothing, the same result as
            ' an empty folder, so callers cannot tell the two apart.
            If oAlarm.IsModified Or oAlarm.IsNew Then
                lngAnswer = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If lngAnswer = MsgBoxResult.No Then
                    GotoFirst = Nothing
                    Exit Function
                End If
            End If
            ' Sorting by category is special-cased to sort by category name through a LEFT JOIN,
            ' rather than by the numeric ID. The LEFT JOIN keeps alarms that have no matching
            ' category.
            If OrderBy = "ALA_CategoryID" Then
                strSQL = "SELECT Top 1 * FROM Alarms LEFT JOIN Categories ON Categories.CAT_ID =Alarms.ALA_CategoryID WHERE ALA_FolderID=? ORDER BY CAT_Name ASC, ALA_ID ASC"
            Else
                ' The Like pattern rejects any OrderBy containing a character other than a letter,
                ' digit, underscore or dot. For example, "ALA_Text" passes, while "ALA_Text DESC"
                ' throws because of the space. Only a value that passes is concatenated into the
                ' SQL below.
                If OrderBy Like "*[!A-Za-z0-9_.]*" Then Throw New Exception("Invalid sort column")
                ' ALA_ID as a second key gives rows with equal sort values a fixed order. GotoNext
                ' and GotoPrevious rely on that order to step past the current alarm consistently.
                strSQL = "SELECT Top 1 * FROM Alarms WHERE ALA_FolderID=? ORDER BY " & OrderBy & " ASC, ALA_ID ASC"
            End If
            cmd.CommandText = strSQL
            ' The current alarm's FolderID limits the search, so navigation never leaves its
            ' folder.
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = oAlarm.FolderID
            mR = cmd.ExecuteReader()
            ' Only the first row of the ordered result is used. An empty result leaves the return
            ' value as Nothing.
            If mR.Read Then
                GotoFirst = New CAlarm
                GotoFirst.GetValuesFromRS(mR)
                mR.Close()
            Else
                GotoFirst = Nothing
            End If
            mR.close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoFirst = Nothing
            Throw New Exception("CTask GotoFirst: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the last alarm of the current alarm's folder: both sort keys are reversed, so the
    ''' top row is the final row of GotoFirst's order. It prompts about unsaved changes and returns
    ''' Nothing on No or on an empty folder.
    ''' </summary>
    Public Function GotoLast(ByVal oAlarm As CAlarm, ByVal OrderBy As String) As CAlarm
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim strsql As String, r As Object, lngAnswer As Integer
        Try
            cmd.Connection = m_Session.Connect2Database()
            If oAlarm.IsModified Or oAlarm.IsNew Then
                lngAnswer = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If lngAnswer = MsgBoxResult.No Then
                    GotoLast = Nothing
                    Exit Function
                End If
            End If
            ' Category sorting again uses the category name and ALA_ID, both descending, so it
            ' mirrors GotoFirst.
            If OrderBy = "ALA_CategoryID" Then
                strsql = "SELECT Top 1 * FROM Alarms LEFT JOIN Categories ON Categories.CAT_ID =Alarms.ALA_CategoryID WHERE ALA_FolderID=? ORDER BY CAT_Name DESC, ALA_ID DESC"
            Else
                ' The same column-name check as GotoFirst: any character outside letters, digits,
                ' underscore and dot throws "Invalid sort column".
                If OrderBy Like "*[!A-Za-z0-9_.]*" Then Throw New Exception("Invalid sort column")
                strsql = "SELECT Top 1 * FROM Alarms WHERE ALA_FolderID=? ORDER BY " & OrderBy & " DESC, ALA_ID DESC"
            End If
            cmd.CommandText = strsql
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = oAlarm.FolderID
            r = cmd.ExecuteReader()
            If r.Read Then
                GotoLast = New CAlarm
                GotoLast.GetValuesFromRS(r)
                r.Close()
            Else
                GotoLast = Nothing
            End If
            r.close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoLast = Nothing
            Throw New Exception("CTask GotoLast: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the alarm that follows the current one in the folder's sort order. It reads the
    ''' whole ordered folder and returns the row after the one whose ALA_ID matches oAlarm.ID. For
    ''' example, with the order 5, 9, 3, current 9 yields 3. Current 3 (the last row), or a new
    ''' alarm whose ID is not in the folder, yields Nothing.
    ''' </summary>
    Public Function GotoNext(ByVal oAlarm As CAlarm, ByVal OrderBy As String) As CAlarm
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim strSQL As String, IDFound As Boolean = False
        Dim mR As Object, lngAnswer As Integer
        Try
            cmd.Connection = m_Session.Connect2Database()
            If oAlarm.IsModified Or oAlarm.IsNew Then
                lngAnswer = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If lngAnswer = MsgBoxResult.No Then
                    GotoNext = Nothing
                    Exit Function
                End If
            End If
            ' Uses the same ordering as GotoFirst, so stepping from the first alarm with GotoNext
            ' visits every row in that order.
            If OrderBy = "ALA_CategoryID" Then
                strSQL = "SELECT * FROM Alarms LEFT JOIN Categories ON Categories.CAT_ID =Alarms.ALA_CategoryID WHERE ALA_FolderID=? ORDER BY CAT_Name ASC, ALA_ID ASC"
            Else
                If OrderBy Like "*[!A-Za-z0-9_.]*" Then Throw New Exception("Invalid sort column")
                strSQL = "SELECT * FROM Alarms WHERE ALA_FolderID=? ORDER BY " & OrderBy & " ASC, ALA_ID ASC"
            End If
            cmd.CommandText = strSQL
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = oAlarm.FolderID
            mR = cmd.ExecuteReader()
            ' A linear scan over every alarm in the folder. The cost grows with folder size, and
            ' the loop stops as soon as the next row is built.
            While mR.Read
                If IDFound Then
                    GotoNext = New CAlarm
                    GotoNext.GetValuesFromRS(mR)
                    Exit While
                End If
                ' The ID test comes after the IDFound check, so the matching row itself is never
                ' returned. The next iteration builds the following row.
                If mR.Item("ALA_ID") = oAlarm.ID Then IDFound = True
            End While
            mR.Close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoNext = Nothing
            Throw New Exception("CTasks GotoNext: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the alarm before the current one. It scans the folder in fully reversed order and
    ''' takes the row after the match. With the ascending order 5, 9, 3, the reversed scan is 3, 9,
    ''' 5, so current 9 yields 5. The first alarm, or an ID not in the folder, yields Nothing.
    ''' </summary>
    Public Function GotoPrevious(ByVal oAlarm As CAlarm, ByVal orderBy As String) As CAlarm
        Dim cmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim strSQL As String, IDFound As Boolean = False
        Dim mR As Object, lngAnswer As Integer
        Try
            cmd.Connection = m_Session.Connect2Database()
            If oAlarm.IsModified Or oAlarm.IsNew Then
                lngAnswer = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If lngAnswer = MsgBoxResult.No Then
                    GotoPrevious = Nothing
                    Exit Function
                End If
            End If
            ' Reversing both sort keys gives the exact reverse of GotoNext's order, including ties
            ' broken by ALA_ID. That makes Previous the mirror of Next.
            If orderBy = "ALA_CategoryID" Then
                strSQL = "SELECT * FROM Alarms LEFT JOIN Categories ON Categories.CAT_ID =Alarms.ALA_CategoryID WHERE ALA_FolderID=? ORDER BY CAT_Name DESC, ALA_ID DESC"
            Else
                If orderBy Like "*[!A-Za-z0-9_.]*" Then Throw New Exception("Invalid sort column")
                strSQL = "SELECT * FROM Alarms WHERE ALA_FolderID=? ORDER BY " & orderBy & "  DESC, ALA_ID DESC"
            End If
            cmd.CommandText = strSQL
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = oAlarm.FolderID
            mR = cmd.ExecuteReader()
            While mR.Read
                If IDFound Then
                    GotoPrevious = New CAlarm
                    GotoPrevious.GetValuesFromRS(mR)
                    Exit While
                End If
                ' As in GotoNext, the matching row is skipped, and the next row read in descending
                ' order is the previous alarm.
                If mR.Item("ALA_ID") = oAlarm.ID Then IDFound = True
            End While
            mR.Close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoPrevious = Nothing
            Throw New Exception("CTasks GotoPrevious: " & ex.Message)
        Finally
            cmd = Nothing
        End Try
    End Function

End Class
