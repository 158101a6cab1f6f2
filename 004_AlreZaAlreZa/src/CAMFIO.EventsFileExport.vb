' Exports a CEvents collection to a chosen file format: an Access database built from a template,
' a CSV file, an HTML table or a tab-separated text file. Every exporter first creates or empties
' the target file, then writes one record per event while counting them in iCountItems. Contact
' columns in the CSV, HTML and text exports are resolved through GetContactNameByID. Each exporter
' rethrows any error with its own name as a prefix. Its Finally block then shows the count
' message, whether the export finished or threw.
Option Compare Text
Option Explicit On 

Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports IxlaVik
Imports IxlaVik.BRITEREXComponents

Partial Public Class CAMFIO

#Region "Methods Export Events"
	''' <summary>
	''' Builds the .mdb by copying the template at FileSource over FileName. It recreates the Events
	''' table in that copy, then inserts one row per event through a single reused OleDb command. It
	''' returns True or rethrows.
	''' </summary>
	Private Function ExportEvents2MDB(ByRef oEvents As CEvents, ByRef FileName As String) As Boolean
		Dim sSource As String
		Dim sDestination As String
		Dim sSqlDDL As String

		'---------------------------------------------------------------------------------------
		' Create the Events table
		'---------------------------------------------------------------------------------------

		sSqlDDL = "CREATE TABLE [Events](" & _
		"[EVE_ID] int IDENTITY(1,1) NOT NULL," & _
		"[EVE_FolderID] int NOT NULL," & _
		"[EVE_ContactID] int NOT NULL" & _
		",[EVE_CategoryID] int NOT NULL" & _
		",[EVE_NotificationID] int NOT NULL" & _
		",[EVE_RecurrenceID] int NOT NULL" & _
		",[EVE_Text] memo NOT NULL" & _
		",[EVE_Location] text NOT NULL" & _
		",[EVE_StartDate] datetime NOT NULL" & _
		",[EVE_EndDate] datetime NOT NULL" & _
		",[EVE_Reminder] number NOT NULL" & _
		",[EVE_DateLastUpdate] datetime NOT NULL" & _
		",[EVE_Type] text NOT NULL" & _
		",[EVE_LinkID] number NOT NULL" & _
		",[EVE_ColorCodingID] number NOT NULL" & _
		", [EVE_ScheduleSendingDate] text, [EVE_ScheduleStatus] int" & _
		")"

        ' FileSource is the template database that is copied over the destination. The exported
        ' file therefore inherits whatever else the template contains.
        sSource = Me.FileSource

        sDestination = FileName

		Dim oCmd As IxlaVik.BRITEREXComponents.CAMFADO.Command = New IxlaVik.BRITEREXComponents.CAMFADO.Command(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb)
		Dim oConn As IxlaVik.BRITEREXComponents.CAMFADO.Connection
		Dim sMessage As String = ""
		Dim cEvent As IxlaVik.BRITEREXComponents.CEvent
		Dim iCountItems As Int32 = 0
		Dim bec As Int32 = 0

		Try


			' Create the access db if not exists
			Dim myFile As System.IO.StreamWriter
			' A StreamWriter opened on an existing path without append truncates it, and
			' CreateText makes a new empty file. The writer is closed at once, and the copy below
			' overwrites the result anyway.
			If System.IO.File.Exists(sDestination) Then
				myFile = New System.IO.StreamWriter(sDestination)
			Else
				myFile = System.IO.File.CreateText(sDestination)
			End If
			myFile.Close()

			' Copy the template database
			System.IO.File.Copy(sSource, sDestination, True)

			' Create tables
			oConn = New IxlaVik.BRITEREXComponents.CAMFADO.Connection(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb, False)
			Dim sConn As String = ""
			' The path is wrapped in double quotes so a Data Source containing spaces or
			' semicolons stays one value in the connection string.
			sConn = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Chr(34) & sDestination & Chr(34)
			oConn.InnerConnection.ConnectionString = sConn
			oConn.InnerConnection.Open()
			' The template may already hold an Events table. Dropping it first lets the CREATE
			' below succeed. The empty Catch ignores the error raised when no such table exists.
			Try
				oCmd.CommandText = "Drop table Events"
				oCmd.Connection = oConn.InnerConnection
				oCmd.ExecuteNonQuery()
			Catch ex As Exception
			End Try
			' EVE_ID is an IDENTITY column, so the INSERT below leaves it out and Jet numbers the
			' rows from 1.
			oCmd.CommandText = sSqlDDL
			oCmd.Connection = oConn.InnerConnection
			oCmd.ExecuteNonQuery()

			' Add events
			For Each cEvent In oEvents
				' OleDb binds the ? placeholders by position, so the sixteen Parameters.Add calls
				' must stay in the same order as this column list. The parameter names are not
				' used for matching.
				oCmd.CommandText = "INSERT INTO Events (EVE_FolderID, EVE_ContactID, EVE_CategoryID, EVE_NotificationID,EVE_RecurrenceID,EVE_Text,EVE_Location,EVE_StartDate,EVE_EndDate,EVE_Reminder,EVE_DateLastUpdate,EVE_Type, EVE_LinkID,EVE_ColorCodingID,EVE_ScheduleSendingDate,EVE_ScheduleStatus) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
				' The same command object serves every row, so the previous event's parameters are
				' cleared before the new ones are added.
				oCmd.Parameters.Clear()
				oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.FolderID
				oCmd.Parameters.Add("ContactID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.ContactID
				oCmd.Parameters.Add("CategoryID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.CategoryID
				oCmd.Parameters.Add("NotificationID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.NotificationID
				oCmd.Parameters.Add("RecurrenceID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.RecurrenceID
				oCmd.Parameters.Add("EventText", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexVarChar)).Value = cEvent.EventText
				oCmd.Parameters.Add("Location", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexVarChar)).Value = cEvent.Location
				oCmd.Parameters.Add("StartDate", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexDate)).Value = cEvent.StartDate
				oCmd.Parameters.Add("EndDate", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexDate)).Value = cEvent.EndDate
				oCmd.Parameters.Add("Reminder", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexInteger)).Value = cEvent.Reminder
				oCmd.Parameters.Add("DateLastUpdate", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexDate)).Value = cEvent.DateLastUpdate
				oCmd.Parameters.Add("Type", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexVarChar)).Value = cEvent.EType
				oCmd.Parameters.Add("LinkID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.LinkID
				oCmd.Parameters.Add("ColorCodingID", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.ColorCodingID
				' EVE_ScheduleSendingDate is a text column, so this value is sent as long varchar
				' rather than as a date.
				oCmd.Parameters.Add("ScheduleSendingDate", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexLongVarChar)).Value = cEvent.ScheduleSendingDate
				oCmd.Parameters.Add("ScheduleStatus", oCmd.GetAdoType(BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = cEvent.ScheduleStatus
				oCmd.ExecuteNonQuery()
				' The count only advances after a successful insert. If a row fails, the message
				' shows the number of rows already written.
				iCountItems += 1
			Next

			Return True
		Catch ex As Exception
			ExportEvents2MDB = False
			Throw New Exception("CAMFIO ExportEvents2MDB: " & ex.Message)
		Finally
			oCmd = Nothing
			' oConn remains Nothing if the copy or file creation failed before the connection was
			' built, so Close is only called on an existing connection.
			If Not oConn Is Nothing Then oConn.InnerConnection.Close()
			sMessage = "Successfully exported " & CStr(iCountItems) & " items."
			MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try
	End Function

	''' <summary>
	''' Writes a header line and one line per event using VB file-number I/O. WriteLine puts each
	''' string in double quotes and separates fields with commas.
	''' </summary>
	Private Function ExportEvents2CSV(ByRef oEvents As CEvents, ByRef FileName As String) As Boolean
		Dim file_no As Short

		Dim sMessage As String = ""
		Dim iCountItems As Int32 = 0
		Dim bec As Int32 = 0

		Try

			' Create the csv file if not exists
			Dim myFile As System.IO.StreamWriter
			' Creates the file if it is missing, or empties it if it exists. FileOpen in Output
			' mode below also truncates it before writing.
			If System.IO.File.Exists(FileName) Then
				myFile = New System.IO.StreamWriter(FileName)
			Else
				myFile = System.IO.File.CreateText(FileName)
			End If
			myFile.Close()

			' FreeFile returns a file number not currently in use. That number identifies the file
			' for the FileOpen, WriteLine and FileClose calls.
			file_no = FreeFile()

			FileOpen(file_no, FileName, OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)
			WriteLine(file_no, "Text", "Location", "Contact", "StartDate", "EndDate", "DateLastUpdate")

			Dim oEvent As IxlaVik.BRITEREXComponents.CEvent
			Dim sStartDate As String
			Dim sEndDate As String
			Dim sDateLastUpdate As String
			Dim sEventText As String
			For Each oEvent In oEvents
				With oEvent
					' The parts are not zero-padded, so month 3 and day 5 become "3-5" rather than
					' "03-05". Unlike the text export, no check is made for the zero OLE date
					' here.
					sStartDate = CStr(.StartDate.Year) & "-" & CStr(.StartDate.Month) & "-" & CStr(.StartDate.Day)
					sEndDate = CStr(.EndDate.Year) & "-" & CStr(.EndDate.Month) & "-" & CStr(.EndDate.Day)
					sDateLastUpdate = CStr(.DateLastUpdate.Year) & "-" & CStr(.DateLastUpdate.Month) & "-" & CStr(.DateLastUpdate.Day)
					sEventText = .EventText
					' The contact is written as a name looked up from ContactID, not as the
					' numeric ID stored on the event.
					WriteLine(file_no, sEventText, .Location, GetContactNameByID(.ContactID), sStartDate, sEndDate, sDateLastUpdate)
					iCountItems += 1
				End With
			Next

			FileClose(file_no)

			Return True
		Catch ex As Exception
			ExportEvents2CSV = False
			Throw New Exception("CAMFIO ExportEvents2CSV: " & ex.Message)
		Finally
			sMessage = "Successfully exported " & CStr(iCountItems) & " items."
			MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try
	End Function

	''' <summary>
	''' Writes an HTML table with one header row and one row per event. Text, location and contact
	''' name are HTML-encoded.
	''' </summary>
	Private Function ExportEvents2HTML(ByRef oEvents As CEvents, ByRef FileName As String) As Boolean
		Dim oFile As System.IO.StreamWriter
		Dim sMessage As String = ""
		Dim iCountItems As Int32 = 0
		Dim bec As Int32 = 0

		Try

			' Create the html file if not exists
			Dim myFile As System.IO.StreamWriter
			If System.IO.File.Exists(FileName) Then
				myFile = New System.IO.StreamWriter(FileName)
			Else
				myFile = System.IO.File.CreateText(FileName)
			End If
			' oFile and myFile refer to the same writer. Finally closes it through oFile, which
			' flushes everything written so far.
			oFile = myFile
			oFile.WriteLine("<html>")
			oFile.WriteLine("<head><title>Events</title></head>")
			oFile.WriteLine("<body>Events")

			oFile.WriteLine("<table width=100% border=1>")

			oFile.Write("<tr><td>Text</td>")
			oFile.Write("<td>Location</td>")
			oFile.Write("<td>Contact</td>")
			oFile.Write("<td>Start Date</td>")
			oFile.Write("<td>End Date</td>")
			oFile.Write("<td>Date Last Update</td>")
			oFile.WriteLine("</tr>")

			Dim oEvent As IxlaVik.BRITEREXComponents.CEvent
			For Each oEvent In oEvents
				With oEvent
					oFile.WriteLine("<tr>")

					oFile.Write("<td>" & Net.WebUtility.HtmlEncode(oEvent.EventText) & "</td>")
					oFile.Write("<td>" & Net.WebUtility.HtmlEncode(oEvent.Location) & "</td>")

					oFile.Write("<td>" & Net.WebUtility.HtmlEncode(GetContactNameByID(oEvent.ContactID)) & "</td>")
					' Date.FromOADate(0) marks an unset date, which is written as an empty cell.
					' Set dates use the "General Date" format of the current culture.
					oFile.Write("<td>" & CStr(IIf(oEvent.StartDate <> Date.FromOADate(0), Format(oEvent.StartDate, "General Date"), "")) & "</td>")
					oFile.Write("<td>" & CStr(IIf(oEvent.EndDate <> Date.FromOADate(0), Format(oEvent.EndDate, "General Date"), "")) & "</td>")
					oFile.Write("<td>" & CStr(IIf(oEvent.DateLastUpdate <> Date.FromOADate(0), Format(oEvent.DateLastUpdate, "General Date"), "")) & "</td>")

					oFile.WriteLine("</tr>")
					iCountItems += 1
				End With
			Next

			oFile.WriteLine("</table>")
			oFile.WriteLine("</body>")
			' The closing tag is written without a trailing newline.
			oFile.Write("</html>")
			Return True
		Catch ex As Exception
			ExportEvents2HTML = False
			Throw New Exception("CAMFIO ExportEvents2HTML: " & ex.Message)
		Finally
			oFile.Close()
			sMessage = "Successfully exported " & CStr(iCountItems) & " items."
			MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try
	End Function

	''' <summary>
	''' Writes a tab-separated header line and one line per event, with the contact name looked up
	''' from ContactID.
	''' </summary>
	Private Function ExportEvents2Text(ByRef oEvents As CEvents, ByRef FileName As String) As Boolean
		Dim oFile As System.IO.StreamWriter
		Dim sMessage As String = ""
		Dim iCountItems As Int32 = 0
		Dim bec As Int32 = 0

		Try

			' Create the text file if not exists
			Dim myFile As System.IO.StreamWriter
			If System.IO.File.Exists(FileName) Then
				myFile = New System.IO.StreamWriter(FileName)
			Else
				myFile = System.IO.File.CreateText(FileName)
			End If
			' oFile is the writer that Finally closes, so content is flushed to disk there.
			oFile = myFile
			oFile.WriteLine("Text" & vbTab & "Location" & vbTab & "Contact" & vbTab & "StartDate" & vbTab & "EndDate" & vbTab & "DateLastUpdate")

			Dim oEvent As IxlaVik.BRITEREXComponents.CEvent
			Dim sStartDate As String
			Dim sEndDate As String
			Dim sDateLastUpdate As String
			Dim sEventText As String
			For Each oEvent In oEvents
				With oEvent
					sEventText = .EventText
					' A zero OLE date means unset and is written as "0000-00-00". Set dates are
					' written unpadded, so month 3 and day 5 become "3-5".
					If .StartDate <> Date.FromOADate(0) Then
						sStartDate = CStr(.StartDate.Year) & "-" & CStr(.StartDate.Month) & "-" & CStr(.StartDate.Day)
					Else
						sStartDate = "0000-00-00"
					End If
					If .EndDate <> Date.FromOADate(0) Then
						sEndDate = CStr(.EndDate.Year) & "-" & CStr(.EndDate.Month) & "-" & CStr(.EndDate.Day)
					Else
						sEndDate = "0000-00-00"
					End If
					If .DateLastUpdate <> Date.FromOADate(0) Then
						sDateLastUpdate = CStr(.DateLastUpdate.Year) & "-" & CStr(.DateLastUpdate.Month) & "-" & CStr(.DateLastUpdate.Day)
					Else
						sDateLastUpdate = "0000-00-00"
					End If
					' Fields are joined with vbTab in the same order as the header line. Readers
					' can therefore split each line on tabs into six columns.
					oFile.WriteLine(sEventText & vbTab & .Location & vbTab & GetContactNameByID(.ContactID) & vbTab & sStartDate & vbTab & sEndDate & vbTab & sDateLastUpdate)
					iCountItems += 1
				End With
			Next

			Return True
		Catch ex As Exception
			ExportEvents2Text = False
			Throw New Exception("CAMFIO ExportEvents2Text: " & ex.Message)
		Finally
			oFile.Close()
			' The count reflects the lines written before the writer was closed, including when an
			' error stopped the loop early.
			sMessage = "Successfully exported " & CStr(iCountItems) & " items."
			MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try
	End Function

#End Region
End Class
