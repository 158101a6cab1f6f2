Option Explicit On 
Imports System.Data.OleDb

''' <summary>
''' A collection of phone-log records stored in the PhoneLogs table. The loaders fill the inherited
''' collection, while Add, Update and Delete each work on a single row.
''' </summary>
Public Class CPhoneLogs
    Inherits CAMFCollection

    ''' <summary>
    ''' The session is supplied at construction. Every method takes its ADO mode and database
    ''' connection from it, and the write methods also check its data-viewer role.
    ''' </summary>
    Private m_Session As CSession

    ''' <summary>
    ''' This constructor always throws, so an instance can only be created through the overload that
    ''' takes a session.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CPhoneLogs New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' Rejects a session whose user is not connected. The Catch wraps that message again, so in
    ''' this case the text carries the class prefix twice; a Nothing session fails at the
    ''' IsUserConnected call and is wrapped the same way.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If Not m_Session.IsUserConnected() Then
                Throw New Exception("CPhoneLogs New: User is not connected")
            End If
        Catch ex As Exception
            Throw New Exception("CPhoneLogs New: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads at most one row by primary key. Returns Nothing when no row matches, otherwise a new
    ''' CPhoneLog filled from that row.
    ''' </summary>
    Public Function Load(ByVal PhoneLogID As Long) As CPhoneLog
        Dim oCommand As CAMFADO.Command
        Dim oRecordSet
        Dim oPhoneLog As CPhoneLog

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            oPhoneLog = Nothing
            oCommand.Connection = m_Session.Connect2Database()
            oCommand.CommandText = "SELECT * FROM PhoneLogs WHERE PL_ID=?"
            oCommand.Parameters.Add("NTF_ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = PhoneLogID

            oRecordSet = oCommand.ExecuteReader()

            If oRecordSet.Read() Then
                oPhoneLog = New CPhoneLog()
                oPhoneLog.GetValuesFromRS(oRecordSet)
            End If
            oRecordSet.Close()
        Catch ex As Exception
            oPhoneLog = Nothing
            ' Any failure, including a failed connection, is rethrown as a new exception whose
            ' message starts with the method name; only the message of the original exception is
            ' kept.
            Throw New Exception("CPhoneLogs Load: " & ex.Message)
        Finally
            oCommand = Nothing
            oRecordSet = Nothing
        End Try
        Return oPhoneLog
    End Function

    ' This Sub adds new Phone Log to database.
    Public Function Add(ByRef oPL As CPhoneLog) As Long
        ' Returns the new row's identity and also writes it into oPL.ID. For a data-viewer session
        ' it shows a message and leaves through Exit Function, so the result is the Long default 0
        ' and the database is not touched.
        Dim oCommand As CAMFADO.Command
        Dim lPhoneLogID As Long
        Dim ex As Exception

        ' Instantiate new ADO Command object.
        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            ' Check if current user is DataViewer.
            If m_Session.IsDataViewer() Then
                ' The message box waits for the user to dismiss it. No exception is raised, so
                ' callers must treat a 0 result as "nothing inserted".
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.OkOnly + _
                    MsgBoxStyle.Exclamation, Microsoft.VisualBasic.MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            ' Assign connection to command object.
            oCommand.Connection = m_Session.Connect2Database()
            ' Set CommandText to SQL INSERT statement.
            oCommand.CommandText = "INSERT INTO " & _
                "PhoneLogs(PL_ContactID, PL_PhoneNumber, PL_RecordDate, PL_Subject, PL_Notes, PL_Direction, PL_DateLastUpdate) " & _
                "VALUES(?, ? , ?, ?, ?, ?, ?)"
            ' Here we assign respective CommandText parameters to 
            ' values from the particular Phone Log object.
            oCommand.Parameters.Add("ContactID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oPL.ContactID
            ' The parameters are added in the same order as the column list, because the ? markers
            ' carry no names and are filled by position.
            oCommand.Parameters.Add("PhoneNumber", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oPL.PhoneNumber
            oCommand.Parameters.Add("RecordDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oPL.RecordDate
            oCommand.Parameters.Add("Subject", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oPL.Subject
            oCommand.Parameters.Add("Notes", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oPL.Notes
            ' Direction is stored as an integer. Save2File prints Incoming only for DIR_INCOMING.
            oCommand.Parameters.Add("Direction", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = oPL.Direction
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oPL.DateLastUpdate
            ' Execute command.
            oCommand.ExecuteNonQuery()
            ' Clear Parameters collection.
            oCommand.Parameters.Clear()
            ' Get ID of new Phone Log.
            oCommand.CommandText = "SELECT @@IDENTITY"
            ' The parameters are cleared first because this SELECT has no markers. @@IDENTITY
            ' gives the last identity generated on this connection, so it must run on the same
            ' connection right after the insert. For example, if the insert produced PL_ID 42,
            ' then 42 is stored in oPL.ID and returned.
            lPhoneLogID = CLng(oCommand.ExecuteScalar())
            ' Set Phone Log ID accordingly.
            oPL.ID = lPhoneLogID
            ' Reset Flags
            oPL.ResetFlags()
        Catch ex
            ' The exception thrown next propagates, so callers never actually receive this 0.
            lPhoneLogID = 0
            Throw New Exception("CPhoneLogs Add: " & ex.Message)
        End Try

        Return lPhoneLogID

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose PL_ID equals oPL.ID with the values from oPL. If no
    ''' row has that ID, the statement changes nothing and this code raises no error.
    ''' </summary>
    Public Function Update(ByRef oPL As CPhoneLog) As Long
        Dim oCommand As CAMFADO.Command
        Dim lAffectedRows As Long
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer() Then
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.OkOnly + _
                    MsgBoxStyle.Exclamation, Microsoft.VisualBasic.MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            oCommand.Connection = m_Session.Connect2Database()
            oCommand.CommandText = "UPDATE PhoneLogs SET PL_ContactID=?, PL_PhoneNumber=?, " & _
                                   "PL_RecordDate=?, PL_Subject=?, PL_Notes=?, PL_Direction=?, " & _
                                   "PL_DateLastUpdate=? WHERE PL_ID=?"
            oCommand.Parameters.Add("ContactID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oPL.ContactID
            oCommand.Parameters.Add("PhoneNumber", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oPL.PhoneNumber
            oCommand.Parameters.Add("RecordDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oPL.RecordDate
            oCommand.Parameters.Add("Subject", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oPL.Subject
            oCommand.Parameters.Add("Notes", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oPL.Notes
            oCommand.Parameters.Add("Direction", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = oPL.Direction
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oPL.DateLastUpdate
            ' The key is added last because its marker is the final ? in the statement, inside the
            ' WHERE clause.
            oCommand.Parameters.Add("PL_ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oPL.ID
            ' Execute Command.
            oCommand.ExecuteNonQuery()
            ' Reset Flags.
            oPL.ResetFlags()

        Catch ex
            Throw New Exception("CPhoneLogs Update: " & ex.Message)
        End Try
        ' Return value doesn't really return anything at this point.
        Return lAffectedRows
    End Function

    ''' <summary>
    ''' Deletes the row with the given key. The function has no declared return type, so it returns
    ''' Object, and that value is Nothing on every path. An ID with no matching row is not treated
    ''' as an error.
    ''' </summary>
    Public Function Delete(ByVal PhoneLogID As Long)
        Dim oCommand As CAMFADO.Command
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer() Then
                MsgBox("You don't have rights to insert/edit data", CType(MsgBoxStyle.OkOnly + _
                    MsgBoxStyle.Exclamation, Microsoft.VisualBasic.MsgBoxStyle), "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            oCommand.Connection = m_Session.Connect2Database()
            oCommand.CommandText = "DELETE FROM PhoneLogs WHERE PL_ID=?"
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = PhoneLogID
            oCommand.ExecuteNonQuery()
        Catch ex
            Throw New Exception("CPhoneLogs Delete: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the collection contents with the rows matching strCriteria, which is inserted
    ''' verbatim as the body of the WHERE clause. An empty string loads every row. For example,
    ''' "PL_Direction=1" produces "SELECT * FROM PhoneLogs WHERE PL_Direction=1".
    ''' </summary>
    Public Function LoadPhoneLogsWithCriteria(ByRef strCriteria As String) As Boolean
        Dim oConnection
        Dim oCommand As CAMFADO.Command
        Dim oRecordSet
        Dim iItem As CAMFItem
        Dim oPL As CPhoneLog
        Dim ex As Exception
        Dim strSQL As String

        Try
            oCommand = New CAMFADO.Command(m_Session.AdoMode)

            oCommand.Connection = m_Session.Connect2Database()
            strSQL = "SELECT * FROM PhoneLogs"
            If strCriteria <> "" Then
                strSQL &= " WHERE " & strCriteria
            End If

            oCommand.CommandText = strSQL
            oRecordSet = oCommand.ExecuteReader()

            ' Clear the collection.
            Clear()

            ' The collection is emptied only after the query has executed, so a failing query
            ' leaves the previous items in place. Each row becomes a fresh CPhoneLog, appended in
            ' reader order.
            With oRecordSet
                Do While .Read()
                    oPL = New CPhoneLog()
                    oPL.GetValuesFromRS(oRecordSet)
                    AddToCollection(oPL)
                Loop
            End With
            oRecordSet.Close()
            Return True

        Catch ex
            ' On failure the method throws, so callers only ever see True returned.
            LoadPhoneLogsWithCriteria = False
            Throw New Exception("CPhoneLogs LoadPhoneLogsWithCriteria: " & ex.Message)
        Finally
            If Not oConnection Is Nothing Then
                oConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE clause from up to three optional filters, each used only when its flag is
    ''' True; with no flags set, every row is loaded. The filters are appended in a fixed order:
    ''' direction first, then the before date, then the after date. Parameters are added in that
    ''' same order, which keeps them aligned with the positional markers.
    ''' </summary>
    Public Function LoadPhoneLogsWithDates(ByVal dateBefore As Date, ByVal dateBeforeFlag As Boolean, _
                                           ByVal dateAfter As Date, ByVal dateAfterFlag As Boolean, _
                                           ByVal direction As Integer, ByVal directionFlag As Boolean) As Boolean

        Dim oCommand As CAMFADO.Command
        Dim oRecordSet
        Dim iItem As CAMFItem
        Dim oPL As CPhoneLog
        Dim ex As Exception
        Dim strSQL As String

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            oCommand.Connection = m_Session.Connect2Database()
            strSQL = ""
            If directionFlag = True Then
                strSQL &= " WHERE PL_DIRECTION=?"
                oCommand.Parameters.Add("DIRECTION", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = direction
            End If
            If dateBeforeFlag = True Then
                If strSQL = "" Then
                    strSQL = " WHERE PL_RecordDate<?"
                Else
                    strSQL &= " And PL_RecordDate<?"
                End If
                ' The upper bound is exclusive but moved one day forward, so records from
                ' dateBefore's own day are kept. For example, a dateBefore of day D at midnight
                ' becomes PL_RecordDate < D+1, which keeps everything recorded on D.
                oCommand.Parameters.Add("beforDate", oCommand.GetAdoType(AMFADOType.briterexDBDate)).Value = DateAdd(DateInterval.Day, 1, dateBefore)
            End If
            If dateAfterFlag = True Then
                If strSQL = "" Then
                    strSQL = " WHERE PL_RecordDate>=?"
                Else
                    strSQL &= " And PL_RecordDate>=?"
                End If
                ' The lower bound is inclusive. With both date flags set, the range is dateAfter
                ' <= PL_RecordDate < dateBefore + 1 day.
                oCommand.Parameters.Add("AfterDate", oCommand.GetAdoType(AMFADOType.briterexDBDate)).Value = dateAfter
            End If

            ' Each fragment starts with a space, so prefixing the base query yields valid SQL. For
            ' example, with only directionFlag and dateAfterFlag set, the command is "SELECT *
            ' FROM PhoneLogs  WHERE PL_DIRECTION=? And PL_RecordDate>=?" with two parameters in
            ' that order.
            strSQL = "SELECT * FROM PhoneLogs " & strSQL

            oCommand.CommandText = strSQL
            oRecordSet = oCommand.ExecuteReader()

            ' Clear the collection.
            Clear()

            ' The same refill as in LoadPhoneLogsWithCriteria: the items are cleared after the
            ' query runs, then one new CPhoneLog is appended per row.
            With oRecordSet
                Do While .Read()
                    oPL = New CPhoneLog()
                    oPL.GetValuesFromRS(oRecordSet)
                    AddToCollection(oPL)
                Loop
            End With
            oRecordSet.Close()
            Return True

        Catch ex
            LoadPhoneLogsWithDates = False
            Throw New Exception("CPhoneLogs LoadPhoneLogsWithDates: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Writes a text report of the collection passed in, which need not be this instance. Both
    ''' branches replace any existing file content. Each log becomes a block of labelled lines
    ''' followed by two blank lines.
    ''' </summary>
    Public Function Save2File(ByRef oPhoneLogs As CPhoneLogs, ByRef strFile As String) As Boolean
        Dim oContact As New CContact
        Dim oContactDAL As New CContacts(m_Session)
        Dim oFile As IO.StreamWriter
        Dim oPL As CPhoneLog
        Dim ex As Exception

        Try
            If System.IO.File.Exists(strFile) Then
                oFile = New IO.StreamWriter(strFile)
            Else
                oFile = IO.File.CreateText(strFile)
            End If

            For Each oPL In oPhoneLogs

                ' Each entry needs its own contact Load call, and that contact's FullName heads
                ' the block.
                oContact = oContactDAL.Load(oPL.ContactID)

                oFile.WriteLine("Contact:   " & oContact.FullName)
                oFile.WriteLine("Phone Number:   " & oPL.PhoneNumber)
                ' ToShortDateString drops the time of day and formats the date in the current
                ' culture.
                oFile.WriteLine("Record Date:   " & oPL.RecordDate.ToShortDateString())
                oFile.WriteLine("Subject:   " & oPL.Subject)
                oFile.WriteLine("Notes:   " & oPL.Notes)

                ' Only DIR_INCOMING prints Incoming; every other value prints Outgoing.
                If oPL.Direction = CPhoneLog.CallDirection.DIR_INCOMING Then
                    oFile.WriteLine("Direction:   Incoming")
                Else
                    oFile.WriteLine("Direction:   Outgoing")
                End If

                oFile.WriteLine("Date Last Update:   " & oPL.DateLastUpdate.ToShortDateString())
                oFile.WriteLine()
                oFile.WriteLine()

            Next

            ' The writer is closed after all entries are written, which flushes the output; any
            ' earlier error is rethrown with the method prefix.
            oFile.Close()
            Return True

        Catch ex
            Throw New Exception("CPhoneLogs Save2File: " & ex.Message)
        End Try
    End Function

End Class
