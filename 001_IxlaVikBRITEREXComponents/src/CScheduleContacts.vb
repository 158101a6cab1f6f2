' Reads and writes rows of the ScheduleUsers table, each mapped to a CScheduleContact, using the
' CSession passed to the constructor for the connection and ADO mode. Every method builds a fresh
' CAMFADO.Command, opens a connection through the session, binds values to the positional ?
' placeholders, runs the SQL and rewraps any error with the class and method name. The constructor
' insists on a connected user. Most write methods first check IsDataViewer and back out with a
' message box. Loading by event clears the inherited collection and refills it through
' AddToCollection.
Option Explicit On

Public Class CScheduleContacts
    Inherits CAMFCollection

#Region "class variables"
    ''' <summary>
    ''' Set once by the constructor; every method reads AdoMode, Connect2Database and IsDataViewer
    ''' from it, so a collection built without a session cannot work.
    ''' </summary>
    Private m_Session As CSession
#End Region

#Region "instantiate - new - terminate"
    ''' <summary>
    ''' Always throws, so the only usable way to build this collection is with a session.
    ''' </summary>
    Public Sub New()
        'could not create collection object
        Throw New Exception("CScheduleContacts New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' The session is checked before the constructor returns; if oSession is Nothing, reading
    ''' IsUserConnected throws and is wrapped like any other error.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            'set session layer reference
            m_Session = oSession

            'Validate that the user is logged on
            If m_Session.IsUserConnected = False Then Throw New Exception("CScheduleContacts New: User is not connected")

        Catch ex As Exception
            ' The inner message already carries a prefix, so a disconnected user yields
            ' "CScheduleContacts New: CScheduleContacts New: User is not connected".
            Throw New Exception("CScheduleContacts New: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "public methods"
    ''' <summary>
    ''' Looks up one row by SCH_ID and returns Nothing when no row matches.
    ''' </summary>
    Public Function Load(ByVal oSCH As Long) As CScheduleContact
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)
        Dim oReader As Object

        Try
            Load = Nothing

            Command.Connection = m_Session.Connect2Database()

            Command.CommandText = "SELECT * FROM ScheduleUsers WHERE SCH_ID=?"
            ' The placeholders are filled in the order parameters are added, so the name "ID" is
            ' only a label; the same holds for every query below.
            Command.Parameters.Add("ID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH
            oReader = Command.ExecuteReader()

            ' Only the first row is read; if several rows matched, the rest are ignored.
            If oReader.Read() = True Then
                Load = New CScheduleContact
                Load.GetValuesFromRS(oReader)
            End If

            ' Always close the reader
            oReader.Close()

        Catch e As Exception
            Load = Nothing
            Throw New Exception("CScheduleContacts Load: " & e.Message)

        Finally
            oReader = Nothing
            Command = Nothing
        End Try

    End Function

    'Adds ScheduleContact item to database
    Public Function Add(ByRef oSCH As CScheduleContact) As Long
        ' Returns the new SCH_ID and also writes it into the caller's object, which is passed
        ' ByRef.
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)

        Try
            ' A data viewer gets a message and Add returns 0, the Long default, without touching
            ' the database or changing oSCH.ID.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            'open the connection
            Command.Connection = m_Session.Connect2Database()

            'insert into ScheduleUsers dataset
            Command.CommandText = "INSERT INTO ScheduleUsers " & _
                                    "(SCH_EventID, SCH_ContactID, SCH_Status, SCH_Comments, SCH_ReplyDate) " & _
                                    "VALUES " & _
                                    "(?,?,?,?,?)"

            ' These five Adds must stay in the same order as the column list in the INSERT text,
            ' because the values bind by position.
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.EventID
            Command.Parameters.Add("ContactID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.ContactID
            Command.Parameters.Add("Status", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.Status
            Command.Parameters.Add("Comments", Command.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oSCH.Comments
            Command.Parameters.Add("ReplyDate", Command.GetAdoType(AMFADOType.briterexDate)).Value = oSCH.ReplyDate
            Command.ExecuteNonQuery()

            'get id of new record
            Command.Parameters.Clear()
            ' Runs on the same command and connection straight after the insert, so the identity
            ' read is the one that insert produced; the parameters were cleared because this query
            ' has none.
            Command.CommandText = "SELECT @@IDENTITY"
            Add = CLng(Command.ExecuteScalar())
            ' Example: if the inserted row gets identity 57, Add returns 57 and oSCH.ID becomes
            ' 57.
            oSCH.ID = Add

        Catch ex As Exception
            Add = 0
            Throw New Exception("CScheduleContacts Add: " & ex.Message)
        Finally
            Command = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose SCH_ID equals oSCH.ID.
    ''' </summary>
    Public Function Update(ByRef oSCH As CScheduleContact) As Long
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            'open the connection
            Command.Connection = m_Session.Connect2Database()

            'update ScheduleUsers dataset
            Command.CommandText = "UPDATE ScheduleUsers " &
                                "SET SCH_EventID=?, SCH_ContactID=?, SCH_Status=?, SCH_Comments=?, SCH_ReplyDate=? " & _
                                "WHERE SCH_ID=?"

            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.EventID
            Command.Parameters.Add("ContactID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.ContactID
            Command.Parameters.Add("Status", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.Status
            Command.Parameters.Add("Comments", Command.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oSCH.Comments
            Command.Parameters.Add("ReplyDate", Command.GetAdoType(AMFADOType.briterexDate)).Value = oSCH.ReplyDate
            ' Added last because the WHERE placeholder follows the five in the SET clause.
            Command.Parameters.Add("ID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSCH.ID

            Command.CommandType = CommandType.Text

            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception("CScheduleContacts Update: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by SCH_ID and returns True once the statement runs, even when no row matched; a data
    ''' viewer gets False, the Boolean default.
    ''' </summary>
    Public Function Delete(ByVal SCHID As Long) As Boolean
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            'open the connection
            Command.Connection = m_Session.Connect2Database()

            Command.CommandText = "DELETE FROM ScheduleUsers WHERE SCH_ID=?"
            Command.Parameters.Add("ID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = SCHID
            Command.ExecuteNonQuery()

            Delete = True

        Catch ex As Exception
            Delete = False
            Throw New Exception("CScheduleContacts Delete: " & ex.Message)

        Finally
            Command = Nothing
        End Try

    End Function

    'Delete ScheduleContact item from database
    Public Sub DeleteScheduleContact(ByVal EventID As Long, ByVal ContactID As Long)
        ' Deletes the rows for one event and contact pair inside an explicit transaction; unlike
        ' the single-row writes, it makes no data viewer check.
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)
        Dim Cnx As Object
        Dim tran As Object
        Dim Cmd As String

        Try
            'open the connection
            Cnx = m_Session.Connect2Database()

            'begin transaction
            tran = Cnx.BeginTransaction()
            ' The inner command is created from this connection before the transaction is
            ' attached, so the delete runs on the same connection that owns the transaction.
            Command.InnerCommand = Cnx.CreateCommand
            Command.Connection = Cnx
            Command.Transaction = tran

            '1. delete values from ScheduleUsers
            Cmd = "DELETE FROM ScheduleUsers WHERE SCH_EventID=? AND SCH_ContactID=?"
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = EventID
            Command.Parameters.Add("ContactID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = ContactID
            Command.CommandText = Cmd
            Command.ExecuteNonQuery()

            'commit transaction
            tran.Commit()

        Catch e As Exception
            ' Rolls back the delete if executing or committing failed, then rethrows with the
            ' method name.
            tran.Rollback()
            Throw New Exception("CScheduleContacts DeleteScheduleContact: " & e.Message)
        Finally
            Command = Nothing
        End Try
    End Sub

    'Delete ScheduleContact item from database
    Public Sub DeleteScheduleContactByEventID(ByVal EventID As Long)
        ' Removes every contact row for the event, using the same transaction pattern as
        ' DeleteScheduleContact.
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)
        Dim Cnx As Object
        Dim tran As Object
        Dim Cmd As String

        Try
            'open the connection
            Cnx = m_Session.Connect2Database()

            'begin transaction
            tran = Cnx.BeginTransaction()
            Command.InnerCommand = Cnx.CreateCommand
            Command.Connection = Cnx
            Command.Transaction = tran

            '1. delete values from ScheduleUsers
            Cmd = "DELETE FROM ScheduleUsers WHERE SCH_EventID=?"
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = EventID
            Command.CommandText = Cmd
            Command.ExecuteNonQuery()

            'commit transaction
            tran.Commit()

        Catch e As Exception
            tran.Rollback()
            ' The message names DeleteScheduleContactFromEventID, which differs from the method
            ' name, so searching logs for the real name will not find it.
            Throw New Exception("CScheduleContacts DeleteScheduleContactFromEventID: " & e.Message)
        Finally
            Command = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the collection with every row for the event and returns True only if at least one row
    ''' was read; with no rows the result stays at the Boolean default, False.
    ''' </summary>
    Public Function LoadScheduleContactWithCriteria(ByVal EventID As Long) As Boolean
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)
        Dim oReader As Object
        Dim oTMP As Object

        Try
            Command.Connection = m_Session.Connect2Database()

            Command.CommandText = "SELECT * FROM ScheduleUsers WHERE SCH_EventID=?"
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = EventID
            oReader = Command.ExecuteReader()

            ' Clearing happens only after ExecuteReader succeeds, so a failing query leaves the
            ' previous contents in place.
            Clear()

            Do While oReader.Read() = True
                oTMP = New CScheduleContact()
                oTMP.GetValuesFromRS(oReader)
                AddToCollection(oTMP)
                ' Set on every pass, so any single row is enough to make the result True.
                LoadScheduleContactWithCriteria = True
            Loop

            ' Always close the reader
            oReader.Close()

        Catch ex As Exception
            LoadScheduleContactWithCriteria = False
            Throw New Exception("CScheduleContacts LoadScheduleContactWithCriteria: " & ex.Message)
        Finally
            oReader = Nothing
            Command = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Changes only SCH_Status for the row with the given SCH_ID; the other columns are left as
    ''' they are.
    ''' </summary>
    Public Function UpdateScheduleStatus(ByRef SCH_ID As Long, ByVal Status As Long) As Long
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            'open the connection
            Command.Connection = m_Session.Connect2Database()

            'update ScheduleUsers dataset
            Command.CommandText = "UPDATE ScheduleUsers " & _
                                "SET SCH_Status=? " & _
                                "WHERE SCH_ID=?"

            Command.Parameters.Add("Status", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = Status
            ' Status is added before ID to match the SET-then-WHERE order of the placeholders.
            Command.Parameters.Add("ID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = SCH_ID

            Command.CommandType = CommandType.Text

            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception("CScheduleContacts UpdateScheduleStatus: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Matches rows by event and contact rather than by SCH_ID, so every row for that pair gets the
    ''' same status, comments and reply date.
    ''' </summary>
    Public Sub UpdateSchedule(ByRef oSchedule As CScheduleContact)
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Sub
            End If

            'open the connection
            Command.Connection = m_Session.Connect2Database()

            'update ScheduleUsers dataset
            Command.CommandText = "UPDATE ScheduleUsers " & _
                                "SET SCH_Status=?, SCH_Comments=?, SCH_ReplyDate=? " & _
                                "WHERE SCH_EventID=? AND SCH_ContactID=?"

            ' Order here follows the SQL text: the three SET values first, then EventID and
            ' ContactID for the WHERE clause.
            Command.Parameters.Add("Status", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSchedule.Status
            Command.Parameters.Add("Comments", Command.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oSchedule.Comments
            Command.Parameters.Add("ReplyDate", Command.GetAdoType(AMFADOType.briterexDate)).Value = oSchedule.ReplyDate
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSchedule.EventID
            Command.Parameters.Add("ContactID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = oSchedule.ContactID
            Command.CommandType = CommandType.Text


            Command.ExecuteNonQuery()

            ' Empties the parameter list after the update, so nothing bound here is left on the
            ' command.
            Command.Parameters.Clear()

        Catch ex As Exception
            Throw New Exception("CScheduleContacts UpdateSchedule: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads every row for the event but keeps only one object: each pass replaces the result, so
    ''' the last row the reader returns wins, and Nothing comes back when there are no rows.
    ''' </summary>
    Public Function LoadSchContactWithCriteria(ByVal EventID As Long) As CScheduleContact
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)
        Dim oReader As Object

        Try
            Command.Connection = m_Session.Connect2Database()

            Command.CommandText = "SELECT * FROM ScheduleUsers WHERE SCH_EventID=?"
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = EventID
            oReader = Command.ExecuteReader()

            ' Empties the inherited collection even though this method adds nothing to it, so
            ' callers lose any previously loaded items.
            Clear()

            Do While oReader.Read() = True
                ' Example: if the reader yields rows with SCH_ID 4 and then 9, the object from row
                ' 4 is discarded and the one from row 9 is returned.
                LoadSchContactWithCriteria = New CScheduleContact()
                LoadSchContactWithCriteria.GetValuesFromRS(oReader)

            Loop

            ' Always close the reader
            oReader.Close()

        Catch ex As Exception
            Throw New Exception("CScheduleContacts LoadScheduleContactWithCriteria: " & ex.Message)
        Finally
            oReader = Nothing
            Command = Nothing
        End Try
    End Function

    'returns all ScheduleUsers with requested SCH_EventID 
    Public Function LoadSCWithCriteria(ByVal EventID As Long)
        ' Has no declared return type and never assigns one, so the function returns Nothing;
        ' callers read the results from the collection, which is cleared and refilled as in
        ' LoadScheduleContactWithCriteria.
        Dim Command As New CAMFADO.Command(m_Session.AdoMode)
        Dim oReader As Object
        Dim oTMP As Object

        Try
            Command.Connection = m_Session.Connect2Database()

            Command.CommandText = "SELECT * FROM ScheduleUsers WHERE SCH_EventID=?"
            Command.Parameters.Add("EventID", Command.GetAdoType(AMFADOType.briterexBigInt)).Value = EventID
            oReader = Command.ExecuteReader()

            Clear()

            Do While oReader.Read() = True
                oTMP = New CScheduleContact()
                oTMP.GetValuesFromRS(oReader)
                ' Each row gets its own new CScheduleContact, so items in the collection do not
                ' share state.
                AddToCollection(oTMP)
            Loop

            ' Always close the reader
            oReader.Close()

        Catch ex As Exception
            Throw New Exception("CScheduleContacts LoadScheduleContactWithCriteria: " & ex.Message)
        Finally
            oReader = Nothing
            Command = Nothing
        End Try

    End Function

#End Region

End Class
