''' <summary>
''' Maps rows of the Events table to CEvent objects, either loading them into the inherited
''' collection or returning them one at a time, and writes event changes back. Every method takes
''' its ADO mode and connection from the session stored at construction. Write methods begin a
''' transaction, bind one CAMFADO.Command to it and hand that same command to CNotifications and
''' CRecurrences, so child rows and the event row commit or roll back together. Two methods instead
''' work on a command supplied by the caller and leave commit to it. Rows written by saveEventDate
''' into EventDates are read back by LoadRecEventsWithCriteria to place events on the days they
''' occur.
''' </summary>
Public Class CEvents
    Inherits CAMFCollection
    '======================================================================================================================
    ' Members
    '======================================================================================================================
#Region "Modules variables..."
    ''' <summary>
    ''' Set once by the session constructor and read by every method for the ADO mode, the database
    ''' connection and the viewer-only check. No method here assigns it again, so all work of one
    ''' instance goes through the same session.
    ''' </summary>
    Private m_Session As CSession
#End Region

#Region "Init..."
    '======================================================================================================================
    ' Name: New
    '======================================================================================================================
    Public Sub New()
        MyBase.New()
        ' Always throws after the base constructor runs, so this form can never produce a usable
        ' instance. Every working instance therefore comes through the session overload, which
        ' guarantees m_Session is set before any other method runs.
        Throw New Exception("CEvents New: Invalid constructor call - use Session object ")
    End Sub

    '======================================================================================================================
    ' Name: New
    '======================================================================================================================
    Public Sub New(ByRef oSession As CSession)
        MyBase.New()
        Try
            ' The connection check reads the stored field, so the assignment has to come first. A
            ' Nothing session makes the property access throw. The catch rewraps every failure, so
            ' a disconnected user surfaces as "CEvents New: CEvents New: User is not connected".
            m_Session = oSession
            If Not m_Session.IsUserConnected Then Throw New Exception("CEvents New: User is not connected")
        Catch ex As Exception
            Throw New Exception("CEvents New: " & ex.Message)
        End Try
    End Sub

    '======================================================================================================================
    ' Name: IsSafeSqlName
    '======================================================================================================================
    Private Function IsSafeSqlName(ByVal strName As String) As Boolean
        ' Nothing is rejected before the regex runs, so callers get False rather than an
        ' exception.
        If strName Is Nothing Then Return False
        ' Accepts a leading letter or underscore followed by letters, digits, underscores or dots.
        ' "EVE_StartDate" and "Events.EVE_ID" pass, while "EVE_StartDate DESC", "1st" or any text
        ' with a quote, space or semicolon fails. It guards the sort column and the date-part
        ' code, which sit in positions of the SQL text that cannot take a ? parameter.
        Return System.Text.RegularExpressions.Regex.IsMatch(strName, "^[A-Za-z_][A-Za-z0-9_\.]*$")
    End Function

    '======================================================================================================================
    ' Name: saveEventDate
    '======================================================================================================================
    Public Sub saveEventDate(ByVal oEvent As CEvent, dat As Date)

        ' Stores one EventDates row pairing the event's ID with a date, inside its own short
        ' transaction. LoadRecEventsWithCriteria later joins on these rows to decide which events
        ' fall in a requested period.
        Dim oCommand As CAMFADO.Command
        Dim MyTrans As Object

        Try
            oCommand = New CAMFADO.Command(m_Session.AdoMode)
            Dim connect = m_Session.Connect2Database
            MyTrans = connect.BeginTransaction
            oCommand.InnerCommand = connect.CreateCommand
            oCommand.Connection = connect
            oCommand.Transaction = MyTrans  'Associate transaction with connection
            ' The event ID goes into the SQL text and the date through the single ? placeholder.
            ' No column list is given, so the row is filled in the table's own column order: the
            ' ID first, then the date.
            oCommand.CommandText = "INSERT INTO EventDates values(" & Convert.ToString(oEvent.ID) & ",?)"
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("FolderName", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = dat
            oCommand.ExecuteNonQuery()
            ' Commit comes only after the insert succeeded. The catch below rolls back and
            ' rethrows with the method name prefixed.
            MyTrans.Commit()
        Catch ex As Exception
            MyTrans.Rollback()
            Throw New Exception("CEvents saveEventDate: " & ex.Message)
        End Try

    End Sub
    '==================================================================================================================
    ' Name: ViewEvent
    '==================================================================================================================
    Public Sub ViewEvent(ByVal oEvent As CEvent)

        ' Records that an event was viewed by inserting three values into ViewedEvents: the event
        ' ID negated, a user ID of 0 and the current local time.
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim oConnect, MyTrans As Object
        Dim pSQL As String

        Try

            oConnect = m_Session.Connect2Database
            MyTrans = oConnect.BeginTransaction

            oCommand.InnerCommand = oConnect.CreateCommand
            oCommand.Connection = oConnect
            oCommand.Transaction = MyTrans

            pSQL = "insert into ViewedEvents values(? ,?, ?)"
            oCommand.CommandText = pSQL

            ' Worked example: an event with ID 42 is stored as -42. The three parameters fill the
            ' three ? placeholders in the order they are added here.
            oCommand.Parameters.Add("EventID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ID * -1
            oCommand.Parameters.Add("UserID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = 0
            oCommand.Parameters.Add("ViewEventDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = Now

            oCommand.ExecuteNonQuery()
            ' On any failure before this point, the catch rolls the insert back and rethrows.
            ' Callers see either a stored row or an exception, never a partial write.
            MyTrans.Commit()

        Catch ex As Exception
            MyTrans.Rollback()
            Throw New Exception("CEvents ViewEvent: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Sub

    '==================================================================================================================
    ' Name: Load
    '==================================================================================================================
    Public Function Load(ByVal EventID As Long) As CEvent

        '****************************************************
        ' Load a specified event
        '****************************************************

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        ' Loads one event by its key, together with the notification and recurrence it refers to.
        ' The method returns Nothing when no row has that ID.
        Dim rsTemp As Object
        Dim udtEvent As CEvent
        Dim collNotifications As CNotifications
        Dim collRecurrences As CRecurrences

        Try
            ' Starting from Nothing lets an ID with no matching row fall through to the final
            ' Return as Nothing, rather than as an empty event.
            udtEvent = Nothing

            '*** Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            '*** Set command text
            oCommand.CommandText = "SELECT * FROM Events WHERE EVE_ID=?"

            '*** Set parameters
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = EventID

            '*** Execute query, load values into the Event object
            rsTemp = oCommand.ExecuteReader()
            ' Only the first row is read, since EVE_ID is used here as a unique key. Rows after
            ' it, if any, are ignored.
            If rsTemp.Read() Then
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
            End If
            ' The reader is closed before the child loads run. Those loads go through separate
            ' collection objects built on the same session.
            rsTemp.Close()

            If Not udtEvent Is Nothing Then
                ' Load Notifications collection
                collNotifications = New CNotifications(m_Session)
                ' Child records are fetched only for positive IDs. An ID of 0 or below leaves
                ' whatever Notification or Recurrence the fresh CEvent already carries.
                If udtEvent.NotificationID > 0 Then udtEvent.Notification = collNotifications.Load(udtEvent.NotificationID)

                ' Load Recurrences collection
                collRecurrences = New CRecurrences(m_Session)
                ' The recurrence follows the same rule. For example, RecurrenceID 17 triggers
                ' CRecurrences.Load(17), while RecurrenceID 0 triggers no query.
                If udtEvent.RecurrenceID > 0 Then udtEvent.Recurrence = collRecurrences.Load(udtEvent.RecurrenceID)

            End If

        Catch ex As Exception
            Load = Nothing
            Throw New Exception("CEvents Load: " & ex.Message)
        Finally
            rsTemp = Nothing
            oCommand = Nothing

        End Try

        ' Reached only when no exception was thrown. It returns either the filled event or Nothing
        ' when the key was absent.
        Return udtEvent

    End Function

    '==================================================================================================================
    ' Name: Add
    '==================================================================================================================
    Public Function Add(ByRef oEvent As CEvent) As Long

        ' Inserts a new event and any non-empty notification and recurrence in one transaction. It
        ' returns the new event key and also writes that key onto oEvent.ID.
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim connection As Object
        Dim transaction As Object
        Dim collRecurrences As New CRecurrences(m_Session)
        Dim collNotifications As New CNotifications(m_Session)

        Try
            ' A viewer-only session gets a message box, and the function leaves before any
            ' connection is opened. The result is then the Long default of 0 and nothing is
            ' written.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If


            '************************************************************************
            '****** SAVE RECORD 
            '************************************************************************

            ' Start new transaction
            connection = m_Session.Connect2Database ' Get Access ADOCommand object, not the ADO.NET command
            transaction = connection.BeginTransaction

            oCommand.InnerCommand = connection.CreateCommand
            oCommand.Connection = connection
            ' This command, now bound to the transaction, is passed to the child collections
            ' below. Their inserts and the event insert therefore commit or roll back as one unit.
            oCommand.Transaction = transaction  ' Associate transaction with connection

            ' Add notification if any
            If Not oEvent.Notification.IsEmpty Then oEvent.NotificationID = collNotifications.Add(oEvent.Notification, oCommand)

            ' Add recurrence if any
            If Not oEvent.Recurrence.IsEmpty Then oEvent.RecurrenceID = collRecurrences.Add(oEvent.Recurrence, oCommand)

            ' Insert event
            oCommand.CommandText = "INSERT INTO Events (EVE_FolderID, EVE_ContactID, EVE_CategoryID, EVE_NotificationID, EVE_RecurrenceID, EVE_Text, EVE_Location, EVE_StartDate, EVE_EndDate, EVE_Reminder, EVE_DateLastUpdate, EVE_Type, EVE_LinkID, EVE_ColorCodingID, EVE_ScheduleSendingDate, EVE_ScheduleStatus) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
            ' The child inserts above run first so that NotificationID and RecurrenceID already
            ' hold their new keys when bound here. An empty child leaves its ID field on the event
            ' as it was. Clearing removes any parameters the child inserts left on the shared
            ' command.
            oCommand.Parameters.Clear()
            ' Sixteen parameters fill the sixteen ? placeholders purely by position. Their Add
            ' order must therefore track the column order in the INSERT text, and a reordering on
            ' one side needs the same change on the other.
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.FolderID
            oCommand.Parameters.Add("ContactID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ContactID
            oCommand.Parameters.Add("CategoryID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.CategoryID
            oCommand.Parameters.Add("NotificationID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.NotificationID
            oCommand.Parameters.Add("RecurrenceID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.RecurrenceID
            oCommand.Parameters.Add("EventText", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.EventText
            oCommand.Parameters.Add("Location", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.Location
            oCommand.Parameters.Add("StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.StartDate
            oCommand.Parameters.Add("EndDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.EndDate
            oCommand.Parameters.Add("Reminder", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oEvent.Reminder
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.DateLastUpdate
            oCommand.Parameters.Add("Type", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.EType
            oCommand.Parameters.Add("LinkID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.LinkID
            oCommand.Parameters.Add("ColorCoding", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ColorCodingID
            ' IIf evaluates both branches before choosing one. An empty ScheduleSendingDate is
            ' stored as NULL, and any other text is passed on for the provider to convert to a
            ' date.
            oCommand.Parameters.Add("ScheduleSendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = IIf(oEvent.ScheduleSendingDate = "", DBNull.Value, oEvent.ScheduleSendingDate)
            oCommand.Parameters.Add("ScheduleStatus", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oEvent.ScheduleStatus
            oCommand.ExecuteNonQuery()

            ' Get new record ID and store into the event object
            oCommand.Parameters.Clear()
            ' @@IDENTITY gives the last identity created on this connection. It therefore has to
            ' run on the same command and connection, after the event insert and before commit. If
            ' a child insert were moved after the event insert, this would return the child's key
            ' instead.
            oCommand.CommandText = "SELECT @@IDENTITY"
            Add = oCommand.ExecuteScalar
            ' ExecuteScalar returns an Object, which is converted to the Long result. The same
            ' value is then set on the caller's event, so the caller sees the key either way.
            oEvent.ID = Add

            transaction.Commit()

            '*** Reset flags
            oEvent.ResetFlags()

        Catch ex As Exception
            ' On failure the result is 0 and every insert in the transaction is rolled back before
            ' the error is rethrown. IDs already assigned to oEvent before the failure, such as a
            ' new NotificationID, stay on the object because only the database work is undone.
            Add = 0
            transaction.Rollback()
            Throw New Exception("CEvents Add: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function
    '==================================================================================================================
    ' Name: AddEvents
    '==================================================================================================================
    Public Function AddEvents(ByRef oEvent As CEvent) As Boolean

        ' Follows the same steps as Add, but reports success as a Boolean. The new key is
        ' available only through oEvent.ID, and the viewer-only exit returns False.
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim connection As Object
        Dim transaction As Object
        Dim collRecurrences As New CRecurrences(m_Session)
        Dim collNotifications As New CNotifications(m_Session)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If


            '************************************************************************
            '****** SAVE RECORD 
            '************************************************************************

            ' Start new transaction
            connection = m_Session.Connect2Database ' Get Access ADOCommand object, not the ADO.NET command
            transaction = connection.BeginTransaction

            oCommand.InnerCommand = connection.CreateCommand
            oCommand.Connection = connection
            oCommand.Transaction = transaction  ' Associate transaction with connection

            ' Add notification if any
            If Not oEvent.Notification.IsEmpty Then oEvent.NotificationID = collNotifications.Add(oEvent.Notification, oCommand)

            ' Add recurrence if any
            If Not oEvent.Recurrence.IsEmpty Then oEvent.RecurrenceID = collRecurrences.Add(oEvent.Recurrence, oCommand)

            ' Insert event
            oCommand.CommandText = "INSERT INTO Events (EVE_FolderID, EVE_ContactID, EVE_CategoryID, EVE_NotificationID, EVE_RecurrenceID, EVE_Text, EVE_Location, EVE_StartDate, EVE_EndDate, EVE_Reminder, EVE_DateLastUpdate, EVE_Type, EVE_LinkID, EVE_ColorCodingID, EVE_ScheduleSendingDate, EVE_ScheduleStatus) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.FolderID
            oCommand.Parameters.Add("ContactID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ContactID
            oCommand.Parameters.Add("CategoryID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.CategoryID
            oCommand.Parameters.Add("NotificationID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.NotificationID
            oCommand.Parameters.Add("RecurrenceID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.RecurrenceID
            oCommand.Parameters.Add("EventText", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.EventText
            oCommand.Parameters.Add("Location", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.Location
            oCommand.Parameters.Add("StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.StartDate
            oCommand.Parameters.Add("EndDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.EndDate
            oCommand.Parameters.Add("Reminder", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oEvent.Reminder
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.DateLastUpdate
            oCommand.Parameters.Add("Type", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.EType
            oCommand.Parameters.Add("LinkID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.LinkID
            oCommand.Parameters.Add("ColorCoding", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ColorCodingID
            oCommand.Parameters.Add("ScheduleSendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = IIf(oEvent.ScheduleSendingDate = "", DBNull.Value, oEvent.ScheduleSendingDate)
            oCommand.Parameters.Add("ScheduleStatus", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oEvent.ScheduleStatus
            oCommand.ExecuteNonQuery()

            ' Get new record ID and store into the event object
            oCommand.Parameters.Clear()
            oCommand.CommandText = "SELECT @@IDENTITY"
            ' The identity value goes straight onto the event, with no separate return value. As
            ' in Add, this must stay directly after the event insert and before commit.
            oEvent.ID = oCommand.ExecuteScalar

            transaction.Commit()

            '*** Reset flags
            oEvent.ResetFlags()

            ' Set only after the commit and the flag reset succeed, so True means the row and its
            ' children are stored.
            AddEvents = True

        Catch ex As Exception
            ' Rollback undoes the child inserts as well. Child IDs already written onto oEvent are
            ' not reset.
            AddEvents = False
            transaction.Rollback()
            Throw New Exception("CEvents AddEvents: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: Update
    '==================================================================================================================
    Public Function Update(ByRef oEvent As CEvent) As Long

        ' Saves an existing event row and brings its notification and recurrence in line with the
        ' object, all in one transaction.
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim connection As Object
        Dim transaction As Object
        Dim collRecurrences As New CRecurrences(m_Session)
        Dim collNotifications As New CNotifications(m_Session)

        Try
            ' A viewer-only session is refused before any connection is opened, so nothing is
            ' changed.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            '************************************************************************
            '****** SAVE RECORD 
            '************************************************************************

            ' Start new transaction
            connection = m_Session.Connect2Database ' Get Access ADOCommand object, not the ADO.NET command
            transaction = connection.BeginTransaction

            '*** Open connection to default database
            oCommand.InnerCommand = connection.CreateCommand
            oCommand.Connection = connection
            oCommand.Transaction = transaction  ' Associate transaction with connection

            ' Add notification if any, or delete if required...
            If oEvent.Notification.IsEmpty Then
                ' Delete notification if any was saved previously
                If oEvent.NotificationID > 0 Then
                    ' A notification that was saved before but is now empty is deleted, and the
                    ' event's link is cleared. The UPDATE below then writes 0 into
                    ' EVE_NotificationID.
                    collNotifications.Delete(oEvent.NotificationID, oCommand)
                    oEvent.NotificationID = 0

                End If
            Else
                ' The non-empty cases are as follows. If already saved, the notification is
                ' updated in place only when modified, and an unmodified one costs no query. If
                ' never saved, it is inserted and its new key stored on the event.
                If oEvent.NotificationID > 0 Then
                    If oEvent.Notification.IsModified Then collNotifications.Update(oEvent.Notification, oCommand)
                Else
                    oEvent.NotificationID = collNotifications.Add(oEvent.Notification, oCommand)
                End If
            End If

            ' Add recurrence if any, or delete if required...
            If oEvent.Recurrence.IsEmpty Then
                ' Delete recurrence if any was saved previously
                If oEvent.RecurrenceID > 0 Then
                    ' Recurrences follow the same four cases. An empty recurrence with ID 0 needs
                    ' no work, and an empty one with a saved ID is deleted and its link reset to
                    ' 0.
                    collRecurrences.Delete(oEvent.RecurrenceID, oCommand)
                    oEvent.RecurrenceID = 0

                End If
            Else
                If oEvent.RecurrenceID > 0 Then
                    If oEvent.Recurrence.IsModified Then collRecurrences.Update(oEvent.Recurrence, oCommand)
                Else
                    oEvent.RecurrenceID = collRecurrences.Add(oEvent.Recurrence, oCommand)
                End If
            End If

            ' Update Event
            oCommand.CommandText = "UPDATE Events SET EVE_FolderID=?, EVE_ContactID=?, EVE_CategoryID=?, EVE_NotificationID=?, EVE_RecurrenceID=?, EVE_Text=?, EVE_Location=?, EVE_StartDate=?, EVE_EndDate=?, EVE_Reminder=?, EVE_DateLastUpdate=?," & _
                                   " EVE_Type=?, EVE_LinkID=?, EVE_ColorCodingID=?, EVE_ScheduleSendingDate=?, EVE_ScheduleStatus=? WHERE EVE_ID=?"
            ' Runs after both reconciliations so that the two child IDs bound below are current.
            ' Seventeen parameters are bound: the sixteen field values and then the key.
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.FolderID
            oCommand.Parameters.Add("ContactID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ContactID
            oCommand.Parameters.Add("CategoryID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.CategoryID
            oCommand.Parameters.Add("NotificationID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.NotificationID
            oCommand.Parameters.Add("RecurrenceID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.RecurrenceID
            oCommand.Parameters.Add("EventText", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.EventText
            oCommand.Parameters.Add("Location", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.Location
            oCommand.Parameters.Add("StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.StartDate
            oCommand.Parameters.Add("EndDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.EndDate
            oCommand.Parameters.Add("Reminder", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oEvent.Reminder
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.DateLastUpdate
            oCommand.Parameters.Add("Type", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oEvent.EType
            oCommand.Parameters.Add("LinkID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.LinkID
            oCommand.Parameters.Add("ColorCoding", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ColorCodingID
            oCommand.Parameters.Add("ScheduleSendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = IIf(oEvent.ScheduleSendingDate = "", DBNull.Value, oEvent.ScheduleSendingDate)
            oCommand.Parameters.Add("ScheduleStatus", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oEvent.ScheduleStatus
            ' The key is added last because the WHERE placeholder is the last ? in the statement
            ' text.
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ID
            oCommand.ExecuteNonQuery()

            transaction.Commit()

            '*** Reset flags
            oEvent.ResetFlags()

        Catch ex As Exception
            ' Rollback also undoes any child deletes, updates and inserts made above. ID changes
            ' made to oEvent in memory remain, such as a NotificationID reset to 0.
            transaction.Rollback()
            Throw New Exception("CEvents Update: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: Delete
    '==================================================================================================================
    Public Function Delete(ByVal EVEID As Long, ByRef oEvent As CEvent) As Boolean

        ' Two sources supply the keys: the event row is removed by EVEID, while the notification
        ' and recurrence rows are removed by the IDs stored on oEvent.
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim connection As Object
        Dim transaction As Object
        Dim collRecurrences As New CRecurrences(m_Session)
        Dim collNotifications As New CNotifications(m_Session)

        Try
            ' A viewer-only session is refused with a message box, and the function returns False.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If


            '************************************************************************
            '****** SAVE RECORD 
            '************************************************************************
            ' Start new transaction
            connection = m_Session.Connect2Database
            transaction = connection.BeginTransaction

            oCommand.InnerCommand = connection.CreateCommand
            oCommand.Connection = connection
            oCommand.Transaction = transaction  ' Associate transaction with connection

            ' Child rows are deleted first, on the same transaction-bound command as the event
            ' delete. These calls are made even when the stored IDs are 0.
            collNotifications.Delete(oEvent.NotificationID, oCommand)   ' Delete notification if any
            collRecurrences.Delete(oEvent.RecurrenceID, oCommand)   ' Delete recurrence if any


            ' Delete event
            oCommand.CommandText = "DELETE FROM Events WHERE EVE_ID=?"
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = EVEID
            oCommand.ExecuteNonQuery()

            ' Set before Commit, but if Commit throws, the catch resets it to False and rethrows.
            ' A caller therefore never receives True for an uncommitted delete.
            Delete = True

            transaction.Commit()

        Catch ex As Exception
            Delete = False
            transaction.Rollback()
            Throw New Exception("CEvents Delete: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadEventsWithCriteria
    '==================================================================================================================
    Public Function LoadEventsWithCriteria() As Boolean

        '****************************************************
        ' Load all events into the collection
        '****************************************************

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim udtEvent As CEvent

        ' Replaces the collection's contents with every row of Events, unfiltered, in whatever
        ' order the database returns them.
        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            oCommand.CommandText = "SELECT * FROM Events"

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            ' Clear ran only after ExecuteReader succeeded, so a failing query leaves the previous
            ' contents in place.
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            ' True even when the table is empty, in which case the collection is left empty.
            LoadEventsWithCriteria = True

            rsTemp.Close()

        Catch ex As Exception
            LoadEventsWithCriteria = False
            Throw New Exception("CEvents LoadEventsWithCriteria: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadEventsWithCriteria
    '==================================================================================================================
    Public Function LoadEventsWithCriteria(ByVal folderID As Long) As Boolean

        '****************************************************
        ' Load the events of a folder into the collection
        '****************************************************

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim udtEvent As CEvent

        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            oCommand.CommandText = "SELECT * FROM Events WHERE EVE_FolderID=?"
            ' Chosen by overload resolution when a Long is passed. A String argument selects the
            ' free-text criteria overload, and a Date selects the date-period overload.
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = folderID

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            ' True after all rows of the folder are added. A folder with no events leaves the
            ' collection empty and still returns True.
            LoadEventsWithCriteria = True

            rsTemp.Close()

        Catch ex As Exception
            LoadEventsWithCriteria = False
            Throw New Exception("CEvents LoadEventsWithCriteria: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadLinkedEvent
    '==================================================================================================================
    Public Function LoadLinkedEvent(ByVal linkedItemID As Long) As Boolean

        '****************************************************
        ' Load the events linked to an item into the collection
        '****************************************************

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim udtEvent As CEvent

        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            oCommand.CommandText = "SELECT * FROM Events WHERE EVE_LinkID=?"
            ' This is the only parameter, so it fills the single ? in the EVE_LinkID test,
            ' whatever name it carries.
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = linkedItemID

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            ' True even when nothing is linked. The collection has already been cleared, so it is
            ' then empty.
            LoadLinkedEvent = True

            rsTemp.Close()

        Catch ex As Exception
            LoadLinkedEvent = False
            Throw New Exception("CEvents LoadLinkedEvent: " & ex.Message)
        Finally
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: Save2File
    '==================================================================================================================
    Public Function Save2File(ByRef oEvent As CEvent, ByVal strFile As String) As Boolean

        ' Writes a plain-text report of one event, its notification and its recurrence to strFile.
        ' The CNotes object serves only to turn category and folder IDs into names.
        Dim oSR As System.IO.StreamWriter
        Dim strTemp As String
        Dim collNotes As New CNotes(m_Session)

        Try

            ' Both branches yield a writer that starts from an empty file. The StreamWriter path
            ' constructor overwrites an existing file, and CreateText creates a new one.
            If System.IO.File.Exists(strFile) Then
                ' File already exists
                oSR = New System.IO.StreamWriter(strFile)
            Else
                oSR = System.IO.File.CreateText(strFile)
            End If

            oSR.WriteLine("Text:   " & oEvent.EventText)
            ' Date.FromOADate(0) is the zero OLE date. A field equal to it prints as blank, while
            ' any other date prints in its default string form. IIf returns Object, so either
            ' branch concatenates.
            oSR.WriteLine("Start date:   " & IIf(oEvent.StartDate <> Date.FromOADate(0), oEvent.StartDate, ""))
            oSR.WriteLine("End date:   " & IIf(oEvent.EndDate <> Date.FromOADate(0), oEvent.EndDate, ""))
            ' A Reminder of 0 or more is printed, and a negative one leaves the value blank. For
            ' example, -1 gives "Reminder:   " with nothing after it.
            oSR.WriteLine("Reminder:   " & IIf(oEvent.Reminder >= 0, oEvent.Reminder, ""))
            ' The category name is looked up only for a positive ID. The folder name below is
            ' looked up unconditionally.
            oSR.WriteLine("Category:   " & IIf(oEvent.CategoryID > 0, collNotes.GetCategoryName(oEvent.CategoryID), ""))
            oSR.WriteLine("Location:   " & oEvent.Location)
            oSR.WriteLine("Date last updated:   " & IIf(oEvent.DateLastUpdate <> Date.FromOADate(0), oEvent.DateLastUpdate, ""))
            oSR.WriteLine("Type:   " & oEvent.EType)
            oSR.WriteLine("Link ID:   " & oEvent.LinkID)
            oSR.WriteLine("Folder:   " & collNotes.GetFolderName(oEvent.FolderID))
            oSR.WriteLine("Notification")
            ' The notification block is written whether or not the notification is empty. Empty
            ' fields simply print nothing after their labels.
            oSR.WriteLine("Email to:   " & oEvent.Notification.Email)
            oSR.WriteLine("CC:   " & oEvent.Notification.CC)
            oSR.WriteLine("BCC:   " & oEvent.Notification.BCC)
            oSR.WriteLine("Subject:   " & oEvent.Notification.Subject)
            oSR.WriteLine("Message:   " & oEvent.Notification.Message)
            oSR.WriteLine("Status:   " & oEvent.Notification.Status)
            oSR.WriteLine("Sending date:   " & oEvent.Notification.SendingDate)
            oSR.WriteLine("Message:   " & oEvent.Notification.Message)
            oSR.WriteLine("Recurrence")

            strTemp = ""
            ' The recurrence section branches on RType. A value matching none of the five cases
            ' writes no Type line and falls straight through to the end-rule check.
            Select Case oEvent.Recurrence.RType
                Case CRecurrence.RecurrenceType.REC_EMPTY
                    oSR.WriteLine("Type:   Empty")
                Case CRecurrence.RecurrenceType.REC_DAILY
                    oSR.WriteLine("Type:   Daily")
                    ' For daily recurrences, SubType 0 means an interval held in Options1. For
                    ' example, Options1 = 3 prints "Occur every 3 day(s)". Any other SubType
                    ' prints "Every day".
                    If oEvent.Recurrence.SubType = 0 Then
                        oSR.WriteLine("Sub type:   Occur every " & oEvent.Recurrence.Options1 & " day(s)")
                    Else
                        oSR.WriteLine("Sub type:   Every day")
                    End If
                Case CRecurrence.RecurrenceType.REC_WEEKLY
                    oSR.WriteLine("Type:   Weekly")
                    oSR.WriteLine("Occur every:   " & oEvent.Recurrence.Options1 & " week(s)")
                    oSR.WriteLine("Occur in the following days:")
                    ' Selected weekdays are gathered in Monday-to-Sunday order, each followed by a
                    ' space, onto a single line. If none is selected, an empty line is written.
                    If oEvent.Recurrence.Monday Then strTemp = strTemp & "Monday "
                    If oEvent.Recurrence.Tuesday Then strTemp = strTemp & "Tuesday "
                    If oEvent.Recurrence.Wendsday Then strTemp = strTemp & "Wendsday "
                    If oEvent.Recurrence.Thursday Then strTemp = strTemp & "Thursday "
                    If oEvent.Recurrence.Friday Then strTemp = strTemp & "Friday "
                    If oEvent.Recurrence.Saturday Then strTemp = strTemp & "Saturday "
                    If oEvent.Recurrence.Sunday Then strTemp = strTemp & "Sunday "
                    oSR.WriteLine(strTemp)
                Case CRecurrence.RecurrenceType.REC_MONTHLY
                    oSR.WriteLine("Type:   Monthly")
                    ' For monthly recurrences, SubType 0 writes Options1 as it is and Options2 as
                    ' the month interval. Other subtypes use WeekNumber, a weekday from Options1
                    ' and the interval from Options2.
                    If oEvent.Recurrence.SubType = 0 Then
                        oSR.WriteLine("Sub type:   Specified day")
                        oSR.WriteLine("Sub type:   " & oEvent.Recurrence.Options1)
                        oSR.WriteLine("Month interval:   " & oEvent.Recurrence.Options2)
                    Else
                        oSR.WriteLine("Sub type:   Specified weeks")
                        strTemp = "Day order:   "
                        ' WeekNumber 0 to 4 maps to First through Last. Any other value leaves the
                        ' line as "Day order:   " with no word appended.
                        Select Case oEvent.Recurrence.WeekNumber
                            Case 0 : strTemp = strTemp & "First"
                            Case 1 : strTemp = strTemp & "Second"
                            Case 2 : strTemp = strTemp & "Third"
                            Case 3 : strTemp = strTemp & "Fourth"
                            Case 4 : strTemp = strTemp & "Last"
                        End Select
                        oSR.WriteLine(strTemp)
                        oSR.WriteLine("Day: " & basGlobal.DayName(oEvent.Recurrence.Options1))
                        oSR.WriteLine("Month interval: " & oEvent.Recurrence.Options2)
                    End If
                Case CRecurrence.RecurrenceType.REC_YEARLY
                    oSR.WriteLine("Type:   Yearly")
                    If oEvent.Recurrence.SubType = 0 Then
                        oSR.WriteLine("Sub type:   Specified day")
                        ' Options1 is passed to MonthName plus one, so a stored 0 is looked up as
                        ' 1 and a stored 11 as 12. The day of the month is printed from Options2
                        ' as it is.
                        oSR.WriteLine("Month: " & basGlobal.MonthName(oEvent.Recurrence.Options1 + 1))
                        oSR.WriteLine("Day: " & oEvent.Recurrence.Options2)
                    Else
                        oSR.WriteLine("Sub type: Specified week")
                        strTemp = "Day order:"
                        Select Case oEvent.Recurrence.WeekNumber
                            Case 0 : strTemp = strTemp & "First"
                            Case 1 : strTemp = strTemp & "Second"
                            Case 2 : strTemp = strTemp & "Third"
                            Case 3 : strTemp = strTemp & "Fourth"
                            Case 4 : strTemp = strTemp & "Last"
                        End Select
                        oSR.WriteLine(strTemp)
                        ' In the week form of a yearly recurrence, the roles swap compared with
                        ' the day form: Options1 supplies the weekday and Options2 plus one
                        ' supplies the month.
                        oSR.WriteLine("Day: " & basGlobal.DayName(oEvent.Recurrence.Options1))
                        oSR.WriteLine("Month: " & basGlobal.MonthName(oEvent.Recurrence.Options2 + 1))
                    End If
            End Select

            If oEvent.Recurrence.RType <> CRecurrence.RecurrenceType.REC_EMPTY Then
                ' The end rule has three outcomes. A zero count with a zero end date prints "No
                ' end". A zero end date with a non-zero count prints the count, for example 10
                ' gives "Occurrences number:   10". Any real end date prints in Short Date form.
                If oEvent.Recurrence.OccurencesNo = 0 And oEvent.Recurrence.EndDate = Date.FromOADate(0) Then
                    oSR.WriteLine("End type:   No end")
                Else
                    If oEvent.Recurrence.EndDate = Date.FromOADate(0) Then
                        oSR.WriteLine("Occurrences number:   " & oEvent.Recurrence.OccurencesNo)
                    Else
                        If oEvent.Recurrence.EndDate <> Date.FromOADate(0) Then
                            oSR.WriteLine("End on:   " & Format(oEvent.Recurrence.EndDate, "Short Date"))
                        Else
                            oSR.WriteLine("End on:   No end")
                        End If
                    End If
                End If
            End If

            ' Close flushes the buffered text to disk, and only after it succeeds is True
            ' returned.
            oSR.Close()
            Save2File = True

        Catch ex As Exception
            Save2File = False
            Throw New Exception("CAlarm Save2File: " & ex.Message)
        End Try

    End Function

    '==================================================================================================================
    ' Name: Copy
    '==================================================================================================================
    Public Function Copy(ByRef oEvent As CEvent) As String

        ' Builds the same report as Save2File, but as a string for the caller instead of a file.
        ' The line layout and labels match entry for entry.
        Dim collNotes As New CNotes(m_Session)
        Dim strTemp As String

        Try

            ' The function result starts as Nothing, and VB's & operator treats Nothing as an
            ' empty string. The first append therefore yields "Text:   " plus the event text.
            Copy = Copy & "Text:   " & oEvent.EventText & vbNewLine
            Copy = Copy & "Start date:   " & IIf(oEvent.StartDate <> Date.FromOADate(0), oEvent.StartDate, "") & vbNewLine
            Copy = Copy & "End date:   " & IIf(oEvent.EndDate <> Date.FromOADate(0), oEvent.EndDate, "") & vbNewLine
            Copy = Copy & "Reminder:   " & IIf(oEvent.Reminder >= 0, oEvent.Reminder, "") & vbNewLine
            Copy = Copy & "Category:   " & IIf(oEvent.CategoryID > 0, collNotes.GetCategoryName(oEvent.CategoryID), "") & vbNewLine
            Copy = Copy & "Location:   " & oEvent.Location & vbNewLine
            Copy = Copy & "Date last updated:   " & IIf(oEvent.DateLastUpdate <> Date.FromOADate(0), oEvent.DateLastUpdate, "") & vbNewLine
            Copy = Copy & "Type:   " & oEvent.EType & vbNewLine
            Copy = Copy & "Link ID:   " & oEvent.LinkID & vbNewLine

            Copy = Copy & "Folder:   " & collNotes.GetFolderName(oEvent.FolderID) & vbNewLine
            Copy = Copy & "Notification" & vbNewLine

            Copy = Copy & "Email to:   " & oEvent.Notification.Email & vbNewLine
            Copy = Copy & "CC:   " & oEvent.Notification.CC & vbNewLine
            Copy = Copy & "BCC:   " & oEvent.Notification.BCC & vbNewLine
            Copy = Copy & "Subject:   " & oEvent.Notification.Subject & vbNewLine
            Copy = Copy & "Message:   " & oEvent.Notification.Message & vbNewLine
            Copy = Copy & "Status:   " & oEvent.Notification.Status & vbNewLine
            Copy = Copy & "Sending date:   " & oEvent.Notification.SendingDate & vbNewLine
            Copy = Copy & "Message:   " & oEvent.Notification.Message & vbNewLine

            Copy = Copy & "Recurrence" & vbNewLine

            ' Recurrence formatting mirrors Save2File, with vbNewLine closing each entry. A change
            ' to the layout of one report needs the same change in the other to keep them
            ' matching.
            strTemp = ""
            Select Case oEvent.Recurrence.RType
                Case CRecurrence.RecurrenceType.REC_EMPTY
                    Copy = Copy & "Type:   Empty" & vbNewLine
                Case CRecurrence.RecurrenceType.REC_DAILY
                    Copy = Copy & "Type:   Daily" & vbNewLine
                    If oEvent.Recurrence.SubType = 0 Then
                        Copy = Copy & "Sub type:   Occur every " & oEvent.Recurrence.Options1 & " day(s)" & vbNewLine
                    Else
                        Copy = Copy & "Sub type:   Every day" & vbNewLine
                    End If
                Case CRecurrence.RecurrenceType.REC_WEEKLY
                    Copy = Copy & "Type:   Weekly" & vbNewLine

                    Copy = Copy & "Occur every:   " & oEvent.Recurrence.Options1 & " week(s)" & vbNewLine

                    Copy = Copy & "Occur in the following days:" & vbNewLine
                    If oEvent.Recurrence.Monday Then strTemp = strTemp & "Monday "
                    If oEvent.Recurrence.Tuesday Then strTemp = strTemp & "Tuesday "
                    If oEvent.Recurrence.Wendsday Then strTemp = strTemp & "Wendsday "
                    If oEvent.Recurrence.Thursday Then strTemp = strTemp & "Thursday "
                    If oEvent.Recurrence.Friday Then strTemp = strTemp & "Friday "
                    If oEvent.Recurrence.Saturday Then strTemp = strTemp & "Saturday "
                    If oEvent.Recurrence.Sunday Then strTemp = strTemp & "Sunday "
                    Copy = Copy & strTemp & vbNewLine
                Case CRecurrence.RecurrenceType.REC_MONTHLY
                    Copy = Copy & "Type:   Monthly" & vbNewLine

                    If oEvent.Recurrence.SubType = 0 Then
                        Copy = Copy & "Sub type:   Specified day" & vbNewLine
                        Copy = Copy & "Sub type:   " & oEvent.Recurrence.Options1 & vbNewLine
                        Copy = Copy & "Month interval:   " & oEvent.Recurrence.Options2 & vbNewLine
                    Else
                        Copy = Copy & "Sub type:   Specified weeks" & vbNewLine
                        strTemp = "Day order:   "
                        Select Case oEvent.Recurrence.WeekNumber
                            Case 0 : strTemp = strTemp & "First"
                            Case 1 : strTemp = strTemp & "Second"
                            Case 2 : strTemp = strTemp & "Third"
                            Case 3 : strTemp = strTemp & "Fourth"
                            Case 4 : strTemp = strTemp & "Last"
                        End Select
                        Copy = Copy & strTemp & vbNewLine
                        Copy = Copy & "Day: " & basGlobal.DayName(oEvent.Recurrence.Options1) & vbNewLine
                        Copy = Copy & "Month interval: " & oEvent.Recurrence.Options2 & vbNewLine
                    End If

                Case CRecurrence.RecurrenceType.REC_YEARLY
                    Copy = Copy & "Type:   Yearly" & vbNewLine

                    If oEvent.Recurrence.SubType = 0 Then
                        Copy = Copy & "Sub type:   Specified day" & vbNewLine
                        Copy = Copy & "Month: " & basGlobal.MonthName(oEvent.Recurrence.Options1 + 1) & vbNewLine
                        Copy = Copy & "Day: " & oEvent.Recurrence.Options2 & vbNewLine
                    Else
                        Copy = Copy & "Sub type: Specified week" & vbNewLine
                        strTemp = "Day order:"
                        Select Case oEvent.Recurrence.WeekNumber
                            Case 0 : strTemp = strTemp & "First"
                            Case 1 : strTemp = strTemp & "Second"
                            Case 2 : strTemp = strTemp & "Third"
                            Case 3 : strTemp = strTemp & "Fourth"
                            Case 4 : strTemp = strTemp & "Last"
                        End Select
                        Copy = Copy & strTemp & vbNewLine
                        Copy = Copy & "Day: " & basGlobal.DayName(oEvent.Recurrence.Options1) & vbNewLine
                        Copy = Copy & "Month: " & basGlobal.MonthName(oEvent.Recurrence.Options2 + 1) & vbNewLine
                    End If
            End Select

            ' The end-rule branches match those in Save2File: a zero count and zero end date give
            ' "No end", a zero end date alone gives the count, and otherwise the Short Date end
            ' date is used.
            If oEvent.Recurrence.RType <> CRecurrence.RecurrenceType.REC_EMPTY Then
                If oEvent.Recurrence.OccurencesNo = 0 And oEvent.Recurrence.EndDate = Date.FromOADate(0) Then
                    Copy = Copy & "End type:   No end" & vbNewLine
                Else
                    If oEvent.Recurrence.EndDate = Date.FromOADate(0) Then
                        Copy = Copy & "Occurrences number:   " & oEvent.Recurrence.OccurencesNo & vbNewLine
                    Else
                        If oEvent.Recurrence.EndDate <> Date.FromOADate(0) Then
                            Copy = Copy & "End on:   " & Format(oEvent.Recurrence.EndDate, "Short Date") & vbNewLine
                        Else
                            Copy = Copy & "End on:   No end" & vbNewLine
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Nothing partial reaches the caller on failure, because the exception is rethrown
            ' instead of returning the text built so far.
            Throw New Exception("CAlarm Copy: " & ex.Message)

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadEvents4Folder
    '==================================================================================================================
    Public Function LoadEvents4Folder(ByVal lngFolderID As Integer) As Boolean

        '*** Load the events of a folder ordered by start date

        LoadEvents4Folder = Me.LoadEventsWithCriteria("EVE_FolderID=" & lngFolderID & " ORDER BY EVE_StartDate ASC")



    End Function


    '==================================================================================================================
    ' Name: LoadEventsWithCriteria
    '==================================================================================================================
    Public Function LoadEventsWithCriteria(ByRef strCriteria As String) As Boolean

        '*** Load events matching the criteria

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim SqlString As String
        Dim udtEvent As CEvent

        ' The String overload, which LoadEvents4Folder calls with its text.
        Try
            '*** Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            '*** Set command text
            SqlString = "SELECT * FROM Events"
            ' strCriteria is appended verbatim after WHERE, so it may carry ORDER BY as well. For
            ' example, LoadEvents4Folder(7) produces "SELECT * FROM Events WHERE EVE_FolderID=7
            ' ORDER BY EVE_StartDate ASC". An empty string loads every row.
            If strCriteria <> "" Then SqlString = SqlString & " WHERE " & strCriteria
            oCommand.CommandText = SqlString

            '*** Execute query load values in Event object
            rsTemp = oCommand.ExecuteReader
            '*** Clear collection
            Me.Clear()
            '*** Loop, add Event to collection
            Do While rsTemp.Read()
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            rsTemp.Close()
            ' Set only after every row is added and the reader closed.
            LoadEventsWithCriteria = True

        Catch ex As Exception
            ' The exception is caught and not rethrown, so the caller gets False. The collection
            ' may then be unchanged, cleared or partly filled, depending on which step failed.
            oCommand = Nothing
        End Try

    End Function

    '==================================================================================================================
    ' Name: GetEventIDAnniversaryBirthDate
    '==================================================================================================================
    Public Function GetEventIDAnniversaryBirthDate(ByVal EVE_Type As String, ByVal eventLinkID As Long, ByVal FolderID As Integer, ByVal oCommand As Object) As Long

        '*** Find the event of the given type, link and folder

        Dim rsTemp As Object
        Dim SqlString As String

        ' Runs on the caller's command, including whatever connection and transaction are already
        ' set on it, and overwrites its text and parameters. The caller must reset both before
        ' reusing the command.
        Try
            '*** Set default 
            GetEventIDAnniversaryBirthDate = 0

            '*** Set command text
            SqlString = "SELECT EVE_ID FROM Events WHERE EVE_Type=? and EVE_LinkID=? AND EVE_FolderID=?"
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("EVE_Type", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = EVE_Type
            oCommand.Parameters.Add("LinkID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = eventLinkID
            oCommand.Parameters.Add("IDFolder", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = FolderID
            oCommand.CommandText = SqlString
            '*** Execute query, read the event ID
            rsTemp = oCommand.ExecuteReader
            ' Only the first match is read. The result stays 0 when no event has that type, link
            ' and folder.
            If rsTemp.Read Then GetEventIDAnniversaryBirthDate = rsTemp("EVE_ID")
            rsTemp.Close()

        Catch ex As Exception
            GetEventIDAnniversaryBirthDate = 0
            ' The result is reset to 0 and the error rethrown with the method name prefixed.
            Throw New Exception("CEvents GetEventIDAnniversaryBirthDate: " & ex.Message)
        End Try

    End Function

    '==================================================================================================================
    ' Name: DeleteByLinkAndFolder
    '==================================================================================================================
    Public Function DeleteByLinkAndFolder(ByVal EVE_Type As String, ByVal LinkID As Long, ByRef FolderID As Integer, ByVal oEvent As CEvent, ByVal oCommand As Object) As Boolean

        Dim collNotifications As CNotifications
        Dim collRecurrences As New CRecurrences(m_Session)
        collNotifications = New CNotifications(m_Session)

        ' Uses the caller's command and neither commits nor rolls back, so the caller owns the
        ' transaction. Only the notification and recurrence of the passed oEvent are deleted, but
        ' the DELETE removes every event row matching the type, link and folder.
        Try

            '************************************************************************
            '****** SAVE RECORD 
            '************************************************************************
            collNotifications.Delete(oEvent.NotificationID, oCommand)   ' Delete notification if any
            collRecurrences.Delete(oEvent.RecurrenceID, oCommand)   ' Delete recurrence if any


            ' Delete event
            oCommand.CommandText = "DELETE FROM Events WHERE EVE_Type=? and EVE_LinkID=? AND EVE_FolderID=?"
            ' Three parameters fill the placeholders in the order type, link and folder, matching
            ' their order in the WHERE clause.
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("EVE_Type", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = EVE_Type
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = LinkID
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = FolderID
            oCommand.ExecuteNonQuery()

            DeleteByLinkAndFolder = True


        Catch ex As Exception
            DeleteByLinkAndFolder = False
            Throw New Exception("CEvents DeleteByLinkAndFolder: " & ex.Message)
        End Try

    End Function

    '==================================================================================================================
    ' Name: GotoFirst
    '==================================================================================================================
    Public Function GotoFirst(ByVal udtEvent As CEvent, ByVal OrderBy As String) As CEvent

        '*** Load first event in the collection

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim intCheck As Integer
        Dim rsTemp As Object
        Dim SqlString As String

        ' Returns a new CEvent for the first row of the current event's folder in the chosen
        ' order. The collection itself is left untouched.
        Try
            '*** Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Unsaved edits trigger a confirmation. Answering No returns Nothing, which is the
            ' same result as an empty folder, so callers cannot tell the two apart by the return
            ' value.
            If udtEvent.IsModified Or udtEvent.IsNew Then
                intCheck = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If intCheck = MsgBoxResult.No Then
                    GotoFirst = Nothing
                    Exit Function
                End If
            End If

            ' Set search criteria
            If OrderBy = "EVE_CategoryID" Then
                ' Sorting by category uses the joined CAT_Name text rather than the numeric ID.
                ' The LEFT JOIN keeps events that have no matching category row.
                SqlString = "SELECT Top 1 * FROM Events LEFT JOIN Categories ON Categories.CAT_ID =Events.EVE_CategoryID WHERE EVE_FolderID=? ORDER BY CAT_Name  ASC, EVE_ID ASC"
            Else
                ' Any other sort column is spliced into the SQL text, so it must pass
                ' IsSafeSqlName. EVE_ID as the second key gives a total order, so First, Last,
                ' Next and Previous all agree on it.
                If Not IsSafeSqlName(OrderBy) Then Throw New Exception("Invalid sort column")
                SqlString = "SELECT Top 1 * FROM Events WHERE EVE_FolderID=? ORDER BY " & OrderBy & " ASC, EVE_ID ASC"
            End If

            '*** Set command text
            oCommand.CommandText = SqlString
            ' The single ? is the current event's folder, so navigation always stays inside that
            ' folder.
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = udtEvent.FolderID

            ' Execute query load values in collection object
            rsTemp = oCommand.ExecuteReader
            If rsTemp.Read Then
                GotoFirst = New CEvent
                GotoFirst.GetValuesFromRS(rsTemp)
                rsTemp.Close()

            Else
                GotoFirst = Nothing
            End If

            rsTemp.Close()
            ' Forces a full garbage collection and waits for pending finalizers before returning,
            ' on every path that reaches here without an exception.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoFirst = Nothing
            Throw New Exception("CEvents GotoFirst: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function

    '==================================================================================================================
    ' Name: GotoLast
    '==================================================================================================================
    Public Function GotoLast(ByVal udtEvent As CEvent, ByVal OrderBy As String) As CEvent

        '*** Load last event in the collection

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim intCheck As Integer
        Dim SqlString As String

        ' Same procedure as GotoFirst but with both sort keys descending, so the top row is the
        ' last event in ascending order.
        Try
            '*** Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            If udtEvent.IsModified Or udtEvent.IsNew Then
                intCheck = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If intCheck = MsgBoxResult.No Then
                    GotoLast = Nothing
                    Exit Function
                End If
            End If

            ' Set search criteria
            If OrderBy = "EVE_CategoryID" Then
                SqlString = "SELECT Top 1 * FROM Events LEFT JOIN Categories ON Categories.CAT_ID =Events.EVE_CategoryID WHERE EVE_FolderID=? ORDER BY CAT_Name DESC, EVE_ID DESC"
            Else
                If Not IsSafeSqlName(OrderBy) Then Throw New Exception("Invalid sort column")
                ' The column passes the same name check, and EVE_ID DESC keeps ties ordered in
                ' exact reverse of GotoFirst.
                SqlString = "SELECT Top 1 * FROM Events WHERE EVE_FolderID=? ORDER BY " & OrderBy & " DESC, EVE_ID DESC"

            End If

            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = udtEvent.FolderID

            ' Execute query load values in collection object
            rsTemp = oCommand.ExecuteReader
            If rsTemp.Read Then
                GotoLast = New CEvent
                GotoLast.GetValuesFromRS(rsTemp)
                rsTemp.Close()
            Else
                GotoLast = Nothing
            End If

            rsTemp.Close()

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoLast = Nothing
            Throw New Exception("CEvents GotoLast: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function

    '==================================================================================================================
    ' Name: GotoNext
    '==================================================================================================================
    Public Function GotoNext(ByVal udtEvent As CEvent, ByVal OrderBy As String) As CEvent

        '*** Load next event in the collection

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim boolFound As Boolean
        Dim intCheck As Integer
        Dim SqlString As String

        ' Reads the whole folder in ascending order and returns the row after the current event.
        ' The result is Nothing when the current event is last, is not found, or the user cancels.
        Try
            ' Initialize
            GotoNext = Nothing
            '*** Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            If udtEvent.IsModified Or udtEvent.IsNew Then
                intCheck = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If intCheck = MsgBoxResult.No Then
                    GotoNext = Nothing
                    Exit Function
                End If
            End If

            ' Set search criteria
            If OrderBy = "EVE_CategoryID" Then
                SqlString = "SELECT  * FROM Events LEFT JOIN Categories ON Categories.CAT_ID =Events.EVE_CategoryID WHERE EVE_FolderID=? ORDER BY CAT_Name ASC, EVE_ID ASC"
            Else
                If Not IsSafeSqlName(OrderBy) Then Throw New Exception("Invalid sort column")
                ' The same ascending order as GotoFirst is used, so stepping forward from the
                ' first event visits every row once.
                SqlString = "SELECT * FROM Events WHERE EVE_FolderID=? ORDER BY " & OrderBy & " ASC, EVE_ID ASC"

            End If

            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = udtEvent.FolderID

            ' Execute query load values in collection object
            rsTemp = oCommand.ExecuteReader

            boolFound = False
            ' Rows are skipped until the current ID is seen, and the row after it is returned.
            ' Example: with rows ordered by IDs 5, 9, 2 and a current ID of 9, the result is event
            ' 2.
            Do While rsTemp.Read
                If boolFound Then
                    ' Next event processing
                    GotoNext = New CEvent
                    GotoNext.GetValuesFromRS(rsTemp)
                    Exit Do
                Else
                    ' The current row is found by EVE_ID alone, so edits the user made to the sort
                    ' field have no effect on where the scan stops.
                    If rsTemp.Item("EVE_ID") = udtEvent.ID Then boolFound = True
                End If
            Loop

            rsTemp.Close()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoNext = Nothing
            Throw New Exception("CEvents GotoNext: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function
    '==================================================================================================================
    ' Name: GotoPrevious
    '==================================================================================================================
    Public Function GotoPrevious(ByVal udtEvent As CEvent, ByVal OrderBy As String) As CEvent

        '*** Load previous event in the collection

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim boolFound As Boolean
        Dim intCheck As Integer
        Dim SqlString As String

        ' Uses the same scan as GotoNext over a descending ordering, so the row after the current
        ' one is the previous in ascending order.
        Try
            ' Initialize
            GotoPrevious = Nothing
            '*** Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            If udtEvent.IsModified Or udtEvent.IsNew Then
                intCheck = MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
                If intCheck = MsgBoxResult.No Then
                    GotoPrevious = Nothing
                    Exit Function
                End If
            End If

            ' Set search criteria
            If OrderBy = "EVE_CategoryID" Then
                SqlString = "SELECT * FROM Events LEFT JOIN Categories ON Categories.CAT_ID =Events.EVE_CategoryID WHERE EVE_FolderID=? ORDER BY CAT_Name DESC, EVE_ID DESC"
            Else
                If Not IsSafeSqlName(OrderBy) Then Throw New Exception("Invalid sort column")
                SqlString = "SELECT * FROM Events WHERE EVE_FolderID=? ORDER BY " & OrderBy & " DESC, EVE_ID DESC"
            End If

            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = udtEvent.FolderID

            ' Execute query load values in collection object
            rsTemp = oCommand.ExecuteReader

            boolFound = False
            ' Example: ascending IDs 5, 9, 2 are read as 2, 9, 5. With a current ID of 9, the scan
            ' returns event 5, and from event 5 it returns Nothing.
            Do While rsTemp.Read
                If boolFound Then
                    ' Previous event processing
                    GotoPrevious = New CEvent
                    GotoPrevious.GetValuesFromRS(rsTemp)
                    Exit Do

                Else
                    If rsTemp.Item("EVE_ID") = udtEvent.ID Then boolFound = True
                End If
            Loop

            rsTemp.Close()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoPrevious = Nothing
            Throw New Exception("CEvents GotoPrevious: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadEventsInMins
    '==================================================================================================================
    Public Function LoadEventsInMins(ByRef strCriteria As Date, ByVal mins As Integer, ByVal folderId As Integer) As Boolean

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim SqlString As String
        Dim udtEvent As CEvent

        ' Refills the collection with events starting within mins minutes after the given moment.
        ' The boundaries differ depending on whether a folder is given.
        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            If folderId > 0 Then
                ' With a folder, the window is 0 <= difference < mins. For mins = 15 and a moment
                ' of 10:00, a start at 10:00 matches but one at 10:15 does not. The integer mins
                ' value is written into the SQL text.
                SqlString = "SELECT * FROM Events WHERE datediff('n',?,EVE_StartDate)<" & mins & " and datediff('n',?,EVE_StartDate)>=0 and EVE_FolderId=?"
                oCommand.CommandText = SqlString
                ' Each of the two ? placeholders needs its own parameter, and both carry the same
                ' moment. The folder is added third to match the last placeholder.
                oCommand.Parameters.Add("EVE_StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
                oCommand.Parameters.Add("EVE_StartDate1", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
                oCommand.Parameters.Add("EVE_FolderId", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = folderId
            Else
                ' Without a folder, the window is 0 < difference <= mins. With the same 10:00 and
                ' 15, a start at 10:00 is excluded and one at 10:15 is included, the reverse of
                ' the folder branch.
                SqlString = "SELECT * FROM Events WHERE datediff('n',?,EVE_StartDate)<=" & mins & " and datediff('n',?,EVE_StartDate)>0"
                oCommand.CommandText = SqlString
                oCommand.Parameters.Add("EVE_StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
                oCommand.Parameters.Add("EVE_StartDate1", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
            End If
            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            rsTemp.Close()

            LoadEventsInMins = True

        Catch ex As Exception
            ' Errors are swallowed here. The caller gets False, and the collection may be cleared
            ' or partly filled.
            LoadEventsInMins = False
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadEventsWithCriteria
    '==================================================================================================================
    Public Function LoadEventsWithCriteria(ByRef strCriteria As Date, Optional ByVal datetype As String = "d") As Boolean

        '*** Load events starting in the same period as the given date

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim SqlString As String
        Dim udtEvent As CEvent

        ' Refills the collection with events whose start falls in the same period as the given
        ' date. The period is set by the date-part code, with "d" meaning the same day.
        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            If Not IsSafeSqlName(datetype) Then Throw New Exception("Invalid date part")
            ' DateDiff counts period boundaries, so 0 means the same period. With "d" and 5 March
            ' 18:00, a start of 5 March 09:00 matches but 4 March 23:59 does not. The code is
            ' placed inside quotes in the SQL text, which is why it is checked first.
            SqlString = "SELECT * FROM Events WHERE DateDiff('" & datetype & "',EVE_StartDate,?)=0"
            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("EVE_StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            rsTemp.Close()

            LoadEventsWithCriteria = True

        Catch ex As Exception
            ' Errors are swallowed here. The caller gets False, and the collection may already be
            ' cleared.
            LoadEventsWithCriteria = False
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadRecEventsWithCriteria
    '==================================================================================================================
    Public Function LoadRecEventsWithCriteria(ByRef strCriteria As Date, Optional ByVal datetype As String = "d") As Boolean

        '*** Load recurring and single events for the given date

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim SqlString As String
        Dim udtEvent As CEvent

        ' Fills the collection in two passes. The first covers events that have EventDates rows in
        ' the requested period. The second covers events without any EventDates row, matched on
        ' their own start date.
        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            If Not IsSafeSqlName(datetype) Then Throw New Exception("Invalid date part")
            ' The inner join yields one row per matching EventDates entry. An event with two dates
            ' in the same period therefore appears twice.
            SqlString = "SELECT events.*,EventDates.EventDate FROM Events inner join EventDates on EventDates.EventId=Events.EVE_ID WHERE DateDiff('" & datetype & "',EventDate,?)=0 "
            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("EventDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
            oCommand.Parameters.Add("EVE_StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                ' Recurring events, events spanning several days and events of type "H" have their
                ' StartDate replaced by the matched EventDate, and their RType set to daily in
                ' memory only. Example: an event starting 1 March matched via EventDate 5 March is
                ' added as starting 5 March.
                If udtEvent.RecurrenceID <> 0 Or udtEvent.StartDate.Date <> udtEvent.EndDate.Date Or udtEvent.EType = "H" Then
                    udtEvent.StartDate = rsTemp("EventDate")
                    udtEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_DAILY
                End If
                Me.AddToCollectionParam(udtEvent, udtEvent.StartDate)
            Loop
            rsTemp.Close()

            ' The collection is not cleared again, so these rows are appended. Because the join
            ' excludes any event with an EventDates row, an event appears in the second pass only
            ' if it has none at all.
            SqlString = "SELECT events.* FROM Events left join EventDates on EventDates.EventId=Events.EVE_ID WHERE DateDiff('" & datetype & "',EVE_StartDate,?)=0 and EventDates.eventId is null"
            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("EventDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
            oCommand.Parameters.Add("EVE_StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria
            'Execute query, load results
            rsTemp = oCommand.ExecuteReader
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollectionParam(udtEvent, udtEvent.StartDate)
            Loop

            rsTemp.Close()

            LoadRecEventsWithCriteria = True

        Catch ex As Exception
            ' Errors are swallowed here. The caller gets False, and the collection may hold only
            ' the first pass.
            LoadRecEventsWithCriteria = False
            oCommand = Nothing

        End Try

    End Function

    '==================================================================================================================
    ' Name: LoadEventsWithDateFolderCriteria
    '==================================================================================================================
    Public Function LoadEventsWithDateFolderCriteria(ByRef strCriteria1 As Date, ByRef strCriteria2 As Long) As Boolean

        '****************************************************
        ' Load the events of a folder for the given day
        '****************************************************

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim SqlString As String
        Dim udtEvent As CEvent

        ' Refills the collection with the events of one folder whose start falls on the given day.
        ' The date part is fixed to "d".
        Try
            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            SqlString = "SELECT * FROM Events WHERE datediff('d',EVE_StartDate,?)=0 and EVE_FolderId=?"
            oCommand.CommandText = SqlString
            oCommand.Parameters.Add("EVE_StartDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = strCriteria1
            ' The folder is added second, matching the order of the two placeholders in the WHERE
            ' clause.
            oCommand.Parameters.Add("EVE_FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = strCriteria2

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader

            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            Do While rsTemp.Read
                udtEvent = New CEvent
                udtEvent.GetValuesFromRS(rsTemp)
                Me.AddToCollection(udtEvent)
            Loop

            rsTemp.Close()

            LoadEventsWithDateFolderCriteria = True

        Catch ex As Exception
            LoadEventsWithDateFolderCriteria = False
            oCommand = Nothing
            ' Unlike the other date loaders, this one rethrows after setting False, so the caller
            ' sees the error.
            Throw New Exception("CEvents LoadEventsWithDateFolderCriteria: " & ex.Message)
        End Try

    End Function

    '==================================================================================================================
    ' Name: DeleteEvent
    '==================================================================================================================
    Public Function DeleteEvent(ByVal lngEventID As Integer) As Boolean

        Dim connection As Object = Nothing
        Dim isDeleted As Boolean = False

        ' Removes only the Events row. Unlike Delete, it leaves any notification or recurrence
        ' rows in place.
        Try

            Dim Command As CAMFADO.Command

            ' Initialize command object
            Command = New CAMFADO.Command(m_Session.AdoMode)

            ' Start new transaction
            connection = m_Session.Connect2Database
            Dim oTrans As Object = connection.BeginTransaction
            Dim pSQL As String

            ' Link command and connection to the transaction
            Command.Connection = connection
            Command.Transaction = oTrans
            ' The write check runs after the transaction has begun and throws instead of showing a
            ' message box. The caller receives "CEvents DeleteEvent: CEvents DeleteEvent: User
            ' does not have write privileges."
            If m_Session.IsDataViewer Then
                Throw New Exception("CEvents DeleteEvent: User does not have write privileges.")
            End If

            Dim rsTemp As Object = Nothing

            ' Define query
            pSQL = "DELETE FROM Events WHERE EVE_ID=" & lngEventID
            ' The key is an Integer written into the SQL text, so the statement never carries a ?
            ' parameter.
            Command.CommandText = pSQL

            ' Execute query
            Command.ExecuteNonQuery()

            oTrans.Commit()

            DeleteEvent = True

        Catch ex As Exception
            DeleteEvent = False
            Throw New Exception("CEvents DeleteEvent: " & ex.Message)
        Finally

            ' The connection is closed on every path, both after a commit and after a failure.
            connection.Close()

        End Try

    End Function
    '==================================================================================================================
    ' Name: UpdateScheculeSendingDate
    '==================================================================================================================
    Public Function UpdateScheculeSendingDate(ByVal oEvent As CEvent) As Long

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim oConnect, MyTrans As Object

        ' Changes only the schedule sending date column of one event, in its own transaction, and
        ' then clears the event's flags.
        Try

            ' A viewer-only session is refused before any connection is opened. The function then
            ' returns the Long default of 0.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If


            '************************************************************************
            '****** SAVE RECORD 
            '************************************************************************

            ' Start new transaction
            oConnect = m_Session.Connect2Database
            MyTrans = oConnect.BeginTransaction

            oCommand.InnerCommand = oConnect.CreateCommand
            oCommand.Connection = oConnect
            oCommand.Transaction = MyTrans  ' Associate transaction with connection

            ' Update event
            oCommand.CommandText = "UPDATE Events SET EVE_ScheduleSendingDate=? WHERE EVE_ID=?"
            oCommand.Parameters.Clear()
            ' The value is bound as it is. Unlike Add, no empty text is mapped to NULL here.
            oCommand.Parameters.Add("ScheduleSendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oEvent.ScheduleSendingDate
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oEvent.ID
            oCommand.ExecuteNonQuery()

            MyTrans.Commit()

            '*** Reset flags
            oEvent.ResetFlags()

        Catch ex As Exception
            ' Rollback, then rethrow with the method name prefixed. The event's flags stay set,
            ' because ResetFlags runs only after a successful commit.
            MyTrans.Rollback()
            Throw New Exception("CEvents UpdateScheculeSendingDate: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function
    '==================================================================================================================
    ' Name: LoadEventsBySendingDate
    '==================================================================================================================
    Public Function LoadEventsBySendingDate(ByVal SendignDate As String, ByVal Status As Long) As CEvent

        '****************************************************
        ' Load the events scheduled for the given sending date and status
        '****************************************************

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rsTemp As Object
        Dim SqlString As String

        ' Matches events whose sending date equals the given value exactly and whose status equals
        ' Status.
        Try

            ' Open connection to default database
            oCommand.Connection = m_Session.Connect2Database

            ' Set command text
            SqlString = "SELECT * FROM Events WHERE EVE_ScheduleSendingDate=? AND EVE_ScheduleStatus=?"
            oCommand.CommandText = SqlString
            ' The text argument is bound as a date parameter, and the provider converts it to a
            ' date.
            oCommand.Parameters.Add("ScheduleSendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = SendignDate
            oCommand.Parameters.Add("ScheduleStatus", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = Status

            'Execute query, load results
            rsTemp = oCommand.ExecuteReader

            ' *** Clear collection
            Me.Clear()
            ' *** Loop, add Event to collection
            ' Every match is added to the collection, but only the last one read is returned. The
            ' result is Nothing when none match.
            Do While rsTemp.Read
                LoadEventsBySendingDate = New CEvent
                LoadEventsBySendingDate.GetValuesFromRS(rsTemp)
                Me.AddToCollection(LoadEventsBySendingDate)
            Loop

            rsTemp.Close()

        Catch ex As Exception
            oCommand = Nothing
            ' The error is rethrown. Any events already added stay in the collection, because it
            ' was cleared before the loop.
            Throw New Exception("CEvents LoadEventsBySendingDate: " & ex.Message)
        End Try

    End Function
#End Region

End Class
