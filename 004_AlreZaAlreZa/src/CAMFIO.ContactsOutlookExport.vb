' Exports a BRITEREX contact collection either into the default Outlook Contacts folder or into an
' XML file, and shows a message box with the exported count. The Outlook export opens Outlook
' through COM and, for each contact, follows one of three modes: always add, overwrite a match, or
' add only when no match exists. A match means equal first, last and middle name and company.
' Option Compare Text makes those string comparisons case-insensitive. The XML export builds one
' Contacts element holding a Contact element per contact in memory, then saves it to the file in
' one step.
Option Compare Text
Option Explicit On 

Imports System
Imports System.IO
Imports System.Data.OleDb
Imports System.Xml
Imports System.Windows.Forms
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.BRITEREXComponents.clsUtilities
Imports IxlaVik.BRITEREXComponents.clsEncryption
Imports IxlaVik.BRITEREXComponents.clsAPIConstants
Imports IxlaVik.BRITEREXComponents.CAMFDAL
Imports IxlaVik.BRITEREXComponents.CReminder
Imports IxlaVik.BRITEREXComponents.CAppointment
Imports IxlaVik.BRITEREXComponents.CTask
Imports IxlaVik.BRITEREXComponents.CNote
Imports IxlaVik.BRITEREXComponents.CContact
Imports IxlaVik.BRITEREXComponents.CContacts
Imports IxlaVik.BRITEREXComponents.CCalendar
Imports IxlaVik.BRITEREXComponents.CGlobalVariables
Imports IxlaVik.BRITEREXComponents.CAMFData

Imports Outlook
Partial Public Class CAMFIO

#Region "CAMFIO - EXPORT"

#Region "Contacts"

