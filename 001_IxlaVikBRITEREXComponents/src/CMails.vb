Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions


''' <summary>
''' Collection of CMail objects for one connected session. Every method opens its connection through
''' the session. The load methods replace the collection contents, and the write methods block data
''' viewers with a message box.
''' </summary>
Public Class CMails
	Inherits CAMFCollection

    Private m_Session As CSession

    '********************************************************************************
    'Description:  Invalid constructor. The collection must be created
    '              with a session object.
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Sub New()

        MyBase.New()
        ' This constructor always throws, so every instance is created through New(oSession) with
        ' a session attached.
        Throw New Exception("CMails New: Invalid constructor call - use Session object ")

    End Sub

    '********************************************************************************
    'Description:  Creates the mail collection for the given session.
    'Parameters :  ByRef oSession - Session of a connected user
    'Returns    :
    '********************************************************************************
    Public Sub New(ByRef oSession As CSession)

        MyBase.New()

        Try
            ' A Nothing session fails inside IsUserConnected and is rethrown with the same "CMails
            ' New:" prefix, so no instance exists without a connected session.
            m_Session = oSession

            'If the user is not connected, then raise exception.
            If Not m_Session.IsUserConnected Then
                Throw New Exception("CMails New: User is not connected")
            End If
        Catch ex As Exception

            Throw New Exception("CMails New: " & ex.Message)
        Finally
        End Try

    End Sub

    '********************************************************************************
    'Description:  The Load function loads a record from MailMessages based on
    '              the MailMessages index (Key) as a recordset.
    'Parameters :  ByVal oMSG - ID of the mail message
    'Returns    :  CMail object
    '********************************************************************************
    Public Function Load(ByVal oMSG As Long) As CMail

        Dim oCommand As CAMFADO.Command
        Dim oReader As Object
        Dim oMail As CMail

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            ' oMail stays Nothing when no row has this ID, so an unknown ID returns Nothing rather
            ' than throwing.
            oMail = Nothing

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text.
            'Returns the recordset based on the SQL command.
            oCommand.CommandText = "SELECT * FROM MailMessages " & _
                                   "WHERE MSG_ID=?"

            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG

            oReader = oCommand.ExecuteReader

            If oReader.Read Then

                oMail = New CMail

                ' Only the first matching row is read.
                oMail.GetValuesFromRS(oReader)

            End If

            oReader.Close()

        Catch ex As Exception

            oMail = Nothing
            Throw New Exception("CMails Load: " & ex.Message)

        Finally
            oReader = Nothing
            oCommand = Nothing

        End Try

        Return oMail

    End Function

    '********************************************************************************
    'Description:  The Add function add a new record to MailMessages
    'Parameters :  ByRef oMSG - CMail object to be added
    'Returns    :  ID of the new record
    '********************************************************************************
    Public Function Add(ByRef oMSG As CMail) As Long

        Dim iCommand As CAMFADO.Command
        Dim nID As Long
        Dim utfEncode As System.Text.UTF8Encoding = New UTF8Encoding()

        iCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            iCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text.
            'Inserts a new record into the MailMessages table.
            iCommand.CommandText = "INSERT INTO MailMessages (" & _
                "MSG_FolderID, " & _
                "MSG_Subject, " & _
                "MSG_Message," & _
                "MSG_PlainText, " & _
                "MSG_From, " & _
                "MSG_To, " & _
                "MSG_CC, " & _
                "MSG_BCC, " & _
                "MSG_ReplyTo, " & _
                "MSG_DeliveredTo, " & _
                "MSG_SendingDate, " & _
                "MSG_MessageID, " & _
                "MSG_Content_Type, " & _
                "MSG_Content_TransferEncoding, " & _
                "MSG_Content_Charset, " & _
                "MSG_Boundary, " & _
                "MSG_ReceiveDate, " & _
                "MSG_ScheduleStatus, " & _
                "MSG_ScheduleSubject, " & _
                "MSG_ScheduleRequired, " & _
                "MSG_ScheduleWhen, " & _
                "MSG_ScheduleLocation, " & _
                "MSG_ScheduleMode, " & _
                "MSG_Priority, " & _
                "MSG_Other) " & _
                "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

            ' Parameters bind to the question marks by position, not by name, so their order must
            ' follow the 25 columns listed above. A new column needs its parameter at the same
            ' place in both lists.
            iCommand.Parameters.Add("FolderID", iCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.FolderID
            iCommand.Parameters.Add("Subject", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Subject
            ' The message is stored as UTF-8 bytes, as GetValuesFromRS reads it back. PlainText is
            ' built from the original string, not from these bytes.
            iCommand.Parameters.Add("Message", iCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = utfEncode.GetBytes(oMSG.Message)
            ' PlainText is the message with every tag removed, e.g. "<p>Hi <b>there</b></p>"
            ' becomes "Hi there". A lone "<" with no closing ">" is kept.
            iCommand.Parameters.Add("PlainText", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = Regex.Replace(oMSG.Message, "<[\/\!]*?[^<>]*?>", "", RegexOptions.IgnoreCase)
            iCommand.Parameters.Add("EmailFrom", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.EmailFrom
            iCommand.Parameters.Add("EmailTo", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.EmailTo
            iCommand.Parameters.Add("CC", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.CC
            iCommand.Parameters.Add("BCC", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.BCC
            iCommand.Parameters.Add("ReplyTo", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ReplyTo
            iCommand.Parameters.Add("DeliveredTo", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.DeliveredTo
            iCommand.Parameters.Add("SendingDate", iCommand.GetAdoType(AMFADOType.briterexDate)).Value = oMSG.SendingDate
            iCommand.Parameters.Add("MessageID", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.MessageID
            iCommand.Parameters.Add("Content_Type", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Content_Type
            iCommand.Parameters.Add("Content_TransferEncoding", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Content_TransferEncoding
            iCommand.Parameters.Add("Content_Charset", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Content_Charset
            iCommand.Parameters.Add("Boundary", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Boundary
            iCommand.Parameters.Add("ReceiveDate", iCommand.GetAdoType(AMFADOType.briterexDate)).Value = oMSG.ReceiveDate
            iCommand.Parameters.Add("ScheduleStatus", iCommand.GetAdoType(AMFADOType.briterexInteger)).Value = oMSG.ScheduleStatus
            iCommand.Parameters.Add("ScheduleSubject", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleSubject
            iCommand.Parameters.Add("ScheduleRequired", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleRequired
            iCommand.Parameters.Add("ScheduleWhen", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleWhen
            iCommand.Parameters.Add("ScheduleLocation", iCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleLocation
            iCommand.Parameters.Add("ScheduleMode", iCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.ScheduleMode
            iCommand.Parameters.Add("Priority", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Priority
            iCommand.Parameters.Add("Other", iCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Other
            iCommand.ExecuteNonQuery()

            'Clears all the parameters added to the Parameters collection.
            iCommand.Parameters.Clear()

            'Retrieves the auto generated ID of the newly inserted 
            'record from the application-scoped @@IDENTITY variable.
            iCommand.CommandText = "SELECT @@IDENTITY"
            ' SELECT @@IDENTITY returns the last identity value generated on this connection, so
            ' it must run on the same connection right after the INSERT. Another insert placed in
            ' between would return that row's ID instead.
            nID = CLng(iCommand.ExecuteScalar())
            oMSG.ID = nID

        Catch ex As Exception

            nID = 0
            Throw New Exception("CMails Add: " & ex.Message)

        Finally
            iCommand = Nothing
        End Try

        Return nID

    End Function

    '********************************************************************************
    'Description:  The Update procedure updates a record
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Function Update(ByRef oMSG As CMail) As Long

        Dim oCommand As CAMFADO.Command
        Dim TransactionObject As Object
        Dim utfEncode As System.Text.UTF8Encoding = New UTF8Encoding()

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            ' The single UPDATE runs in a transaction that is committed only after ExecuteNonQuery
            ' succeeds. When the statement throws, the Catch rolls it back.
            TransactionObject = oCommand.Connection.BeginTransaction
            oCommand.Transaction = TransactionObject

            'Creates and sets the command text. Updates the values in the table.
            oCommand.CommandText = "UPDATE MailMessages SET " & _
                    "MSG_FolderID=?, " & _
                    "MSG_Subject=?, " & _
                    "MSG_Message=?, " & _
                    "MSG_PlainText=?, " & _
                    "MSG_From=?, " & _
                    "MSG_To=?, " & _
                    "MSG_CC=?, " & _
                    "MSG_BCC=?, " & _
                    "MSG_ReplyTo=?, " & _
                    "MSG_DeliveredTo=?, " & _
                    "MSG_SendingDate=?, " & _
                    "MSG_MessageID=?, " & _
                    "MSG_Content_Type=?, " & _
                    "MSG_Content_TransferEncoding=?, " & _
                    "MSG_Content_Charset=?, " & _
                    "MSG_Boundary=?, " & _
                    "MSG_ReceiveDate=?, " & _
                    "MSG_ScheduleStatus=?, " & _
                    "MSG_ScheduleSubject=?, " & _
                    "MSG_ScheduleRequired=?, " & _
                    "MSG_ScheduleWhen=?, " & _
                    "MSG_ScheduleLocation=?, " & _
                    "MSG_ScheduleMode=?, " & _
                    "MSG_Priority = ?, " & _
                    "MSG_Other=? " & _
                    "WHERE MSG_ID=?"

            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = oMSG.FolderID
            oCommand.Parameters.Add("Subject", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Subject
            oCommand.Parameters.Add("Message", oCommand.GetAdoType(AMFADOType.briterexBinary)).Value = utfEncode.GetBytes(oMSG.Message)
            oCommand.Parameters.Add("PlainText", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = Regex.Replace(oMSG.Message, "<[\/\!]*?[^<>]*?>", "", RegexOptions.IgnoreCase)
            oCommand.Parameters.Add("EmailFrom", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.EmailFrom
            oCommand.Parameters.Add("EmailTo", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.EmailTo
            oCommand.Parameters.Add("CC", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.CC
            oCommand.Parameters.Add("BCC", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.BCC
            oCommand.Parameters.Add("ReplyTo", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.ReplyTo
            oCommand.Parameters.Add("DeliveredTo", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.DeliveredTo
            oCommand.Parameters.Add("SendingDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oMSG.SendingDate
            oCommand.Parameters.Add("MessageID", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.MessageID
            oCommand.Parameters.Add("Content_Type", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Content_Type
            oCommand.Parameters.Add("Content_TransferEncoding", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Content_TransferEncoding
            oCommand.Parameters.Add("Content_Charset", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Content_Charset
            oCommand.Parameters.Add("Boundary", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Boundary
            oCommand.Parameters.Add("ReceiveDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oMSG.ReceiveDate
            oCommand.Parameters.Add("ScheduleStatus", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.ScheduleStatus
            oCommand.Parameters.Add("ScheduleSubject", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleSubject
            oCommand.Parameters.Add("ScheduleRequired", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleRequired
            oCommand.Parameters.Add("ScheduleWhen", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleWhen
            oCommand.Parameters.Add("ScheduleLocation", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oMSG.ScheduleLocation
            oCommand.Parameters.Add("ScheduleMode", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.ScheduleMode
            oCommand.Parameters.Add("Priority", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Priority
            oCommand.Parameters.Add("Other", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oMSG.Other
            ' ID is added last because MSG_ID=? is the last placeholder. The other 25 follow the
            ' order of the SET list.
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.ID
            oCommand.CommandType = CommandType.Text
            oCommand.ExecuteNonQuery()

            TransactionObject.Commit()

        Catch ex As Exception

            Try
                TransactionObject.Rollback()
            Finally
                Throw New Exception("CMails Update: " & ex.Message)
            End Try

        Finally
            If Not oCommand.Connection Is Nothing Then oCommand.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only MSG_Other of the message with this ID and leaves every other column as it is.
    ''' Data viewers are blocked as in Update.
    ''' </summary>
    Public Function UpdateOther(ByVal nID As Long, ByVal strOther As String)

        Dim oCommand As CAMFADO.Command
        Dim TransactionObject As Object
        Dim B As System.Text.ASCIIEncoding = New ASCIIEncoding()

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            TransactionObject = oCommand.Connection.BeginTransaction
            oCommand.Transaction = TransactionObject

            'Creates and sets the command text. 
            'Updates the values to the table.
            oCommand.CommandText = "UPDATE MailMessages SET MSG_Other=? WHERE MSG_ID=?"

            oCommand.Parameters.Add("Other", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = strOther
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = nID

            oCommand.CommandType = CommandType.Text
            oCommand.ExecuteNonQuery()

            TransactionObject.Commit()

        Catch ex As Exception
            Try
                TransactionObject.Rollback()
            Finally
                Throw New Exception("CMails Update: " & ex.Message)
            End Try

        Finally
            If Not oCommand.Connection Is Nothing Then oCommand.Connection.Close()
        End Try

    End Function

    '********************************************************************************
    'Description:  The Delete procedure deletes a record in MailMessages
    '              and all attachments of the message.
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Function Delete(ByVal MSGID As Long) As Boolean

        Dim oCommand As CAMFADO.Command
        Dim TransactionObject As Object
        Dim mac As CMailAttachments
        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            TransactionObject = oCommand.Connection.BeginTransaction
            oCommand.Transaction = TransactionObject

            'Creates and sets the command text.
            'Deletes a record from the MailMessages table
            'based on the message ID.
            oCommand.CommandText = "DELETE FROM MailMessages " & _
                                   "WHERE MSG_ID=?"

            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = MSGID
            oCommand.ExecuteNonQuery()

            TransactionObject.Commit()

            ' Attachments are removed only after the commit and outside the transaction. If this
            ' call fails, the message row is already gone and the caller still gets an exception.
            mac = New CMailAttachments(m_Session)
            mac.DeleteAllForMail(MSGID)

            Return True

        Catch ex As Exception

            Delete = False
            Try
                TransactionObject.Rollback()
            Finally
                Throw New Exception("CMails Delete: " & ex.Message)
            End Try

        Finally
            If Not oCommand.Connection Is Nothing Then oCommand.Connection.Close()
            oCommand = Nothing

        End Try

    End Function

    '********************************************************************************
    'Description:  The MarkAsDelete procedure moves a record to the given folder
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Function MarkAsDelete(ByVal MSGID As Long, ByVal FolderID As Long) As Boolean

        ' The row is not removed. Only MSG_FolderID changes to the given folder, so the message
        ' can later be moved with Move2Folder. Returns True after the commit.
        Dim oCommand As CAMFADO.Command
        Dim TransactionObject As Object

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            TransactionObject = oCommand.Connection.BeginTransaction
            oCommand.Transaction = TransactionObject

            'Creates and sets the command text. 
            'Updates the values to the table.
            oCommand.CommandText = "UPDATE MailMessages SET " & _
                    "MSG_FolderID=? " & _
                    "WHERE MSG_ID=?"

            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = FolderID
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = MSGID

            oCommand.ExecuteNonQuery()

            TransactionObject.Commit()

            Return True

        Catch ex As Exception

            MarkAsDelete = False
            Try
                TransactionObject.Rollback()
            Finally
                Throw New Exception("CMails MarkAsDelete: " & ex.Message)
            End Try

        Finally
            If Not oCommand.Connection Is Nothing Then oCommand.Connection.Close()
            oCommand = Nothing

        End Try

    End Function

    '********************************************************************************
    'Description:  The Save2File saves the message to an external file.
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Function Save2File(ByVal oMail As CMail, ByRef strFile As String) As Boolean

        Dim oNotes As CNotes
        Dim SW As StreamWriter
        'Prepares the definition file with the output in an
        'external file.

        oNotes = New CNotes(m_Session)

        Try
            'Creates the file if it doesn't exist otherwise
            'overwrites the file
            If File.Exists(strFile) Then
                ' Both branches start from an empty file. StreamWriter(path) overwrites rather
                ' than appends, and CreateText creates the file. Either way the text is written as
                ' UTF-8.
                SW = New StreamWriter(strFile)
            Else
                SW = File.CreateText(strFile)
            End If

            ' The file gets four labelled lines. The date text follows the current culture's
            ' format through CStr.
            SW.WriteLine("Date:   " & CStr(oMail.ReceiveDate))
            SW.WriteLine("Subject:   " & oMail.Subject)
            SW.WriteLine("Message:   " & oMail.GetPlainText)
            ' The folder name is looked up at save time from oMail.FolderID through CNotes.
            SW.WriteLine("Folder:   " & oNotes.GetFolderName(oMail.FolderID))

            Save2File = True

        Catch ex As Exception

            Throw New Exception("Save2File Save2File: " & ex.Message)

        Finally
            ' SW stays Nothing when the file could not be opened, so Close runs only on a writer
            ' that exists. Closing also flushes the four lines to disk.
            If Not SW Is Nothing Then
                SW.Close()
            End If

        End Try

    End Function

    '********************************************************************************
    'Description:  The LoadMails4Folder function loads all mails of a folder
    '              into the collection.
    'Parameters :  ByVal lngFolderID - ID of the folder
    'Returns    :
    '********************************************************************************
    Public Function LoadMails4Folder(ByVal lngFolderID As Long) As CMail

        ' The condition is built from the number, e.g. folder 12 gives "MSG_FolderID=12". The
        ' mails land in this collection.
        Return LoadMailsWithCriteria("MSG_FolderID=" & lngFolderID)

    End Function

    '********************************************************************************
    'Description:  The LoadMailsWithCriteria function loads all MailMessages
    '              matching the criteria into the collection.
    'Parameters :  ByRef strCriteria - WHERE clause, empty for all records
    'Returns    :
    '********************************************************************************
    Public Function LoadMailsWithCriteria(ByRef strCriteria As String) As CMail

        Dim oCommand As CAMFADO.Command
        Dim oReader As Object
        Dim oMail As CMail

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text. 
            'Returns all the records in the MailMessages table.
            oCommand.CommandText = "SELECT * FROM MailMessages"
            ' An empty criteria loads every row. Otherwise the text is appended as is after WHERE,
            ' so it must be a complete SQL condition on MailMessages columns, e.g.
            ' "MSG_ScheduleStatus=1".
            If strCriteria <> "" Then
                oCommand.CommandText = oCommand.CommandText & " WHERE " & strCriteria
            End If
            ' The query runs before the collection is cleared, so if it fails, the earlier
            ' contents stay in place.
            oReader = oCommand.ExecuteReader

            'Clears the collection.
            Me.Clear()

            'Loops through the records returned.
            While oReader.Read()

                oMail = New CMail()
                oMail.GetValuesFromRS(oReader)
                AddToCollection(oMail)

            End While

            oReader.Close()

        Catch ex As Exception

            Throw New Exception("CMails LoadMailsWithCriteria: " & ex.Message)

        Finally
            oReader = Nothing
            oCommand = Nothing

        End Try

    End Function

    '********************************************************************************
    'Description:  The LoadMailsWithCriteria function loads all MailMessages
    '              of a folder into the collection.
    'Parameters :  ByVal oFolder_ID - ID of the folder
    'Returns    :
    '********************************************************************************
    Public Function LoadMailsWithCriteria(ByVal oFolder_ID As Long)
        Dim oCommand As CAMFADO.Command
        Dim oReader As Object
        Dim oMail As CMail

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text. 
            'Returns the records of the given folder.
            oCommand.CommandText = "SELECT * FROM MailMessages " & _
                                "WHERE MSG_FolderID=?"

            ' Binding is positional, as in Load. The name "MSG_FolderID" plays no part in
            ' matching.
            oCommand.Parameters.Add("MSG_FolderID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oFolder_ID

            oReader = oCommand.ExecuteReader

            ' Clear runs only after ExecuteReader succeeds, so a failed query leaves the previous
            ' contents untouched. A folder with no mails leaves the collection empty.
            Me.Clear()
            'Loops through the records returned.
            While oReader.Read()

                oMail = New CMail()
                oMail.GetValuesFromRS(oReader)
                AddToCollection(oMail)

            End While

            oReader.Close()

        Catch ex As Exception

            Throw New Exception("CMails LoadMailsWithCriteria: " & ex.Message)

        Finally
            oReader = Nothing
            oCommand = Nothing

        End Try

    End Function

    '********************************************************************************
    'Description:  The LoadMailsWithCriteria function loads all MailMessages
    '              with the given boundary header into the collection.
    'Parameters :  ByVal strHeader - Boundary header being checked for
    '              ByVal bFlag - Selects this overload
    'Returns    :
    '********************************************************************************
    Public Function LoadMailsWithCriteria(ByVal strHeader As String, ByVal bFlag As Boolean)
        Dim oCommand As CAMFADO.Command
        Dim oReader As Object
        Dim oMail As CMail

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text. 
            'Returns the records with the given boundary.
            oCommand.CommandText = "SELECT * FROM MailMessages " & _
                                "WHERE MSG_BOUNDARY=?"

            ' Only the first 254 characters of the header are compared. Shorter headers go through
            ' unchanged, and Nothing becomes an empty string.
            oCommand.Parameters.Add("MSG_BOUNDARY", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = Left(strHeader, 254)

            oReader = oCommand.ExecuteReader

            ' As above, the collection is replaced only when the query succeeds. A boundary with
            ' no match leaves it empty.
            Me.Clear()
            'Loops through the records returned.
            While oReader.Read()

                oMail = New CMail()
                oMail.GetValuesFromRS(oReader)
                AddToCollection(oMail)

            End While

            oReader.Close()

        Catch ex As Exception

            Throw New Exception("CMails LoadMailsWithCriteria: " & ex.Message)

        Finally
            oReader = Nothing
            oCommand = Nothing

        End Try

    End Function

    '********************************************************************************
    'Description:  The Move2Folder procedure moves a record to its folder
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Function Move2Folder(ByRef oMSG As CMail) As Long

        Dim oCommand As CAMFADO.Command

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text.
            'Updates the folder of the record in the MailMessages table.
            oCommand.CommandText = "UPDATE MailMessages SET " & _
                "MSG_FolderID=? " & _
                "WHERE MSG_ID=?"

            ' This writes one column without a transaction, so it commits as soon as the statement
            ' runs. The caller sets oMSG.FolderID to the target folder before calling.
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = oMSG.FolderID
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.ID

            oCommand.ExecuteNonQuery()

        Catch ex As Exception

            Throw New Exception("CMails Move2Folder: " & ex.Message)

        Finally
        End Try

    End Function

    '********************************************************************************
    'Description:  The ChangeScheduleStatus procedure updates the schedule
    '              status of a record
    'Parameters :
    'Returns    :
    '********************************************************************************
    Public Function ChangeScheduleStatus(ByRef oMSG As CMail) As Long

        Dim oCommand As CAMFADO.Command

        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        Try

            'Makes sure the user is logged on as a
            'Database Admin or Schedule Admin.
            If m_Session.IsDataViewer Then

                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function

            End If

            'Connects to the database.
            oCommand.Connection = m_Session.Connect2Database()

            'Creates and sets the command text.
            'Updates the schedule status of the record in the MailMessages table.
            oCommand.CommandText = "UPDATE MailMessages SET " & _
                "MSG_ScheduleStatus=? " & _
                "WHERE MSG_ID=?"

            ' Only MSG_ScheduleStatus of oMSG.ID is written, from the value already set on oMSG.
            ' No transaction is used, and the function returns 0.
            oCommand.Parameters.Add("ScheduleStatus", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = oMSG.ScheduleStatus
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG.ID

            oCommand.ExecuteNonQuery()

        Catch ex As Exception

            Throw New Exception("CMails ChangeScheduleStatus: " & ex.Message)

        Finally
        End Try

    End Function

End Class
