Option Strict Off
Option Explicit On

Imports IxlaVik
Imports IxlaVik.BRITEREXComponents.CollectionsBase

Partial Public Class CContacts
    Inherits CAMFCollection
    'This class holds the collection of contacts

    ''' <summary>
    ''' Adds a contact object to the collection 
    ''' </summary>
    ''' <param name="oContact">a contact object</param>
    ''' <returns>the ID of the new contact</returns>
    Public Function Add(ByVal oContact As CContact) As Long
        ' Returns the new contact's ID, or 0 when the user only has viewer rights or the protected
        ' event folder that a date needs is missing, and nothing is inserted.
        Dim rst As CAMFADO.Command
        Dim str As String
        Dim ID As Long
        Dim Con As Object
        Dim Trans As Object
        Dim arrPhoto As Byte()
        Dim strPhoto As System.IO.MemoryStream
        Dim arrPhoto2 As Byte()
        Dim strPhoto2 As System.IO.MemoryStream
        Dim EventDate As Date
        Dim aev As CEvent
        Dim ae As CEvents
        Dim oRecurrences As CRecurrences
        Dim oNotifications As CNotifications
        Dim oFolders As CFolders
        Dim EventDate1 As Date
        rst = New CAMFADO.Command(m_Session.AdoMode)

        oRecurrences = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)
        Try

            Con = m_Session.Connect2Database
            Trans = Con.BeginTransaction()
            rst.InnerCommand = Con.CreateCommand()
            rst.Connection = Con
            rst.Transaction = Trans
            ' This check runs after the transaction has begun, so on exit no command has used it
            ' and the function returns 0.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' Placeholders are matched by position, so the parameters below must be added in
            ' exactly this column order (46 values).
            str = "INSERT INTO Contacts (CNT_FolderID,CNT_CategoryID,CNT_LastName,CNT_FirstName,CNT_MI,CNT_Suffix,CNT_Dear,CNT_Address,CNT_City,CNT_State,CNT_Country,CNT_PostalCode,CNT_Region,CNT_Phone,CNT_MobilePhone,CNT_Email,CNT_URL,CNT_JobTitle,CNT_BirthDate,CNT_Anniversary,CNT_Company,CNT_WorkAddress,CNT_WorkCity,CNT_WorkState,CNT_WorkCountry,CNT_WorkPostalCode,CNT_WorkRegion,CNT_WorkPhone,CNT_WorkExtension,CNT_WorkFax,CNT_WorkEmail,CNT_WorkURL,CNT_WorkDepartment,CNT_WorkOffice,CNT_Profession,CNT_AssistantName,CNT_LastMeetingDate,CNT_ReferredBy,CNT_Notes,CNT_CustomField1,CNT_CustomField2,CNT_DateLastUpdate,CNT_DefaultPhone,CNT_Image1,CNT_Image2,CNT_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
            rst.CommandText = str

            rst.Parameters.Clear()
            rst.Parameters.Add("FolderID", rst.GetAdoType(20)).Value = oContact.FolderID
            rst.Parameters.Add("CategoryID", rst.GetAdoType(20)).Value = oContact.CategoryID
            rst.Parameters.Add("LastName", rst.GetAdoType(200)).Value = oContact.LastName
            rst.Parameters.Add("FirstName", rst.GetAdoType(200)).Value = oContact.FirstName
            rst.Parameters.Add("MI", rst.GetAdoType(200)).Value = oContact.MI
            rst.Parameters.Add("Suffix", rst.GetAdoType(200)).Value = oContact.Suffix
            rst.Parameters.Add("Dear", rst.GetAdoType(200)).Value = oContact.Dear
            rst.Parameters.Add("Address", rst.GetAdoType(200)).Value = oContact.Address
            rst.Parameters.Add("City", rst.GetAdoType(200)).Value = oContact.City
            rst.Parameters.Add("State", rst.GetAdoType(200)).Value = oContact.State
            rst.Parameters.Add("Country", rst.GetAdoType(200)).Value = oContact.Country
            rst.Parameters.Add("PostalCode", rst.GetAdoType(200)).Value = oContact.PostalCode
            rst.Parameters.Add("Region", rst.GetAdoType(200)).Value = oContact.Region
            rst.Parameters.Add("Phone", rst.GetAdoType(200)).Value = oContact.Phone
            rst.Parameters.Add("MobilePhone", rst.GetAdoType(200)).Value = oContact.MobilePhone
            rst.Parameters.Add("Email", rst.GetAdoType(200)).Value = oContact.Email
            rst.Parameters.Add("URL", rst.GetAdoType(200)).Value = oContact.URL
            rst.Parameters.Add("JobTitle", rst.GetAdoType(200)).Value = oContact.JobTitle
            rst.Parameters.Add("BirthDate", rst.GetAdoType(7)).Value = oContact.BirthDate
            rst.Parameters.Add("Anniversary", rst.GetAdoType(7)).Value = oContact.Anniversary
            rst.Parameters.Add("Company", rst.GetAdoType(200)).Value = oContact.Company
            rst.Parameters.Add("WorkAddress", rst.GetAdoType(200)).Value = oContact.WorkAddress
            rst.Parameters.Add("WorkCity", rst.GetAdoType(200)).Value = oContact.WorkCity
            rst.Parameters.Add("WorkState", rst.GetAdoType(200)).Value = oContact.WorkState
            rst.Parameters.Add("WorkCountry", rst.GetAdoType(200)).Value = oContact.WorkCountry
            rst.Parameters.Add("WorkPostalCode", rst.GetAdoType(200)).Value = oContact.WorkPostalCode
            rst.Parameters.Add("WorkRegion", rst.GetAdoType(200)).Value = oContact.WorkRegion
            rst.Parameters.Add("WorkPhone", rst.GetAdoType(200)).Value = oContact.WorkPhone
            rst.Parameters.Add("WorkExtension", rst.GetAdoType(200)).Value = oContact.WorkExtension
            rst.Parameters.Add("WorkFax", rst.GetAdoType(200)).Value = oContact.WorkFax
            rst.Parameters.Add("WorkEmail", rst.GetAdoType(200)).Value = oContact.WorkEmail
            rst.Parameters.Add("WorkURL", rst.GetAdoType(200)).Value = oContact.WorkURL
            rst.Parameters.Add("WorkDepartment", rst.GetAdoType(200)).Value = oContact.WorkDepartment
            rst.Parameters.Add("WorkOffice", rst.GetAdoType(200)).Value = oContact.WorkOffice
            rst.Parameters.Add("Profession", rst.GetAdoType(200)).Value = oContact.Profession
            rst.Parameters.Add("AssistantName", rst.GetAdoType(200)).Value = oContact.AssistantName
            rst.Parameters.Add("LastMeetingDate", rst.GetAdoType(7)).Value = oContact.LastmeetingDate
            rst.Parameters.Add("ReferredBy", rst.GetAdoType(200)).Value = oContact.ReferredBy
            rst.Parameters.Add("Notes", rst.GetAdoType(201)).Value = oContact.Notes
            rst.Parameters.Add("CustomField1", rst.GetAdoType(201)).Value = oContact.CustomField1
            rst.Parameters.Add("CustomField2", rst.GetAdoType(201)).Value = oContact.CustomField2
            rst.Parameters.Add("DateLastUpdate", rst.GetAdoType(7)).Value = Now
            rst.Parameters.Add("DefaultPhone", rst.GetAdoType(20)).Value = oContact.DefaultPhoneNo

            ' With no photo, an empty stream has length 0, so ReDim gets upper bound -1 and the
            ' column receives a zero-length byte array.
            If oContact.Photo1 Is Nothing Then
                strPhoto = New System.IO.MemoryStream()
                ReDim arrPhoto(CInt(strPhoto.Length - 1))
                strPhoto.Read(arrPhoto, 0, arrPhoto.Length)
                rst.Parameters.Add("Photo1", rst.GetAdoType(205)).Value = arrPhoto
            Else
                rst.Parameters.Add("Photo1", rst.GetAdoType(205)).Value = oContact.Photo1
            End If

            If oContact.Photo2 Is Nothing Then
                strPhoto2 = New System.IO.MemoryStream()
                ReDim arrPhoto2(CInt(strPhoto2.Length - 1))
                strPhoto2.Read(arrPhoto2, 0, arrPhoto2.Length)
                rst.Parameters.Add("Photo2", rst.GetAdoType(205)).Value = arrPhoto2
            Else
                rst.Parameters.Add("Photo2", rst.GetAdoType(205)).Value = oContact.Photo2
            End If

            rst.Parameters.Add("ColorCoding", rst.GetAdoType(20)).Value = oContact.ColorCodingID
            rst.ExecuteNonQuery()
            rst.Parameters.Clear()
            ' This must run on the same connection before the event inserts below, because
            ' @@IDENTITY returns the last identity generated there.
            rst.CommandText = "SELECT @@IDENTITY"
            ID = rst.ExecuteScalar()
            ' The contact ID must be set here because both events link to it through LinkID.
            oContact.ID = ID

            aev = New CEvent()
            ae = New CEvents(m_Session)
            oFolders = New CFolders(m_Session)
            ' The zero OLE date marks a contact without an anniversary; no event is created then.
            If oContact.Anniversary <> Date.FromOADate(0) Then
                aev.LinkID = oContact.ID
                aev.EType = "A"
                ' With MI "Q" this gives "John Q Smith's Anniversary"; with no MI, "John Smith's
                ' Anniversary". The company name is used only when both names are empty.
                If oContact.FirstName <> "" Or oContact.LastName <> "" Then
                    aev.EventText = oContact.FirstName & IIf(oContact.MI <> "", " ", "") & oContact.MI & " " & oContact.LastName & "'s Anniversary"
                Else
                    aev.EventText = oContact.Company & "'s Anniversary"
                End If
                ' A missing protected folder (ID 0 or less) rolls back the transaction and returns 0.
                aev.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Anniversaries'")
                If aev.FolderID <= 0 Then trans.Rollback() : Return 0
                aev.Reminder = 0
                ' Formatting to a short date and converting back drops the time of day, using the
                ' current culture's date format.
                aev.StartDate = CDate(Format(oContact.Anniversary, "Short Date"))
                aev.EndDate = aev.StartDate
                aev.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                aev.Recurrence.SubType = 0
                ' The month is zero-based here: a March date gives Options1 = 2, with the day of
                ' month in Options2.
                aev.Recurrence.Options1 = Month(oContact.Anniversary) - 1
                aev.Recurrence.Options2 = oContact.Anniversary.Day
                aev.Recurrence.OccurencesNo = 0
                aev.Recurrence.EndDate = Date.FromOADate(0)
                ae.Add(aev)

                ' Saves 50 yearly dates, from the start year to 49 years later; a start in 1990
                ' saves 1990 through 2039. A 29 February start moves to 28 February at the first
                ' non-leap year and stays there.
                EventDate1 = aev.StartDate
                While EventDate1 < aev.StartDate.AddYears(50)
                    ' The dates are keyed by aev.ID, so they are saved only after ae.Add.
                    saveEventDate(aev.ID, EventDate1)
                    EventDate1 = EventDate1.AddYears(1)
                End While
            End If

            If oContact.BirthDate <> Date.FromOADate(0) Then
                ' The anniversary event object is reused, so every field is assigned again before
                ' this second Add.
                aev.LinkID = oContact.ID
                aev.EType = "B"
                If oContact.FirstName <> "" Or oContact.LastName <> "" Then
                    aev.EventText = oContact.FirstName & IIf(oContact.MI <> "", " ", "") & oContact.MI & " " & oContact.LastName & "'s Birthday"
                Else
                    aev.EventText = oContact.Company & "'s Birthday"
                End If
                aev.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Birthdays'")
                If aev.FolderID <= 0 Then trans.Rollback() : Return 0
                aev.Reminder = 0
                aev.StartDate = CDate(Format(oContact.BirthDate, "Short Date"))
                aev.EndDate = aev.StartDate
                aev.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                aev.Recurrence.SubType = 0
                aev.Recurrence.Options1 = Month(oContact.BirthDate) - 1
                aev.Recurrence.Options2 = oContact.BirthDate.Day
                aev.Recurrence.OccurencesNo = 0
                aev.Recurrence.EndDate = Date.FromOADate(0)
                ae.Add(aev)

                EventDate = aev.StartDate
                While EventDate < aev.StartDate.AddYears(50)
                    saveEventDate(aev.ID, EventDate)
                    EventDate = EventDate.AddYears(1)
                End While
            End If

            ' The contact and both events become visible only together at this commit.
            trans.Commit()
            ' This second call to Now can differ slightly from the value stored in
            ' CNT_DateLastUpdate.
            oContact.DateLastUpdate = Now
            oContact.ResetFlags()
        Catch ex As Exception
            ' Any failure rolls back the contact and its events, and the error is rethrown with a
            ' "CContact Add:" prefix.
            trans.Rollback() : Throw New Exception("CContact Add: " & ex.Message)
        Finally
            rst = Nothing
        End Try
        Return ID
    End Function
End Class
