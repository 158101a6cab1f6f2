Option Explicit On 
Imports System.Data.OleDb

Public Class CMailAttachments
  Inherits CAMFCollection
	' object reference for current session
	Private m_Session As CSession

	''' <summary>
	''' Blocked so that every instance holds a connected session.
	''' </summary>
	Public Sub New()
		Throw New Exception("CMailAttachments New: Invalid constructor call - use Session object ")
	End Sub
	Public Sub New(ByRef oSession As CSession)
		Try
			' store object reference for current session
			m_Session = oSession

			' check if user is connected
			If Not m_Session.IsUserConnected Then
				Throw New Exception("CMailAttachments New: User is not connected")
			End If
		Catch ex As Exception
			' Every failure, including the not-connected check, is rethrown as a plain Exception
			' keeping only the message behind this prefix.
			Throw New Exception("CMailAttachments New: " & ex.Message)
		End Try
	End Sub
  Public Function Load(ByVal oMATC As Long) As IxlaVik.BRITEREXComponents.CMailAttachment
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
    Dim oRS As Object

    Try
      Load = Nothing

      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "SELECT * FROM MailAttachments WHERE MATC_ID=?"
      oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oMATC
      oRS = oCmd.ExecuteReader

      ' Only the first matching row is used; with no match the function returns Nothing.
      If oRS.Read() Then
		Load = New CMailAttachment()
        Load.GetValuesFromRS(oRS)
      End If
      oRS.Close()

    Catch ex As Exception
      Load = Nothing
      Throw New Exception("CMailAttachments Load: " & ex.Message)
    Finally
      oRS = Nothing
      oCmd = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Returns the new MATC_ID and also sets it on oMATC.
  ''' </summary>
  Public Function Add(ByRef oMATC As CMailAttachment) As Long
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)

    Try
      ' A read-only user gets a message box and the function returns 0 without touching the
      ' database; no exception is raised.
      If m_Session.IsDataViewer = True Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "INSERT INTO MailAttachments (MSG_ID, MATC_FileName, MATC_Content_Type, MATC_Content) VALUES (?,?,?,?)"
      ' The ? placeholders are positional, so parameters must be added in the same order as the
      ' columns in the SQL.
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oMATC.MSG_ID
      oCmd.Parameters.Add("FileName", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oMATC.FileName
      oCmd.Parameters.Add("Content_Type", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oMATC.Content_Type
	  oCmd.Parameters.Add("Content", oCmd.GetAdoType(AMFADOType.briterexBinary)).Value = oMATC.Content
      oCmd.ExecuteNonQuery()

      'Get the record's PK to the class
      oCmd.Parameters.Clear()
      ' @@IDENTITY is read on the same connection right after the insert, with the insert
      ' parameters cleared first; any other insert on this connection in between would change the
      ' key returned here.
      oCmd.CommandText = "SELECT @@IDENTITY"
      Add = CLng(oCmd.ExecuteScalar())
      ' The new key is stored on the caller's object before its change flags are reset.
      oMATC.ID = Add

      'Set flags...
      oMATC.ResetFlags()

    Catch ex As Exception
      Add = 0
      Throw New Exception("CMailAttachments Add: " & ex.Message)
    Finally
      oCmd = Nothing
    End Try
  End Function

  Public Function Delete(ByVal MATCID As Long) As Boolean
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)

    Try
      ' A read-only user sees a message box and gets False back, so False does not by itself mean
      ' a database error; those are rethrown.
      If m_Session.IsDataViewer = True Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "DELETE FROM MailAttachments WHERE MATC_ID=?"
      oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = MATCID
      oCmd.ExecuteNonQuery()

      Delete = True

    Catch ex As Exception
      Delete = False
      Throw New Exception("CMailAttachments Delete: " & ex.Message)
    Finally
      oCmd = Nothing
    End Try
  End Function

  Public Function DeleteAllForMail(ByVal MailID As Long) As Boolean
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)

    Try
      ' Unlike the other delete methods, a read-only user gets an exception carrying the eReadOnly
      ' code, which the catch below wraps with the method prefix a second time.
      If m_Session.IsDataViewer = True Then Throw New Exception("CMailAttachments DeleteAllForMail: " & basGlobal.ERR_INSUFICIENT_RIGHTS & " : You don't have rights to insert/edit data")

      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "DELETE FROM MailAttachments WHERE MSG_ID=?"
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = MailID
      oCmd.ExecuteNonQuery()

      DeleteAllForMail = True

    Catch ex As Exception
      DeleteAllForMail = False
      Throw New Exception("CMailAttachments DeleteAllForMail: " & ex.Message)
    Finally
      oCmd = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Removes attachments of message ID other than those listed in strAtt, attachment IDs separated
  ''' by commas such as "5,7", each bound as its own number inside IN.
  ''' </summary>
  Public Function DeleteOldAttachments(ByVal ID As Long, ByVal strAtt As String) As Boolean
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
    Dim strIDs() As String = Split(strAtt, ",")
    Dim i As Integer

    Try
      ' A read-only user gets a message box and False; nothing is deleted.
      If m_Session.IsDataViewer = True Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "DELETE FROM MailAttachments WHERE MSG_ID = ? AND NOT MATC_ID IN (?" & Replace(Space(UBound(strIDs)), " ", ",?") & ")"
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = ID
      For i = 0 To UBound(strIDs)
        oCmd.Parameters.Add("MATC_ID" & i, oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = Val(strIDs(i))
      Next
      oCmd.ExecuteNonQuery()

      DeleteOldAttachments = True

    Catch ex As Exception
      DeleteOldAttachments = False
      Throw New Exception("CMailAttachments Delete: " & ex.Message)
    Finally
      oCmd = Nothing
    End Try
  End Function

	''' <summary>
	''' Removes the same rows as DeleteAllForMail, but a read-only user gets a message box and False
	''' instead of an exception.
	''' </summary>
	Public Function DeleteByMSGID(ByVal MSGID As Long) As Boolean
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)

    Try
      If m_Session.IsDataViewer = True Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "DELETE FROM MailAttachments WHERE MSG_ID=?"
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = MSGID
      oCmd.ExecuteNonQuery()

	  DeleteByMSGID = True

    Catch ex As Exception
	  DeleteByMSGID = False
      Throw New Exception("CMailAttachments DeleteByMSGID: " & ex.Message)
    Finally
	  oCmd = Nothing
    End Try
  End Function
  Public Function LoadMailAttachments4Folder(ByVal lngMSG_ID As Long) As CMailAttachment
    LoadMailAttachments4Folder = LoadMailAttachWithCriteria(lngMSG_ID)
  End Function

  Public Function LoadMailAttachWithCriteria(ByVal oMSG_ID As Long)
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
    Dim oRS As Object
    Dim oMATC As Object

    Try
      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "SELECT * FROM MailAttachments WHERE MSG_ID=?"
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG_ID
      oRS = oCmd.ExecuteReader

      'Empty the collection; reset flags
      Clear()

      ' The collection was cleared first, so a message with no attachments leaves it empty rather
      ' than holding earlier results.
      Do While oRS.Read()
        oMATC = New CMailAttachment()
        oMATC.GetValuesFromRS(oRS)
        AddToCollection(oMATC)
      Loop
      oRS.Close()
    Catch ex As Exception
      Throw New Exception("CMailAttachments LoadMailAttachWithCriteria: " & ex.Message)
    Finally
      oRS = Nothing
      oCmd = Nothing
    End Try
  End Function

  Public Function LoadMailAttWithCriteria(ByVal oMSG_ID As Long) As CMailAttachment
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
    Dim oRS As Object
    Dim oMATC As Object

    Try
      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "SELECT * FROM MailAttachments WHERE MSG_ID=?"
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG_ID
      oRS = oCmd.ExecuteReader

      'Empty the collection; reset flags
      Clear()

      ' Only the first attachment of the message is returned; the collection is still cleared but
      ' nothing is added to it.
      If oRS.Read() Then
        oMATC = New CMailAttachment()
        oMATC.GetValuesFromRS(oRS)
        LoadMailAttWithCriteria = CType(oMATC, CMailAttachment)
      End If
      oRS.Close()
    Catch ex As Exception
      LoadMailAttWithCriteria = Nothing
      Throw New Exception("CMailAttachments LoadMailAttWithCriteria: " & ex.Message)
    Finally
      oRS = Nothing
      oCmd = Nothing
    End Try
  End Function

  Public Function LoadMAttWithCriteria(ByVal oMSG_ID As Long) As CMailAttachment
    Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
    Dim oRS As Object
    Dim oMATC As Object

    Try
      ' use the connection to database from the session object
      oCmd.Connection = m_Session.Connect2Database

      'Mail attachment is identified
      oCmd.CommandText = "SELECT * FROM MailAttachments WHERE MSG_ID=?"
      oCmd.Parameters.Add("MSG_ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oMSG_ID
      oRS = oCmd.ExecuteReader

      'Empty the collection; reset flags
      Clear()

      ' The collection was cleared first, so it holds only the attachments of this message.
      Do While oRS.Read()
        oMATC = New CMailAttachment()
        oMATC.GetValuesFromRS(oRS)
        AddToCollection(oMATC)
      Loop

      oRS.Close()
    Catch ex As Exception
      LoadMAttWithCriteria = Nothing
      Throw New Exception("CMailAttachments LoadMAttWithCriteria: " & ex.Message)
    Finally
      oRS = Nothing
      oCmd = Nothing
    End Try
  End Function
End Class
