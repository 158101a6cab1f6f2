' Formats a contact as labelled text or HTML, scales an image stream to fit a box, loads all
' contacts that share a company into this collection, and saves named contact lists. The two
' SaveContactList overloads open one connection and transaction, create or rename the list row,
' and then attach contacts. The string overload stamps CNT_ContactListID on each contact, while
' the array overload rewrites the ContactListsMap rows. The private helpers all run on the
' caller's command, so every statement joins that transaction and commits or rolls back with it.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports IxlaVik.CAMFADO

Partial Public Class CContacts
    Inherits CAMFCollection

    ''' <summary>
    ''' Builds one "Label:   value" line per field, each ending in vbCrLf, in a fixed order that
    ''' CopyToHTML follows. Folder and category IDs become names through a CNotes lookup built on
    ''' this collection's session. Any failure is rethrown as a new Exception whose message starts
    ''' with "CContacts Copy: ".
    ''' </summary>
    Public Function Copy(ByRef oContact As IxlaVik.BRITEREXComponents.CContact) As String
        Dim ResultString As String = ""
        '*****************************************************
        'Purpose:   Copy record from Contacts helper.
        'Input:     Contact record.
        'Output:    Result string.
        'Created:   20051215
        '*****************************************************
        Dim oNotes As CNotes = New CNotes(m_Session)
        Try
            ResultString += "First name:   " + oContact.FirstName + vbCrLf
            ResultString += "Last name:   " + oContact.LastName + vbCrLf
            ResultString += "Middle:   " + oContact.MI + vbCrLf
            ResultString += "Suffix:   " + oContact.Suffix + vbCrLf
            ResultString += "Dear:   " + oContact.Dear + vbCrLf
            ResultString += "Address:   " + oContact.Address + vbCrLf
            ResultString += "City:   " + oContact.City + vbCrLf
            ResultString += "Country:   " + oContact.Country + vbCrLf
            ResultString += "State:   " + oContact.State + vbCrLf
            ResultString += "Postal code:   " + oContact.PostalCode + vbCrLf
            ResultString += "Region:   " + oContact.Region + vbCrLf
            ResultString += "Phone:   " + oContact.Phone + vbCrLf
            ResultString += "Mobile phone:   " + oContact.MobilePhone + vbCrLf
            ResultString += "Email:   " + oContact.Email + vbCrLf
            ResultString += "URL:   " + oContact.URL + vbCrLf
            ResultString += "Company:   " + oContact.Company + vbCrLf
            ResultString += "Work address:   " + oContact.WorkAddress + vbCrLf
            ResultString += "Work city:   " + oContact.WorkCity + vbCrLf
            ResultString += "Work country:   " + oContact.WorkCountry + vbCrLf
            ResultString += "Work state:   " + oContact.WorkState + vbCrLf
            ResultString += "Work postal code:   " + oContact.WorkPostalCode + vbCrLf
            ResultString += "Work region:   " + oContact.WorkRegion + vbCrLf
            ResultString += "Work phone:   " + oContact.WorkPhone + vbCrLf
            ResultString += "Work extension:   " + oContact.WorkExtension + vbCrLf
            ResultString += "Work fax:   " + oContact.WorkFax + vbCrLf
            ResultString += "Work email:   " + oContact.WorkEmail + vbCrLf
            ResultString += "Work URL:   " + oContact.WorkURL + vbCrLf
            ResultString += "Work department:   " + oContact.WorkDepartment + vbCrLf
            ResultString += "Work office:   " + oContact.WorkOffice + vbCrLf
            ResultString += "Profession:   " + oContact.Profession + vbCrLf
            ResultString += "Job title:   " + oContact.JobTitle + vbCrLf
            ResultString += "Assistant name:   " + oContact.AssistantName + vbCrLf
            ResultString += "Referred by:   " + oContact.ReferredBy + vbCrLf

            ResultString += "Notes:   " + oContact.Notes + vbCrLf
            ResultString += "Custom field 1:   " + oContact.CustomField1 + vbCrLf
            ResultString += "Custom field 2:   " + oContact.CustomField2 + vbCrLf
            ' Folder and category are stored as IDs, so they are resolved to display names here
            ' rather than printed as numbers.
            ResultString += "Folder:   " + oNotes.GetFolderName(oContact.FolderID) + vbCrLf
            ResultString += "Category:   " + oNotes.GetCategoryName(oContact.CategoryID) + vbCrLf
            ' A date equal to FromOADate(0), the OLE Automation base date of 30 December 1899,
            ' marks an unset date and prints as "empty". Any other date uses the current culture's
            ' short date format.
            If (oContact.LastmeetingDate <> System.DateTime.FromOADate(0)) Then
                ResultString += "Last meeting date:   " + oContact.LastmeetingDate.ToShortDateString() + vbCrLf
            Else
                ResultString += "Last meeting date:   empty" + vbCrLf
            End If
            If (oContact.Anniversary <> System.DateTime.FromOADate(0)) Then
                ResultString += "Anniversary:   " + oContact.Anniversary.ToShortDateString() + vbCrLf
            Else
                ResultString += "Anniversary:   empty" + vbCrLf
            End If
            If (oContact.BirthDate <> System.DateTime.FromOADate(0)) Then
                ResultString += "Birth date:   " + oContact.BirthDate.ToShortDateString() + vbCrLf
            Else
                ResultString += "Birth date:   empty" + vbCrLf
            End If
            ' DateLastUpdate has no unset check, so a base-date value prints as that date rather
            ' than "empty".
            ResultString += "Date last update:   " + oContact.DateLastUpdate.ToShortDateString() + vbCrLf

            ' The stored default-phone value is passed through getDefaultPhoneNo instead of being
            ' appended raw.
            ResultString += "Default phone:   " + getDefaultPhoneNo(oContact.DefaultPhoneNo) + vbCrLf
        Catch Excep As Exception
            ' Wrapping keeps the original message but adds this method's name, so the caller can
            ' tell which formatter failed.
            Throw New Exception("CContacts Copy: " + Excep.Message)
        End Try
        Return ResultString

    End Function

    ''' <summary>
    ''' Mirrors Copy field for field, with "&lt;br&gt;" in place of vbCrLf and the text values
    ''' HTML-encoded. A field added to or removed from one should be matched in the other.
    ''' </summary>
    Public Function CopyToHTML(ByRef oContact As IxlaVik.BRITEREXComponents.CContact) As String
        Dim ResultString As String = ""
        '*****************************************************
        'Purpose:   Copy record from Contacts helper.
        'Input:     Contact record.
        'Output:    Result string.
        'Created:   20051215
        '*****************************************************
        Dim oNotes As CNotes = New CNotes(m_Session)
        Try
            ' HtmlEncode turns characters such as <, >, & and quotes in stored text into entities,
            ' so contact data shows as text and cannot add markup. The labels and "<br>"
            ' separators are literal HTML.
            ResultString += "First name:   " + System.Net.WebUtility.HtmlEncode(oContact.FirstName) + "<br>"
            ResultString += "Last name:   " + System.Net.WebUtility.HtmlEncode(oContact.LastName) + "<br>"
            ResultString += "Middle:   " + System.Net.WebUtility.HtmlEncode(oContact.MI) + "<br>"
            ResultString += "Suffix:   " + System.Net.WebUtility.HtmlEncode(oContact.Suffix) + "<br>"
            ResultString += "Dear:   " + System.Net.WebUtility.HtmlEncode(oContact.Dear) + "<br>"
            ResultString += "Address:   " + System.Net.WebUtility.HtmlEncode(oContact.Address) + "<br>"
            ResultString += "City:   " + System.Net.WebUtility.HtmlEncode(oContact.City) + "<br>"
            ResultString += "Country:   " + System.Net.WebUtility.HtmlEncode(oContact.Country) + "<br>"
            ResultString += "State:   " + System.Net.WebUtility.HtmlEncode(oContact.State) + "<br>"
            ResultString += "Postal code:   " + System.Net.WebUtility.HtmlEncode(oContact.PostalCode) + "<br>"
            ResultString += "Region:   " + System.Net.WebUtility.HtmlEncode(oContact.Region) + "<br>"
            ResultString += "Phone:   " + System.Net.WebUtility.HtmlEncode(oContact.Phone) + "<br>"
            ResultString += "Mobile phone:   " + System.Net.WebUtility.HtmlEncode(oContact.MobilePhone) + "<br>"
            ResultString += "Email:   " + System.Net.WebUtility.HtmlEncode(oContact.Email) + "<br>"
            ResultString += "URL:   " + System.Net.WebUtility.HtmlEncode(oContact.URL) + "<br>"
            ResultString += "Company:   " + System.Net.WebUtility.HtmlEncode(oContact.Company) + "<br>"
            ResultString += "Work address:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkAddress) + "<br>"
            ResultString += "Work city:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkCity) + "<br>"
            ResultString += "Work country:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkCountry) + "<br>"
            ResultString += "Work state:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkState) + "<br>"
            ResultString += "Work postal code:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkPostalCode) + "<br>"
            ResultString += "Work region:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkRegion) + "<br>"
            ResultString += "Work phone:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkPhone) + "<br>"
            ResultString += "Work extension:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkExtension) + "<br>"
            ResultString += "Work fax:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkFax) + "<br>"
            ResultString += "Work email:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkEmail) + "<br>"
            ResultString += "Work URL:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkURL) + "<br>"
            ResultString += "Work department:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkDepartment) + "<br>"
            ResultString += "Work office:   " + System.Net.WebUtility.HtmlEncode(oContact.WorkOffice) + "<br>"
            ResultString += "Profession:   " + System.Net.WebUtility.HtmlEncode(oContact.Profession) + "<br>"
            ResultString += "Job title:   " + System.Net.WebUtility.HtmlEncode(oContact.JobTitle) + "<br>"
            ResultString += "Assistant name:   " + System.Net.WebUtility.HtmlEncode(oContact.AssistantName) + "<br>"
            ResultString += "Referred by:   " + System.Net.WebUtility.HtmlEncode(oContact.ReferredBy) + "<br>"

            ResultString += "Notes:   " + System.Net.WebUtility.HtmlEncode(oContact.Notes) + "<br>"
            ResultString += "Custom field 1:   " + System.Net.WebUtility.HtmlEncode(oContact.CustomField1) + "<br>"
            ResultString += "Custom field 2:   " + System.Net.WebUtility.HtmlEncode(oContact.CustomField2) + "<br>"
            ' Looked-up names are encoded too, since they come from stored data just like the
            ' contact fields.
            ResultString += "Folder:   " + System.Net.WebUtility.HtmlEncode(oNotes.GetFolderName(oContact.FolderID)) + "<br>"
            ResultString += "Category:   " + System.Net.WebUtility.HtmlEncode(oNotes.GetCategoryName(oContact.CategoryID)) + "<br>"
            If (oContact.LastmeetingDate <> System.DateTime.FromOADate(0)) Then
                ResultString += "Last meeting date:   " + oContact.LastmeetingDate.ToShortDateString() + "<br>"
            Else
                ResultString += "Last meeting date:   empty<br>"
            End If
            If (oContact.Anniversary <> System.DateTime.FromOADate(0)) Then
                ResultString += "Anniversary:   " + oContact.Anniversary.ToShortDateString() + "<br>"
            Else
                ResultString += "Anniversary:   empty<br>"
            End If
            If (oContact.BirthDate <> System.DateTime.FromOADate(0)) Then
                ResultString += "Birth date:   " + oContact.BirthDate.ToShortDateString() + "<br>"
            Else
                ResultString += "Birth date:   empty<br>"
            End If
            ResultString += "Date last update:   " + oContact.DateLastUpdate.ToShortDateString() + "<br>"

            ResultString += "Default phone:   " + getDefaultPhoneNo(oContact.DefaultPhoneNo) + "<br>"

        Catch Excep As Exception
            Throw New Exception("CContacts CopyToHTML: " + Excep.Message)
        End Try
        Return ResultString

    End Function

    ''' <summary>
    ''' Reads an image from st and writes a copy in ttype format into ImgStream, scaled to fit
    ''' inside width by height while keeping its aspect ratio. An image that already fits is written
    ''' at its own size and is never enlarged.
    ''' </summary>
    Public Sub DoConversion(ByVal st As System.IO.Stream, ByVal ttype As System.Drawing.Imaging.ImageFormat, ByVal width As Integer, ByVal height As Integer, ByRef ImgStream As System.IO.MemoryStream)
        Try
            Dim ob As System.Drawing.Bitmap

            Dim obNew As System.Drawing.Bitmap
            Dim tw As Integer
            Dim th As Integer

            Dim fw As Double
            Dim fh As Double
            Try

                ob = New System.Drawing.Bitmap(st)

                tw = 0
                th = 0

                ' "/" is floating-point division, so the ratios keep fractions. A ratio above 1
                ' means the image is larger than the box in that dimension.
                fw = ob.Width / width
                fh = ob.Height / height

                ' Both ratios at or below 1 means the image already fits, so the original size is
                ' kept.
                If (fw <= 1) And (fh <= 1) Then
                    tw = ob.Width
                    th = ob.Height
                Else

                    ' Dividing both sides by the larger ratio makes the tighter dimension match
                    ' the box exactly while the other stays inside it. For an 800x600 image and a
                    ' 400x400 box, fw=2 and fh=1.5, so the result is 800/2=400 by 600/2=300.
                    If (fw > fh) Then
                        ' With Option Strict Off, the Double quotient is implicitly converted to
                        ' Integer, which rounds to the nearest value (ties to even) rather than
                        ' truncating.
                        tw = ob.Width / fw
                        th = ob.Height / fw
                    Else
                        tw = ob.Width / fh
                        th = ob.Height / fh
                    End If
                End If


                ' This Bitmap constructor draws the source image scaled to the new size.
                obNew = New System.Drawing.Bitmap(ob, New System.Drawing.Size(tw, th))
                ' Saving leaves ImgStream positioned at its end, so a caller that reads it back
                ' must first reset Position to 0.
                obNew.Save(ImgStream, ttype)
            Catch Excep As Exception
                ' Decode, scaling and save errors are all rethrown with this method's name in
                ' front of the original message.
                Throw New Exception("CContacts DoConversion: " + Excep.Message)
            End Try
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Replaces this collection's contents with every contact whose CNT_Company equals that of the
    ''' contact with ContactID, including that contact itself. Returns True when loading finishes;
    ''' on failure the exception is rethrown rather than False being returned.
    ''' </summary>
    Public Function LoadContactsSameCompany(ByVal ContactID As Int64) As Boolean
        Dim oData As Object
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Dim sSQL As String
        Dim oContact As CContact = Nothing
        Try
            oCommand.Connection = m_Session.Connect2Database()
            ' The self-join matches companies with "=", so a contact whose company is NULL matches
            ' no rows, not even itself, and the collection ends up empty.
            sSQL = "select c.* from contacts c inner join contacts c1 on c.CNT_Company=c1.CNT_Company where c1.CNT_ID=?"
            ' The single ? placeholder is filled by the one parameter added, whatever name it is
            ' given.
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactID
            oCommand.CommandText = sSQL
            oData = oCommand.ExecuteReader
            ' Clear runs only after the query succeeds, so a failed query leaves the previous
            ' contents in place. A successful query with no rows leaves the collection empty.
            Clear()
            Do While oData.Read
                oContact = New CContact()
                oContact.GetValuesFromRS(oData)
                ' Each contact is added as a CAMFItem, the type that AddToCollection accepts.
                Dim oBRITEREXItem As CAMFItem = oContact
                AddToCollection(oBRITEREXItem)
                oContact = oBRITEREXItem
            Loop
            oData.Close()
            LoadContactsSameCompany = True

        Catch ex As Exception
            LoadContactsSameCompany = False
            Throw New Exception("CContacts LoadContactsSameCompany: " + ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates a list (when ContactListID is 0 or less) or renames it, then assigns the listed
    ''' contacts to it by setting their CNT_ContactListID. ContactListID is ByRef, so a newly
    ''' created list's ID reaches the caller. Contacts already on the list but not named here keep
    ''' their assignment.
    ''' </summary>
    Public Sub SaveContactList(ByRef ContactListID As Int64, _
                                        ByVal ContactListName As String, _
                                        ByVal ContactsIDList As String)

        '*****************************************************
        'Purpose: Add or update contact list
        'Input:   ContactListName
        'Created: 20060714
        '******************************************************
        Dim oCon As Object
        Dim oTransaction As Object
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Dim sSQL As String
        Dim sIDs As String
        Try
            oCon = m_Session.Connect2Database
            ' Everything below runs on this one connection and transaction, so the list row and
            ' the contact updates commit together or not at all.
            oTransaction = oCon.BeginTransaction
            oCommand.InnerCommand = oCon.CreateCommand
            oCommand.Connection = oCon
            oCommand.Transaction = oTransaction
            ' The add or update must come first, because for a new list AddContactList fills in
            ' the ID used in the UPDATE below.
            If (ContactListID > 0) Then
                UpdateContactList(ContactListID, ContactListName, oCommand)
            Else
                AddContactList(ContactListID, ContactListName, oCommand)
            End If
            If (ContactListID > 0) And _
                    (ContactsIDList <> "") Then
                sIDs = ""
                ' Each comma-separated token is trimmed and parsed as Int64 before being joined
                ' into the IN list, so only numeric text reaches the SQL. For example, "12, 7"
                ' becomes "12,7". An empty or non-numeric token, such as one from a trailing
                ' comma, throws FormatException and rolls back the whole save, including a new
                ' list row.
                For Each sID As String In ContactsIDList.Split(","c)
                    If sIDs <> "" Then sIDs += ","
                    sIDs += Int64.Parse(sID.Trim()).ToString()
                Next
                sSQL = "UPDATE Contacts  SET CNT_ContactListID=? " + _
                      "WHERE  CNT_ID in (" + sIDs + ")"
                oCommand.CommandText = sSQL
                ' Parameters are cleared because the same command still holds the parameter from
                ' the add or update step.
                oCommand.Parameters.Clear()
                oCommand.Parameters.Add("ContactListID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactListID
                oCommand.ExecuteNonQuery()
            End If
            oTransaction.Commit()
        Catch ex As Exception
            ' Rolling back undoes the list insert or rename as well as any contact updates made
            ' before the failure.
            oTransaction.Rollback()
            Throw New Exception("CContact SaveContactList: " + ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Creates or renames a list and then makes ContactListsMap hold exactly the given contact IDs,
    ''' all in one transaction. Here ContactListID is ByVal, so a new list's ID is used internally
    ''' but not returned to the caller.
    ''' </summary>
    Public Sub SaveContactList(ByVal ContactListID As Int64, _
                                       ByVal ContactListName As String, _
                                       ByVal ContactsIDList() As Integer)
        '*****************************************************
        'Purpose: Add or update contact list
        'Input:   ContactListName
        'Created: 20070510
        '******************************************************
        Dim oCon As Object
        Dim oTransaction As Object
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Dim iCount As Long
        Try
            oCon = m_Session.Connect2Database
            oTransaction = oCon.BeginTransaction
            oCommand.InnerCommand = oCon.CreateCommand
            oCommand.Connection = oCon
            oCommand.Transaction = oTransaction
            If (ContactListID > 0) Then
                UpdateContactList(ContactListID, ContactListName, oCommand)
            Else
                AddContactList(ContactListID, ContactListName, oCommand)
            End If

            ' Deleting every existing map row before inserting turns the save into a full
            ' replacement. Passing Nothing therefore leaves the list with no members.
            DeleteContactListMap(ContactListID, oCommand)
            If Not ContactsIDList Is Nothing Then
                ' IDs of 0 or less are skipped inside InsertContactListMap. A repeated ID is
                ' inserted once per occurrence.
                For iCount = 0 To ContactsIDList.Length - 1
                    InsertContactListMap(ContactListID, ContactsIDList(iCount), oCommand)
                Next
            End If
            oTransaction.Commit()
        Catch ex As Exception
            oTransaction.Rollback()
            Throw New Exception("CContact SaveContactList: " + ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Removes all ContactListsMap rows for the list. Because it uses the caller's command, the
    ''' delete belongs to the caller's transaction and is undone if a later insert fails.
    ''' </summary>
    Private Sub DeleteContactListMap(ByVal ContactListID As Int64,
                                     ByVal oCommand As Object)
        '****************************************
        'Purpose:    Delete map for the contact list
        'Created:   20070510
        '****************************************
        Dim sSQL As String
        Try
            sSQL = "DELETE From ContactListsMap WHERE CLM_ContactListID=? "
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("ContactListID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactListID
            oCommand.CommandText = sSQL
            oCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("CContact UpdateContactListMap: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one list-to-contact row on the caller's command and transaction. Zero or negative
    ''' contact IDs are silently ignored.
    ''' </summary>
    Private Sub InsertContactListMap(ByVal ContactListID As Int64,
                                   ByVal ContactID As Int64,
                                   ByVal oCommand As Object)
        '****************************************
        'Purpose:    Insert map for the contact list
        'Created:   20070510
        '****************************************
        Dim sSQL As String
        Try
            If (ContactID > 0) Then
                sSQL = "INSERT INTO ContactListsMap (CLM_ContactListID,CLM_ContactID) VALUES (?,?)"
                oCommand.Parameters.Clear()
                oCommand.Parameters.Add("ContactListID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactListID
                oCommand.Parameters.Add("ContactID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactID
                oCommand.CommandText = sSQL
                oCommand.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw New Exception("CContact InserContactListMap: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a row into lstContactLists and writes its new identity back through the ByRef
    ''' ContactListID.
    ''' </summary>
    Private Sub AddContactList(ByRef ContactListID As Int64, ByVal ContactListName As String, ByVal oCommand As Object)
        '*****************************************************
        'Purpose: Add contact list
        'Created: 20060714
        '******************************************************

        Dim sSQL As String

        Try
            sSQL = "INSERT INTO lstContactLists  (CL_Name) Values (?)"
            oCommand.CommandText = sSQL
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("Name", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = ContactListName
            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()
            ' SELECT @@IDENTITY returns the last identity value generated on this connection, so
            ' it must run on the same command and connection right after the insert. Any other
            ' identity-generating insert in between, including one made by a trigger, would change
            ' the value.
            oCommand.CommandText = "SELECT @@IDENTITY"
            ' CLng converts the returned scalar to the Int64 ID. If the query returns no identity,
            ' the conversion throws and the caller's transaction rolls back.
            ContactListID = CLng(oCommand.ExecuteScalar)
        Catch ex As Exception
            Throw New Exception("CContact AddContactList: " + ex.Message)
        End Try
    End Sub

End Class