''' <summary>
''' Exports contact information into Outlook Contact items
''' </summary>
''' <param name="oContacts">Collection of contacts to add to Outlook
''' </param>
''' <param name="Mode">Mode used to add to Outlook</param>
Private Function ExportContacts2Outlook(ByRef oContacts As CContacts, ByVal Mode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean

	' Walks the contacts once and returns True when all were written. On any error it rethrows
	' with the method name prefixed, and in both cases the Finally block shows how many contacts
	' were processed. oOLContactItem is shared by all three modes and by the save after the Select
	' block, so each branch must leave it pointing at the item to save.
	Dim oOLContactItem As Outlook.ContactItem
	Dim oContact As CContact
	Dim msgExport As String = ""

	' intFolder and intMsg are loop counters for the two matching scans; Long covers Items.Count.
	Dim intFolder, intMsg As Long
	Dim intTotalItems As Integer = 0

	Dim intContactCount As Integer = 0
	Dim oContactFound As Boolean

	Dim oApp As Outlook.Application
	Dim oNS As Outlook.NameSpace
	Dim oFolder As Outlook.MAPIFolder
	Dim oItems As Outlook.Items

	Try

		' A new Application object attaches to Outlook through COM; if Outlook cannot be started,
		' control goes straight to the Catch block.
		oApp = New Outlook.Application()
		oNS = oApp.GetNamespace("MAPI")
		' Only the default Contacts folder is searched and written. Items in subfolders are never
		' matched.
		oFolder = oNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
		oItems = oFolder.Items

		' An empty collection leaves the loop at once, so the method returns True and reports 0
		' items.
		For Each oContact In oContacts

			Select Case Mode

				Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL

					' Every contact becomes a new Outlook item with no duplicate check. Exporting
					' the same list twice therefore gives two copies of each contact.
					oOLContactItem = oApp.CreateItem(Outlook.OlItemType.olContactItem)

					' Only these fields go to Outlook. Email, Suffix, Region and the work
					' fields are not copied, and the BRITEREX address goes into the Outlook home
					' address.
					With oContact
						oOLContactItem.Anniversary = IIf(.Anniversary <> #12/30/1899#, .Anniversary, #12/30/1899#)
						oOLContactItem.AssistantName = .AssistantName
						oOLContactItem.Birthday = IIf(.BirthDate <> #12/30/1899#, .BirthDate, #12/30/1899#)
						oOLContactItem.CompanyName = .Company
						oOLContactItem.FirstName = .FirstName
						oOLContactItem.HomeAddressStreet = .Address
						oOLContactItem.HomeAddressCity = .City
						oOLContactItem.HomeAddressState = .State
						oOLContactItem.HomeAddressCountry = .Country
						oOLContactItem.HomeAddressPostalCode = .PostalCode
						oOLContactItem.JobTitle = .JobTitle
						oOLContactItem.LastName = .LastName
						oOLContactItem.MiddleName = .MI
						oOLContactItem.MobileTelephoneNumber = .MobilePhone
						oOLContactItem.PersonalHomePage = .URL
						oOLContactItem.PrimaryTelephoneNumber = .Phone
						oOLContactItem.Profession = .Profession
						oOLContactItem.CompanyName = .Company
					End With

					oOLContactItem.Save()

			' In this mode BRITEREX values overwrite a matching Outlook contact's fields; a new
			' contact is created only when no match is found.
			Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_AMFOVEROUTLOOK

				' This flag must be reset for every contact. Otherwise a match from the previous
				' contact would keep the last scanned item and that item would be overwritten.
				oContactFound = False

				' Outlook collections are 1-based. The whole contacts folder is scanned once
				' per exported contact, so the cost grows with BRITEREX contacts times Outlook
				' contacts.
				For intFolder = 1 To oItems.Count

					' Items that are not ContactItem, such as distribution lists, are skipped.
					oOLContactItem = TryCast(oItems.Item(intFolder), Outlook.ContactItem)
					If oOLContactItem Is Nothing Then Continue For

					' And, not AndAlso, evaluates all four comparisons. Under Option Compare Text,
					' "john"/"SMITH" matches "John"/"Smith". VB string equality treats Nothing as
					' "", so an Outlook contact with no middle name matches a BRITEREX contact
					' whose MI is empty.
					If oOLContactItem.FirstName = oContact.FirstName _
							   And oOLContactItem.LastName = oContact.LastName _
						   And oOLContactItem.MiddleName = oContact.MI _
						   And oOLContactItem.CompanyName = oContact.Company _
						Then
						oContactFound = True
						' Only the first matching item in folder order is updated. Any later
						' duplicates in Outlook stay unchanged.
						Exit For
					End If

				Next

				' After a scan with no match, oOLContactItem still holds the last ContactItem
				' examined, or Nothing. It must be replaced with a fresh item here, or that
				' unrelated contact would be overwritten with this contact's data.
				If oContactFound = False Then

					oOLContactItem = CType(oApp.CreateItem(Outlook.OlItemType.olContactItem), Outlook.ContactItem)

				End If

				With oContact
					oOLContactItem.Anniversary = IIf(.Anniversary <> #12/30/1899#, .Anniversary, #12/30/1899#)
					oOLContactItem.AssistantName = .AssistantName
					oOLContactItem.Birthday = IIf(.BirthDate <> #12/30/1899#, .BirthDate, #12/30/1899#)
					oOLContactItem.CompanyName = .Company
					oOLContactItem.FirstName = .FirstName
					oOLContactItem.HomeAddressStreet = .Address
					oOLContactItem.HomeAddressCity = .City
					oOLContactItem.HomeAddressState = .State
					oOLContactItem.HomeAddressCountry = .Country
					oOLContactItem.HomeAddressPostalCode = .PostalCode
					oOLContactItem.JobTitle = .JobTitle
					oOLContactItem.LastName = .LastName
					oOLContactItem.MiddleName = .MI
					oOLContactItem.MobileTelephoneNumber = .MobilePhone
					oOLContactItem.PersonalHomePage = .URL
					oOLContactItem.PrimaryTelephoneNumber = .Phone
					oOLContactItem.Profession = .Profession
					oOLContactItem.CompanyName = .Company
				End With

				oOLContactItem.Save()

			Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_OUTLOOKOVERAMF

				oContactFound = False

				' This scan uses the same test as the overwrite mode, but a match only decides
				' whether to add. It never changes Outlook data.
				For intMsg = 1 To oItems.Count

					' Items that are not ContactItem, such as distribution lists, are skipped.
					oOLContactItem = TryCast(oItems.Item(intMsg), Outlook.ContactItem)
					If oOLContactItem Is Nothing Then Continue For
					If oOLContactItem.FirstName = oContact.FirstName _
							   And oOLContactItem.LastName = oContact.LastName _
						   And oOLContactItem.MiddleName = oContact.MI _
						   And oOLContactItem.CompanyName = oContact.Company _
						Then
						oContactFound = True
						Exit For
					End If

				Next

				' When a match is found, nothing is written, so Outlook's existing values win. A
				' contact is created only when no Outlook contact has the same four name and
				' company fields.
				If oContactFound = True Then
					GoTo SkipAdd
				Else

					oOLContactItem = CType(oApp.CreateItem(Outlook.OlItemType.olContactItem), Outlook.ContactItem)

					With oContact
						oOLContactItem.Anniversary = IIf(.Anniversary <> #12/30/1899#, .Anniversary, #12/30/1899#)
						oOLContactItem.AssistantName = .AssistantName
						oOLContactItem.Birthday = IIf(.BirthDate <> #12/30/1899#, .BirthDate, #12/30/1899#)
						oOLContactItem.CompanyName = .Company
						oOLContactItem.FirstName = .FirstName
						oOLContactItem.HomeAddressStreet = .Address
						oOLContactItem.HomeAddressCity = .City
						oOLContactItem.HomeAddressState = .State
						oOLContactItem.HomeAddressCountry = .Country
						oOLContactItem.HomeAddressPostalCode = .PostalCode
						oOLContactItem.JobTitle = .JobTitle
						oOLContactItem.LastName = .LastName
						oOLContactItem.MiddleName = .MI
						oOLContactItem.MobileTelephoneNumber = .MobilePhone
						oOLContactItem.PersonalHomePage = .URL
						oOLContactItem.PrimaryTelephoneNumber = .Phone
						oOLContactItem.Profession = .Profession
						oOLContactItem.CompanyName = .Company
					End With

					oOLContactItem.Save()

SkipAdd:

				End If

			End Select

			' This save runs for every contact whatever the mode, so in the Outlook-over-BRITEREX
			' mode a matched Outlook contact is saved again unchanged, and in the other modes
			' each item is saved twice.
			oOLContactItem.Save()

			' Every processed contact is counted, including those skipped because Outlook already
			' had them. In the Outlook-over-BRITEREX mode, the reported number is therefore not
			' the number of items created.
			intContactCount = intContactCount + 1
		Next

		' This point is reached only after every contact has been saved. A failure partway leaves
		' the earlier contacts already saved in Outlook.
		ExportContacts2Outlook = True

	Catch ex As Exception
		ExportContacts2Outlook = False
		' Only the inner exception's message is carried into the new exception, so callers see
		' text prefixed with the method name. The original exception type and stack trace are not
		' attached.
		Throw New Exception("CAMFIO ExportContacts2Outlook: " & ex.Message)
	Finally

		' Only the local references are cleared here. Outlook is not told to quit, so an instance
		' started by this method may keep running.
		oItems = Nothing
		oFolder = Nothing
		oNS = Nothing
		oApp = Nothing

		' The Finally block runs after the rethrow as well, so the message box also appears on
		' failure. In that case it shows the count reached before the error.
		msgExport = "Successfully exported " & intContactCount & " items."

		MsgBox(msgExport, vbExclamation, "BRITEREX Daily Planner and PIM")

	End Try

End Function

''' <summary>
''' Exports contact information into an XML file
''' </summary>
''' <param name="oContacts">Collection of contacts to save in XML file
''' </param>
''' <param name="FileName">Path and Name of the XML file</param>
Private Function ExportContacts2XML(ByRef oContacts As CContacts, ByRef FileName As String) As Boolean

	' Builds the whole document in memory, then writes it once. The file therefore only receives
	' XML content if every contact was converted without error. Returns True on success; otherwise
	' it rethrows with the method name prefixed, after showing the count message.
	Dim msgExport As String = ""
	Dim intContactCount As Integer = 0
	Dim intCount As Integer = 0
	Dim oContact As CContact
	Dim DataWriter As StreamWriter
	Dim XMLWriter As XmlTextWriter = Nothing

	Try

		' Both branches create the file, or truncate an existing one, and close it at once. An
		' invalid or unwritable path therefore fails here, before any XML is built. An existing
		' file is left empty if a later step throws.
		If System.IO.File.Exists(FileName) = False Then
			DataWriter = New StreamWriter(FileName)
		Else
			DataWriter = System.IO.File.CreateText(FileName)
		End If
		DataWriter.Close()

		Dim doc As XmlDocument = New XmlDocument
		' The resulting shape is <Contacts><Contact><Category>…</Category>…</Contact>…</Contacts>,
		' with the child elements in the fixed order written below.
		Dim root As XmlNode = doc.CreateNode(XmlNodeType.Element, "Contacts", "")

		Dim row As XmlElement
		Dim dataElement As XmlElement

		For Each oContact In oContacts

			' Every Contact gets the same full set of child elements. An empty field still
			' produces an empty element, so readers can rely on each element being present.
			row = doc.CreateNode(XmlNodeType.Element, "Contact", "")

			' Contact data 
			'CategoryID in database, but Category name in XML file						
			dataElement = doc.CreateNode(XmlNodeType.Element, "Category", "")
			dataElement.InnerText = GetCategoryNameByID(oContact.CategoryID)
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "LastName", "")
			' InnerText escapes markup characters, so a name such as "Smith & Co" is stored as
			' "Smith &amp; Co".
			dataElement.InnerText = oContact.LastName
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "FirstName", "")
			dataElement.InnerText = oContact.FirstName
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "MI", "")
			dataElement.InnerText = oContact.MI
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Suffix", "")
			dataElement.InnerText = oContact.Suffix
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Dear", "")
			dataElement.InnerText = oContact.Dear
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "BirthDate", "")
			' The format string drops the time of day, so only the year, month and day reach the
			' file. The same format is used for LastMeetingDate, Anniversary and DateLastUpdate.
			dataElement.InnerText = XmlConvert.ToString(oContact.BirthDate, "yyyy-MM-dd")
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Address", "")
			dataElement.InnerText = oContact.Address
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "City", "")
			dataElement.InnerText = oContact.City
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Region", "")
			dataElement.InnerText = oContact.Region
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "State", "")
			dataElement.InnerText = oContact.State
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "PostalCode", "")
			dataElement.InnerText = oContact.PostalCode
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Country", "")
			dataElement.InnerText = oContact.Country
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Phone", "")
			dataElement.InnerText = oContact.Phone
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "MobilePhone", "")
			dataElement.InnerText = oContact.MobilePhone
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Email", "")
			dataElement.InnerText = oContact.Email
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "URL", "")
			dataElement.InnerText = oContact.URL
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Company", "")
			dataElement.InnerText = oContact.Company
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkDepartment", "")
			dataElement.InnerText = oContact.WorkDepartment
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkOffice", "")
			dataElement.InnerText = oContact.WorkOffice
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "JobTitle", "")
			dataElement.InnerText = oContact.JobTitle
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Profession", "")
			dataElement.InnerText = oContact.Profession
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "AssistantName", "")
			dataElement.InnerText = oContact.AssistantName
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkAddress", "")
			dataElement.InnerText = oContact.WorkAddress
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkCity", "")
			dataElement.InnerText = oContact.WorkCity
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkRegion", "")
			dataElement.InnerText = oContact.WorkRegion
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkState", "")
			dataElement.InnerText = oContact.WorkState
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkPostalCode", "")
			dataElement.InnerText = oContact.WorkPostalCode
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkCountry", "")
			dataElement.InnerText = oContact.WorkCountry
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkPhone", "")
			dataElement.InnerText = oContact.WorkPhone
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkExtension", "")
			dataElement.InnerText = oContact.WorkExtension
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkEmail", "")
			dataElement.InnerText = oContact.WorkEmail
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkFax", "")
			dataElement.InnerText = oContact.WorkFax
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "WorkURL", "")
			dataElement.InnerText = oContact.WorkURL
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "LastMeetingDate", "")
			dataElement.InnerText = XmlConvert.ToString(oContact.LastmeetingDate, "yyyy-MM-dd")
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "ReferredBy", "")
			dataElement.InnerText = oContact.ReferredBy
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Notes", "")
			dataElement.InnerText = oContact.Notes
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "Anniversary", "")
			dataElement.InnerText = XmlConvert.ToString(oContact.Anniversary, "yyyy-MM-dd")
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "CustomField1", "")
			dataElement.InnerText = oContact.CustomField1
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "CustomField2", "")
			dataElement.InnerText = oContact.CustomField2
			row.AppendChild(dataElement)

			dataElement = doc.CreateNode(XmlNodeType.Element, "DateLastUpdate", "")
			dataElement.InnerText = XmlConvert.ToString(oContact.DateLastUpdate, "yyyy-MM-dd")
			row.AppendChild(dataElement)

			' A row is attached to root only after all its fields are filled. An exception inside
			' a contact's fields therefore never adds a partial Contact.
			root.AppendChild(row)

			intContactCount = intContactCount + 1

		Next

		' The root element is attached after the loop. With no contacts, the file contains only an
		' empty Contacts element.
		doc.AppendChild(root)
		' With PreserveWhitespace set to True, XmlDocument.Save does not add indentation. The file
		' is written without line breaks between elements.
		doc.PreserveWhitespace = True
		' Save replaces whatever the earlier step left in the file with the complete document.
		doc.Save(FileName)

		ExportContacts2XML = True

	Catch ex As Exception
		ExportContacts2XML = False
		' Like the Outlook export, only the message text is kept, prefixed with the method name.
		Throw New Exception("CAMFIO ExportContacts2XML: " & ex.Message)
	Finally
		' This runs on both success and failure. After an error it reports the number of contacts
		' converted before the failure, although none of them were saved to the file.
		msgExport = "Successfully exported " & intContactCount & " items."

		MsgBox(msgExport, vbExclamation, "BRITEREX Daily Planner and PIM")
	End Try

End Function

#End Region


#End Region

#Region "CAMFIO - IMPORT"
#End Region

End Class
