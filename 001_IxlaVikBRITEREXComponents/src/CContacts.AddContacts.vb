' Inserts one contact row, reads back its generated key, then adds yearly recurring anniversary
' and birthday events linked to that key, all after a transaction is begun on one connection. The
' order matters: the INSERT must run before the identity lookup, and the key must be known before
' any event is built, because each event copies it as LinkID. A missing protected event folder
' rolls back and returns False. Any exception rolls back and is rethrown with a method prefix.
' System.IO supplies the MemoryStream used to build empty photo values.
Imports System.IO
Partial Public Class CContacts
	Inherits CAMFCollection

	''' <summary>
	''' Inserts the contact and its birthday and anniversary events in one transaction, then sets
	''' oContact.ID to the new key. Returns True after commit, or False when the user is read-only or
	''' the protected event folder that a date needs is missing; any other failure is rethrown.
	''' </summary>
	Public Function AddContacts(ByVal oContact As CContact) As Boolean
		' Declared outside the Try so the Catch block can still roll it back.
		Dim oTrans As Object = Nothing
		Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
		Dim oRecurrences As CRecurrences = New CRecurrences(m_Session)
		Dim oNotifications As CNotifications = New CNotifications(m_Session)

		Try
			' The connection is an untyped Object, so BeginTransaction, CreateCommand and the
			' rollback and commit calls below are late-bound.
			Dim oConnection As Object = m_Session.Connect2Database
			oTrans = oConnection.BeginTransaction

			' Command, connection and transaction are tied together so the INSERT and the later
			' SELECT @@IDENTITY both run inside oTrans on the same connection, which the identity
			' lookup depends on.
			oCommand.InnerCommand = oConnection.CreateCommand
			oCommand.Connection = oConnection
			oCommand.Transaction = oTrans

			' Read-only sessions see a message box and leave before any SQL runs, never reaching a
			' Return, so the function yields its default value False.
			If m_Session.IsDataViewer Then
				MsgBox("You don't have rights to insert/edit data", _
				  MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "BRITEREX Daily Planner and PIM")
				Exit Function
			End If

			' Create the INSERT SQL statement...
			Dim sSQL As String = "INSERT INTO Contacts (CNT_FolderID,CNT_CategoryID," & _
			  "CNT_LastName,CNT_FirstName,CNT_MI,CNT_Suffix,CNT_Dear,CNT_Address,CNT_City," & _
			  "CNT_State,CNT_Country,CNT_PostalCode,CNT_Region,CNT_Phone,CNT_MobilePhone," & _
			  "CNT_Email,CNT_URL,CNT_JobTitle,CNT_BirthDate,CNT_Anniversary,CNT_Company," & _
			  "CNT_WorkAddress,CNT_WorkCity,CNT_WorkState,CNT_WorkCountry,CNT_WorkPostalCode," & _
			  "CNT_WorkRegion,CNT_WorkPhone,CNT_WorkExtension,CNT_WorkFax,CNT_WorkEmail," & _
			  "CNT_WorkURL,CNT_WorkDepartment,CNT_WorkOffice,CNT_Profession,CNT_AssistantName," & _
			  "CNT_LastMeetingDate,CNT_ReferredBy,CNT_Notes,CNT_CustomField1,CNT_CustomField2," & _
			  "CNT_DateLastUpdate,CNT_DefaultPhone,CNT_Image1,CNT_Image2,CNT_ColorCodingID) " & _
			  "VALUES (?,?,?,?,?,?,?,?,?,?," & _
			  "?,?,?,?,?,?,?,?,?,?," & _
			  "?,?,?,?,?,?,?,?,?,?," & _
			  "?,?,?,?,?,?,?,?,?,?," & _
			  "?,?,?,?,?,?)"

			' Set the command text, in this case, sSQL contains our SQL Expression to be evaluated...
			oCommand.CommandText = sSQL

			' Clear command parameters...
			oCommand.Parameters.Clear()

			' Add parameters one by one
			oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = _
			  oContact.FolderID
			' The values bind to the ? placeholders by position, not by the names given here, so
			' the Add order must match the 46-column list exactly; adding or moving a column means
			' moving its Add to the same place.
			oCommand.Parameters.Add("CategoryID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = _
			  oContact.CategoryID
			oCommand.Parameters.Add("LastName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.LastName
			oCommand.Parameters.Add("FirstName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.FirstName
			oCommand.Parameters.Add("MI", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.MI
			oCommand.Parameters.Add("Suffix", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Suffix
			oCommand.Parameters.Add("Dear", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Dear
			oCommand.Parameters.Add("Address", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Address
			oCommand.Parameters.Add("City", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.City
			oCommand.Parameters.Add("State", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.State
			oCommand.Parameters.Add("Country", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Country
			oCommand.Parameters.Add("PostalCode", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.PostalCode
			oCommand.Parameters.Add("Region", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Region
			oCommand.Parameters.Add("Phone", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Phone
			oCommand.Parameters.Add("MobilePhone", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.MobilePhone
			oCommand.Parameters.Add("Email", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Email
			oCommand.Parameters.Add("URL", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.URL
			oCommand.Parameters.Add("JobTitle", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.JobTitle
			' Dates are stored as given, including 12/30/1899, which the event code further down
			' treats as "no date".
			oCommand.Parameters.Add("BirthDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = _
			  oContact.BirthDate
			oCommand.Parameters.Add("Anniversary", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = _
			  oContact.Anniversary
			oCommand.Parameters.Add("Company", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Company
			oCommand.Parameters.Add("WorkAddress", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkAddress
			oCommand.Parameters.Add("WorkCity", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkCity
			oCommand.Parameters.Add("WorkState", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkState
			oCommand.Parameters.Add("WorkCountry", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkCountry
			oCommand.Parameters.Add("WorkPostalCode", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkPostalCode
			oCommand.Parameters.Add("WorkRegion", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkRegion
			oCommand.Parameters.Add("WorkPhone", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkPhone
			oCommand.Parameters.Add("WorkExtension", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkExtension
			oCommand.Parameters.Add("WorkFax", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkFax
			oCommand.Parameters.Add("WorkEmail", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkEmail
			oCommand.Parameters.Add("WorkURL", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkURL
			oCommand.Parameters.Add("WorkDepartment", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkDepartment
			oCommand.Parameters.Add("WorkOffice", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.WorkOffice
			oCommand.Parameters.Add("Profession", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.Profession
			oCommand.Parameters.Add("AssistantName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.AssistantName
			oCommand.Parameters.Add("LastMeetingDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = _
			  oContact.LastmeetingDate
			oCommand.Parameters.Add("ReferredBy", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = _
			  oContact.ReferredBy
			oCommand.Parameters.Add("Notes", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = _
			  oContact.Notes
			oCommand.Parameters.Add("CustomField1", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = _
			  oContact.CustomField1
			oCommand.Parameters.Add("CustomField2", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = _
			  oContact.CustomField2
			' The stored update stamp is the current time, not a value taken from oContact.
			oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = _
			  Now
			oCommand.Parameters.Add("DefaultPhone", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = _
			  oContact.DefaultPhoneNo

			' A missing photo becomes a zero-length byte array: a new MemoryStream has Length 0,
			' so Buffer gets upper bound -1 (no elements) and Read copies nothing, and the column
			' receives an empty binary value instead of Nothing.
			If oContact.Photo1 Is Nothing Then
				Dim oMemStream As MemoryStream = New MemoryStream
				Dim Buffer(oMemStream.Length - 1) As Byte

				oMemStream.Read(Buffer, 0, Buffer.Length)
				oCommand.Parameters.Add("Photo1", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = _
				  Buffer
			Else
				oCommand.Parameters.Add("Photo1", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = _
				  oContact.Photo1
			End If
			' Same empty-array substitution as for the first photo.
			If oContact.Photo2 Is Nothing Then
				Dim oMemStream As MemoryStream = New MemoryStream
				Dim Buffer(oMemStream.Length - 1) As Byte

				oMemStream.Read(Buffer, 0, Buffer.Length)
				oCommand.Parameters.Add("Photo2", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = _
				  Buffer
			Else
				oCommand.Parameters.Add("Photo2", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = _
				  oContact.Photo2
			End If
			oCommand.Parameters.Add("ColorCoding", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = _
			  oContact.ColorCodingID

			' Execute SQL statement against connection object...
			oCommand.ExecuteNonQuery()

			' Cleared so the parameterless SELECT does not carry the 46 INSERT values.
			oCommand.Parameters.Clear()
			' @@IDENTITY gives the last identity value generated on this connection, here the key
			' of the Contacts row just inserted.
			oCommand.CommandText = "SELECT @@IDENTITY"
			Dim lID As Long = oCommand.ExecuteScalar
			' Must be set before the events are built, since each event's LinkID is copied from
			' it.
			oContact.ID = lID

			' One CEvent instance serves both events; the birthday block assigns every field that
			' the anniversary block assigns, so no value carries over from the first event into
			' the second.
			Dim oEvent As CEvent = New CEvent
			Dim oEvents As CEvents = New CEvents(m_Session)
			Dim oFolders As CFolders = New CFolders(m_Session)

			' 12/30/1899 is the zero value of the Date type and marks an anniversary that was not
			' entered; only other dates create an event.
			If oContact.Anniversary <> #12/30/1899# Then
				oEvent.LinkID = oContact.ID
				oEvent.EType = "A"
				' Example: FirstName "Ann", MI "B", LastName "Lee" gives "Ann B Lee's
				' Anniversary"; with an empty MI it gives "Ann Lee's Anniversary". When both name
				' parts are empty, the company name is used instead.
				If oContact.FirstName <> "" Or oContact.LastName <> "" Then
					oEvent.EventText = oContact.FirstName & _
					  IIf(oContact.MI <> "", " ", "") & _
					  oContact.MI & " " & oContact.LastName & "'s Anniversary"
				Else
					oEvent.EventText = oContact.Company & "'s Anniversary"
				End If
				' The event goes into the protected folder named Anniversaries. A result of zero
				' or less means no such folder, and the transaction, including the new contact
				' row, is rolled back and False is returned.
				oEvent.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Anniversaries'")
				If oEvent.FolderID <= 0 Then
					oTrans.Rollback()
					Return False
				End If
				oEvent.Reminder = 0
				' Formatting as a short date and converting back drops the time of day, so
				' 6/15/1990 2:30 PM becomes 6/15/1990 at midnight; the event starts and ends on
				' that day.
				oEvent.StartDate = CDate(Format(oContact.Anniversary, "Short Date"))
				oEvent.EndDate = oEvent.StartDate
				oEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
				oEvent.Recurrence.SubType = 0
				' The yearly rule is keyed by a zero-based month and the day of month: June 15
				' gives Options1 = 5 and Options2 = 15. OccurencesNo is 0 and the end date is the
				' zero date.
				oEvent.Recurrence.Options1 = Month(oContact.Anniversary) - 1
				oEvent.Recurrence.Options2 = oContact.Anniversary.Day
				oEvent.Recurrence.OccurencesNo = 0
				oEvent.Recurrence.EndDate = #12/30/1899#
				oEvents.Add(oEvent)
			End If

			' Mirrors the anniversary block with type "B", the protected Birthdays folder and
			' BirthDate. It runs second, so when the Birthdays folder is missing, False is
			' returned after any anniversary event's Add has already run.
			If oContact.BirthDate <> #12/30/1899# Then
				oEvent.LinkID = oContact.ID
				oEvent.EType = "B"
				If oContact.FirstName <> "" Or oContact.LastName <> "" Then
					oEvent.EventText = oContact.FirstName & _
					  IIf(oContact.MI <> "", " ", "") & _
					  oContact.MI & " " & oContact.LastName & "'s Birthday"
				Else
					oEvent.EventText = oContact.Company & "'s Birthday"
				End If
				oEvent.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Birthdays'")
				If oEvent.FolderID <= 0 Then
					oTrans.Rollback()
					Return False
				End If
				oEvent.Reminder = 0
				oEvent.StartDate = CDate(Format(oContact.BirthDate, "Short Date"))
				oEvent.EndDate = oEvent.StartDate
				oEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
				oEvent.Recurrence.SubType = 0
				oEvent.Recurrence.Options1 = Month(oContact.BirthDate) - 1
				oEvent.Recurrence.Options2 = oContact.BirthDate.Day
				oEvent.Recurrence.OccurencesNo = 0
				oEvent.Recurrence.EndDate = #12/30/1899#
				oEvents.Add(oEvent)
			End If
			' Commit happens only after both optional events. The in-memory contact then gets a
			' fresh update time and its flags are reset before True is returned.
			oTrans.Commit()
			oContact.DateLastUpdate = Now
			oContact.ResetFlags()
			Return True
		Catch e As Exception
			AddContacts = False
			oTrans.Rollback()
			Throw New Exception("CContact AddContacts: " & e.Message)
		Finally
			' Runs on every exit path, including the early returns and the rethrow, dropping the
			' command reference.
			oCommand = Nothing
		End Try
	End Function

End Class
