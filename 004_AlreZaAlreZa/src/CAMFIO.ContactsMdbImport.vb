Option Compare Text
#Region "IMPORTs"
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik
#End Region 'IMPORTs

Partial Public Class CAMFIO

#Region "MS ACCESS IO"
	'************************************************************************************************
	'DESCRIPTION: Handles contacts importing from an MS ACCESS database
	'PARAMETERS: ByRef BRITEREXFolder As CFolder - reference to the BRITEREX folder item
	'			 ByRef FileName As String - a passed variable to indicatethe MDB filename 
	'RETURNS:    [True] for success, [False] else
	'************************************************************************************************
	Private Function ImportContactsFromMDB(ByRef BRITEREXFolder As CFolder, ByRef FileName As String) As Boolean
		Dim sFileName As String
		sFileName = FileName
		' If we call the AMFADO dll from here we loose the effect
		' of its AdoMode property (it remaining SERVER all the time).
		Dim cmd As CAMFADO.Command
		cmd = New CAMFADO.Command(CAMFADO.ADOMODE.OleDb)
		Dim strMsg As String = ""
		Dim nTotal As Integer = 0
		Dim nFailed As Integer = 0
		Dim rs As Object
		Dim cn As CAMFADO.Connection
		Try
			cn = New CAMFADO.Connection(CAMFADO.ADOMODE.OleDb, False)
			Dim strConnection As String = ""
			' The Jet 4.0 OLE DB provider opens the .mdb file. The file name is inserted into the
			' string as given.
			strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sFileName & ""
			cn.InnerConnection.ConnectionString = strConnection
			cn.InnerConnection.Open()
			cmd.Connection = cn.InnerConnection
			cmd.CommandText = "SELECT * FROM Contacts"
			rs = cmd.ExecuteReader()
			basUtils.Clear()
			With rs
				While .Read
					Dim oContact As CContact
					oContact = New CContact
					' Folder and category IDs are copied as stored in the file record.
					oContact.FolderID = rs("CNT_FolderID")
					oContact.CategoryID = rs("CNT_CategoryID")
					'Data assignment
					oContact.LastName = rs("CNT_LastName")
					oContact.FirstName = rs("CNT_FirstName")
					oContact.MI = rs("CNT_MI")
					oContact.Suffix = rs("CNT_Suffix")
					oContact.Dear = rs("CNT_Dear")

					oContact.Address = rs("CNT_Address")
					oContact.City = rs("CNT_City")
					oContact.State = rs("CNT_State")
					oContact.Country = rs("CNT_Country")
					oContact.PostalCode = rs("CNT_PostalCode")
					oContact.Region = rs("CNT_Region")
					oContact.Phone = rs("CNT_Phone")
					oContact.MobilePhone = rs("CNT_MobilePhone")
					oContact.Email = rs("CNT_Email")
					oContact.URL = rs("CNT_URL")
					oContact.JobTitle = rs("CNT_JobTitle")
					oContact.BirthDate = rs("CNT_BirthDate")
					oContact.Anniversary = rs("CNT_Anniversary")
					oContact.Company = rs("CNT_Company")
					oContact.WorkAddress = rs("CNT_WorkAddress")
					oContact.WorkCity = rs("CNT_WorkCity")
					oContact.WorkState = rs("CNT_WorkState")
					oContact.WorkCountry = rs("CNT_WorkCountry")
					oContact.WorkPostalCode = rs("CNT_WorkPostalCode")
					oContact.WorkRegion = rs("CNT_WorkRegion")
					oContact.WorkPhone = rs("CNT_WorkPhone")
					oContact.WorkExtension = rs("CNT_WorkExtension")
					oContact.WorkFax = rs("CNT_WorkFax")
					oContact.WorkEmail = rs("CNT_WorkEmail")
					oContact.WorkURL = rs("CNT_WorkURL")
					oContact.WorkDepartment = rs("CNT_WorkDepartment")
					oContact.WorkOffice = rs("CNT_WorkOffice")
					oContact.Profession = rs("CNT_Profession")
					oContact.AssistantName = rs("CNT_AssistantName")
					oContact.LastmeetingDate = rs("CNT_LastMeetingDate")
					oContact.ReferredBy = rs("CNT_ReferredBy")
					oContact.Notes = rs("CNT_Notes")
					oContact.CustomField1 = rs("CNT_CustomField1")
					oContact.CustomField2 = rs("CNT_CustomField2")
					oContact.DateLastUpdate = rs("CNT_DateLastUpdate")
					oContact.DefaultPhoneNo = rs("CNT_DefaultPhone")
					' A BRITEREX database leaves these null: a photo removed by an update, and the
					' contact list, which adding a contact does not write.
					oContact.Photo1 = IIf(IsDBNull(rs("CNT_Image1")), Nothing, rs("CNT_Image1"))
					oContact.Photo2 = IIf(IsDBNull(rs("CNT_Image2")), Nothing, rs("CNT_Image2"))
					oContact.ContactListID = IIf(IsDBNull(rs("CNT_ContactListID")), 0, rs("CNT_ContactListID"))
					oContact.ColorCodingID = rs("CNT_ColorCodingID")

					Dim contacts As CContacts
					contacts = New CContacts(m_Session)

					' A False result is only counted, and the loop goes on. An exception here, or
					' a missing column above, ends the whole import in the Catch.
					If contacts.AddContacts(oContact) = False Then
						nFailed += 1
					End If

					' Every record read is counted, whether or not it saved, so successes are
					' nTotal minus nFailed. For example, 10 records with 2 failed saves report
					' "imported 10 items" and "Errors on importing 2 items".
					nTotal += 1

				End While
			End With
			' Close the recordset!
			rs.Close()
			ImportContactsFromMDB = True
		Catch ee As Exception
			ImportContactsFromMDB = False
			' Only the caught error's message is carried on, prefixed with the class and method
			' name.
			Throw New Exception("CAMFIO ImportContactsFromMDB: " & ee.message)
		Finally
			If Not rs Is Nothing Then rs.Close()
			If Not cn Is Nothing Then cn.InnerConnection.Close()
			rs = Nothing
			cmd = Nothing
			' This runs on failure too, so the message shows the counts reached before the error,
			' and it appears before the caller receives the rethrown exception.
			strMsg = "Successfully imported " & nTotal & " items. Errors on importing " & nFailed & " items."
			MsgBox(strMsg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try
	End Function
#End Region 'MS ACCESS IO

End Class
