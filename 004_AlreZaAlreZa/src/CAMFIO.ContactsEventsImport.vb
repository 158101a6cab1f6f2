' Both routines import outside records into the application's own stores. One walks an Outlook
' contacts folder and all its subfolders recursively, cutting each field to a fixed length and
' adding it through CContacts. The other reads every row of the Events table in an Access database
' through an OleDb reader and adds each row as a CEvent. Each keeps a count of items seen and of
' items the store rejected, and shows that tally in a message box from its Finally block, so the
' box appears even when the error is rethrown.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.BRITEREXComponents.CAMFADO

Partial Public Class CAMFIO

#Region "Make new Folders and Insert data into its content as items"

    'Import contacts from Outlook folder to BRITEREX Folder
    Private Function ImportContactsFromOutlookFolder(ByRef BRITEREXFolder As CFolder, ByRef oContactsFolder As Outlook.MAPIFolder, ByVal udtMode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim vContactsData As Object
        Dim iCounter As Integer
        Dim Errors As Integer
        Dim Message As String
        Dim oContact As Outlook.ContactItem
        ' One CContact is created once, and its properties are assigned again for each Outlook
        ' item before it goes to AddContacts.
        Dim Contact As New CContact()
        Dim Contacts As New CContacts(m_Session)
        Dim contactEntry As Object
        Dim SubFolder As Outlook.MAPIFolder
        Dim ContactFolder As New CFolder
        Dim ContactFolders As New CFolders(m_Session)
        Dim contactTags As New CTags(m_Session)
        Message = ""

        iCounter = 0
        Errors = 0
        Try
            vContactsData = oContactsFolder.Items
            ' Each entry is late-bound as Object. Items that are not a ContactItem fail the
            ' TryCast and are skipped, and they are not counted.
            For Each contactEntry In vContactsData
                ' Keeps the UI responsive while a large folder is read.
                Application.DoEvents()
                oContact = Nothing
                oContact = TryCast(contactEntry, Outlook.ContactItem)
                If Not oContact Is Nothing Then
                    ' Contacts from every subfolder land in the same folder, GetMainFolderID(FT_CONTACTS).
                    Contact.FolderID = ContactFolders.GetMainFolderID(CFolder.FolderType.FT_CONTACTS)
                    ' Left cuts each Outlook value to the field's width. For example, a
                    ' 40-character last name keeps its first 32 characters.
                    Contact.LastName = Left(contactEntry.LastName, 32)
                    Contact.FirstName = Left(contactEntry.FirstName, 32)
                    Contact.MI = Left(contactEntry.MiddleName, 32)
                    Contact.Suffix = Left(contactEntry.Suffix, 4)
                    Contact.Dear = Left(contactEntry.Title, 8)
                    ' Dates go through CheckOutlookNullDate instead of being assigned directly.
                    Contact.BirthDate = CheckOutlookNullDate(contactEntry.Birthday)
                    Contact.Address = Left(contactEntry.HomeAddressStreet, 255)
                    Contact.City = Left(contactEntry.HomeAddressCity, 48)
                    Contact.PostalCode = Left(contactEntry.HomeAddressPostalCode, 20)
                    Contact.Country = Left(contactEntry.HomeAddressCountry, 128)
                    Contact.State = Left(contactEntry.HomeAddressState, 128)
                    Contact.Phone = Left(contactEntry.HomeTelephoneNumber, 16)
                    Contact.MobilePhone = Left(contactEntry.MobileTelephoneNumber, 16)
                    Contact.Email = Left(contactEntry.Email1Address, 64)
                    Contact.Company = Left(contactEntry.CompanyName, 64)
                    Contact.WorkDepartment = Left(contactEntry.Department, 32)
                    Contact.WorkOffice = Left(contactEntry.OfficeLocation, 32)
                    Contact.JobTitle = Left(contactEntry.JobTitle, 32)
                    Contact.Profession = Left(contactEntry.Profession, 32)
                    Contact.AssistantName = Left(contactEntry.AssistantName, 50)
                    Contact.WorkAddress = Left(contactEntry.BusinessAddressStreet, 255)
                    Contact.WorkCity = Left(contactEntry.BusinessAddressCity, 48)
                    Contact.WorkState = Left(contactEntry.BusinessAddressState, 128)
                    Contact.WorkPostalCode = Left(contactEntry.BusinessAddressPostalCode, 20)
                    Contact.WorkCountry = Left(contactEntry.BusinessAddressCountry, 128)
                    Contact.WorkPhone = Left(contactEntry.BusinessTelephoneNumber, 16)
                    Contact.WorkEmail = Left(contactEntry.Email2Address, 64)
                    Contact.WorkFax = Left(contactEntry.BusinessFaxNumber, 16)
                    Contact.WorkURL = Left(contactEntry.InternetFreeBusyAddress, 64)
                    Contact.ReferredBy = Left(contactEntry.ReferredBy, 32)
                    Contact.Notes = contactEntry.Body
                    Contact.Anniversary = CheckOutlookNullDate(contactEntry.Anniversary)
                    Contact.DateLastUpdate = CheckOutlookNullDate(contactEntry.LastModificationTime)

                    ' A rejected contact adds to Errors but still adds to iCounter. For 10
                    ' contacts with 2 rejected, the message reads "Successfully imported 10 items.
                    ' Errors on importing 2 items."
                    If Not Contacts.AddContacts(Contact) Then
                        Errors = Errors + 1
                    End If
                    iCounter = iCounter + 1

                End If
            Next

            Dim i As Long
            ' The Outlook Folders collection is indexed from 1. Each subfolder is imported by a
            ' recursive call into the same target, and each call shows its own message box with
            ' its own counts.
            For i = 1 To oContactsFolder.Folders.Count
                SubFolder = oContactsFolder.Folders.Item(i)
                ImportContactsFromOutlookFolder = ImportContactsFromOutlookFolder(BRITEREXFolder, SubFolder, udtMode)
            Next
            ' The result of a subfolder call is overwritten here. A failing subfolder reports its
            ' failure by throwing, not through the return value.
            ImportContactsFromOutlookFolder = True

        Catch ex As Exception
            ImportContactsFromOutlookFolder = False

            ' Only the message text of the original exception is passed on, with the method name
            ' in front of it.
            Throw New Exception("CAMFIO ImportContactsFromOutlook: " & ex.Message)
        Finally
            vContactsData = Nothing
            ' oContactsFolder is ByRef, so this also clears the caller's variable. In the
            ' recursion that variable is SubFolder.
            oContactsFolder = Nothing
            Message = "Successfully imported " & CStr(iCounter) & " items. " & "Errors on importing " & CStr(Errors) & " items."
            MsgBox(Message, vbOKOnly + vbExclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    'Returns TRUE if import succeeds
    Private Function ImportEventsFromMDB(ByRef BRITEREXFolder As CFolder, ByRef FileName As String) As Boolean
        Dim DBName As String = FileName
        Dim iCounter As Integer
        Dim Errors As Integer
        Dim Message As String
        Dim rs As Object
        Dim cmd As CAMFADO.Command
        Dim cn As CAMFADO.Connection
        Dim strConnection As String
        Dim evebase As CEvent
        Dim evebases As CEvents

        Dim rst As Object

        ' The command is created before Try, in OleDb mode, to match the connection opened below.
        cmd = New CAMFADO.Command(CAMFADO.ADOMODE.OleDb)

        Message = ""

        iCounter = 0
        Errors = 0
        Try
            cn = New CAMFADO.Connection(CAMFADO.ADOMODE.OleDb, False)
            strConnection = ""
            ' The Jet 4.0 provider opens an Access .mdb file. The file name is joined directly
            ' into the connection string.
            strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & ""
            cn.InnerConnection.ConnectionString = strConnection
            cn.InnerConnection.Open()
            cmd.Connection = cn.InnerConnection
            cmd.CommandText = "SELECT * FROM Events"
            rs = cmd.ExecuteReader()
            basUtils.Clear()
            ' rst and rs refer to the same reader. rst drives the loop, and rs is used to read the
            ' columns.
            rst = rs
            Do While rst.Read()

                evebase = New CEvent
                ' Columns are copied as read. Only the two schedule columns below are checked for
                ' DBNull.
                evebase.FolderID = rs("EVE_FolderID")
                evebase.ContactID = rs("EVE_ContactID")
                evebase.CategoryID = rs("EVE_CategoryID")
                evebase.NotificationID = rs("EVE_NotificationID")
                evebase.RecurrenceID = rs("EVE_RecurrenceID")
                evebase.EventText = rs("EVE_Text")
                evebase.Location = rs("EVE_Location")
                evebase.StartDate = rs("EVE_StartDate")
                evebase.EndDate = rs("EVE_EndDate")
                evebase.Reminder = rs("EVE_Reminder")
                evebase.DateLastUpdate = rs("EVE_DateLastUpdate")

                evebase.EType = rs("EVE_Type")

                evebase.LinkID = rs("EVE_LinkID")
                evebase.ColorCodingID = rs("EVE_ColorCodingID")
                ' A BRITEREX database leaves these null for an event that is not scheduled.
                evebase.ScheduleSendingDate = IIf(IsDBNull(rs("EVE_ScheduleSendingDate")), "", rs("EVE_ScheduleSendingDate"))
                evebase.ScheduleStatus = IIf(IsDBNull(rs("EVE_ScheduleStatus")), 0, rs("EVE_ScheduleStatus"))
                ' A new CEvents collection is created for every row.
                evebases = New CEvents(m_Session)
                ' Add returning 0 is counted as a failed row. The row still adds to iCounter.
                If evebases.Add(evebase) = 0 Then
                    Errors = Errors + 1
                End If
                iCounter = iCounter + 1
                ' An event whose end is already past the current local time is marked as viewed.
                ' This uses GetMaxEventID, which relies on the event just added holding the
                ' largest ID.
                If evebase.EndDate < Now Then
                    SaveInViewedEvents(Me.GetMaxEventID())
                End If
            Loop
            rst = Nothing
            rs.Close()
            ImportEventsFromMDB = True
        Catch ex As Exception
            ImportEventsFromMDB = False
            Throw New Exception("CAMFIO ImportEventsFromMDB: " & ex.Message)
        Finally
            ' Runs on both success and failure, closing the reader and the connection if they were
            ' created.
            If Not rs Is Nothing Then rs.Close()
            If Not cn Is Nothing Then cn.InnerConnection.Close()
            rs = Nothing
            cmd = Nothing
            ' Shown whether the import succeeded or threw, with the same count rules as the
            ' contacts import.
            Message = "Successfully imported " & CStr(iCounter) & " items. " & "Errors on importing " & CStr(Errors) & " items."
            MsgBox(Message, vbOKOnly + vbExclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

#End Region

End Class
