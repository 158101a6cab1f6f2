' Inserts one contact row into the Contacts table and returns its generated ID. When the contact
' has an anniversary or a birth date, it also adds a yearly recurring event for each one, in a
' protected folder, and stores fifty yearly occurrence dates through saveEventDate. The session
' supplies the connection, the ADO mode and the viewer-rights flag. The contact insert runs under
' a transaction that is committed only after both event blocks finish. Any exception rolls it back
' and is rethrown with a prefix.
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
        Dim oCommand As CAMFADO.Command
        Dim str As String
        Dim ID As Long
        Dim Con As Object
        Dim Trans As Object
        Dim arrPhoto As Byte()
        Dim oPhotoStream As System.IO.MemoryStream
        Dim arrPhoto2 As Byte()
        Dim oPhotoStream2 As System.IO.MemoryStream
        Dim EventDate As Date
        Dim aev As CEvent
        Dim ae As CEvents
        Dim oRecurrences As CRecurrences
        Dim oNotifications As CNotifications
        Dim oFolders As CFolders
        Dim EventDate1 As Date
        ' The command is built for the session's ADO mode, so GetAdoType can map each briterex
        ' type to the matching provider type for every parameter below.
        oCommand = New CAMFADO.Command(m_Session.AdoMode)

        oRecurrences = New CRecurrences(m_Session)
        oNotifications = New CNotifications(m_Session)
        Try

            Con = m_Session.Connect2Database
            Trans = Con.BeginTransaction()
            oCommand.InnerCommand = Con.CreateCommand()
            oCommand.Connection = Con
            oCommand.Transaction = Trans
            ' The rights check runs after the connection and transaction are opened. For a viewer
            ' it shows a blocking message box and leaves through Exit Function, so the Long result
            ' keeps its default of 0.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' The placeholders are positional, so the order of the Parameters.Add calls below must
            ' match this column list exactly. The names passed to Add do not bind anything, so
            ' inserting or moving a column means moving its parameter to the same position.
            str = "INSERT INTO Contacts (CNT_FolderID,CNT_CategoryID,CNT_LastName,CNT_FirstName,CNT_MI,CNT_Suffix,CNT_Dear,CNT_Address,CNT_City,CNT_State,CNT_Country,CNT_PostalCode,CNT_Region,CNT_Phone,CNT_MobilePhone,CNT_Email,CNT_URL,CNT_JobTitle,CNT_BirthDate,CNT_Anniversary,CNT_Company,CNT_WorkAddress,CNT_WorkCity,CNT_WorkState,CNT_WorkCountry,CNT_WorkPostalCode,CNT_WorkRegion,CNT_WorkPhone,CNT_WorkExtension,CNT_WorkFax,CNT_WorkEmail,CNT_WorkURL,CNT_WorkDepartment,CNT_WorkOffice,CNT_Profession,CNT_AssistantName,CNT_LastMeetingDate,CNT_ReferredBy,CNT_Notes,CNT_CustomField1,CNT_CustomField2,CNT_DateLastUpdate,CNT_DefaultPhone,CNT_Image1,CNT_Image2,CNT_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
            oCommand.CommandText = str

            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("FolderID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oContact.FolderID
            oCommand.Parameters.Add("CategoryID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oContact.CategoryID
            oCommand.Parameters.Add("LastName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.LastName
            oCommand.Parameters.Add("FirstName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.FirstName
            oCommand.Parameters.Add("MI", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.MI
            oCommand.Parameters.Add("Suffix", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Suffix
            oCommand.Parameters.Add("Dear", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Dear
            oCommand.Parameters.Add("Address", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Address
            oCommand.Parameters.Add("City", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.City
            oCommand.Parameters.Add("State", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.State
            oCommand.Parameters.Add("Country", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Country
            oCommand.Parameters.Add("PostalCode", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.PostalCode
            oCommand.Parameters.Add("Region", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Region
            oCommand.Parameters.Add("Phone", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Phone
            oCommand.Parameters.Add("MobilePhone", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.MobilePhone
            oCommand.Parameters.Add("Email", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Email
            oCommand.Parameters.Add("URL", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.URL
            oCommand.Parameters.Add("JobTitle", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.JobTitle
            oCommand.Parameters.Add("BirthDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oContact.BirthDate
            oCommand.Parameters.Add("Anniversary", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oContact.Anniversary
            oCommand.Parameters.Add("Company", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Company
            oCommand.Parameters.Add("WorkAddress", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkAddress
            oCommand.Parameters.Add("WorkCity", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkCity
            oCommand.Parameters.Add("WorkState", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkState
            oCommand.Parameters.Add("WorkCountry", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkCountry
            oCommand.Parameters.Add("WorkPostalCode", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkPostalCode
            oCommand.Parameters.Add("WorkRegion", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkRegion
            oCommand.Parameters.Add("WorkPhone", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkPhone
            oCommand.Parameters.Add("WorkExtension", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkExtension
            oCommand.Parameters.Add("WorkFax", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkFax
            oCommand.Parameters.Add("WorkEmail", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkEmail
            oCommand.Parameters.Add("WorkURL", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkURL
            oCommand.Parameters.Add("WorkDepartment", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkDepartment
            oCommand.Parameters.Add("WorkOffice", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.WorkOffice
            oCommand.Parameters.Add("Profession", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.Profession
            oCommand.Parameters.Add("AssistantName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.AssistantName
            oCommand.Parameters.Add("LastMeetingDate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = oContact.LastmeetingDate
            oCommand.Parameters.Add("ReferredBy", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oContact.ReferredBy
            oCommand.Parameters.Add("Notes", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oContact.Notes
            oCommand.Parameters.Add("CustomField1", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oContact.CustomField1
            oCommand.Parameters.Add("CustomField2", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oContact.CustomField2
            ' The stored update time is taken from Now at insert time, not from the contact. The
            ' object's DateLastUpdate is set again after commit, so the two values can differ
            ' slightly.
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = Now
            oCommand.Parameters.Add("DefaultPhone", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oContact.DefaultPhoneNo

            ' With no photo, an empty MemoryStream has Length 0, so ReDim gives an upper bound of
            ' -1, which is a zero-length array. Read copies nothing, and the column receives an
            ' empty byte array rather than Nothing.
            If oContact.Photo1 Is Nothing Then
                oPhotoStream = New System.IO.MemoryStream()
                ReDim arrPhoto(CInt(oPhotoStream.Length - 1))
                oPhotoStream.Read(arrPhoto, 0, arrPhoto.Length)
                oCommand.Parameters.Add("Photo1", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = arrPhoto
            Else
                oCommand.Parameters.Add("Photo1", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = oContact.Photo1
            End If

            ' This uses the same zero-length-array path as the first photo, for the second image
            ' column.
            If oContact.Photo2 Is Nothing Then
                oPhotoStream2 = New System.IO.MemoryStream()
                ReDim arrPhoto2(CInt(oPhotoStream2.Length - 1))
                oPhotoStream2.Read(arrPhoto2, 0, arrPhoto2.Length)
                oCommand.Parameters.Add("Photo2", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = arrPhoto2
            Else
                oCommand.Parameters.Add("Photo2", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = oContact.Photo2
            End If

            ' This is the last parameter, matching CNT_ColorCodingID as the last column of the
            ' INSERT.
            oCommand.Parameters.Add("ColorCoding", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oContact.ColorCodingID
            oCommand.ExecuteNonQuery()
            ' The parameters are cleared because the identity query has no placeholders, and
            ' leftover values would otherwise still be sent with it.
            oCommand.Parameters.Clear()
            ' @@IDENTITY is read on the same connection and transaction right after the insert, so
            ' no other statement runs on this command in between.
            oCommand.CommandText = "SELECT @@IDENTITY"
            ' ExecuteScalar returns an Object, and with Option Strict Off it is converted to Long
            ' implicitly. The ID is copied onto the contact because the events below link to it.
            ID = oCommand.ExecuteScalar()
            oContact.ID = ID

            ' A single CEvent is reused for both events. The birthday block overwrites each field
            ' set here before its own Add.
            aev = New CEvent()
            ae = New CEvents(m_Session)
            oFolders = New CFolders(m_Session)
            ' Date.FromOADate(0), which is 30 December 1899, serves as the "no date" marker for
            ' the contact's dates.
            If oContact.Anniversary <> Date.FromOADate(0) Then
                aev.LinkID = oContact.ID
                aev.EType = "A"
                If oContact.FirstName <> "" Or oContact.LastName <> "" Then
                    ' The space after the middle initial is added only when there is one. For
                    ' example, "Ann", "B", "Lee" gives "Ann B Lee's Anniversary", while an empty
                    ' MI gives "Ann Lee's Anniversary". If both names are empty, the company name
                    ' is used instead.
                    aev.EventText = oContact.FirstName & IIf(oContact.MI <> "", " ", "") & oContact.MI & " " & oContact.LastName & "'s Anniversary"
                Else
                    aev.EventText = oContact.Company & "'s Anniversary"
                End If
                ' A missing protected folder (ID 0 or less) rolls back the transaction and returns 0.
                aev.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Anniversaries'")
                If aev.FolderID <= 0 Then trans.Rollback() : Return 0
                aev.Reminder = 0
                ' Formatting to a short date and parsing it back drops the time of day. The round
                ' trip uses the current culture for both steps.
                aev.StartDate = CDate(Format(oContact.Anniversary, "Short Date"))
                aev.EndDate = aev.StartDate
                aev.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                aev.Recurrence.SubType = 0
                ' The month is stored zero-based and the day as is. An anniversary on 15 March
                ' gives Options1 = 2 and Options2 = 15.
                aev.Recurrence.Options1 = Month(oContact.Anniversary) - 1
                aev.Recurrence.Options2 = oContact.Anniversary.Day
                aev.Recurrence.OccurencesNo = 0
                aev.Recurrence.EndDate = Date.FromOADate(0)
                ' saveEventDate below is called with aev.ID as it stands after this Add.
                ae.Add(aev)

                EventDate1 = aev.StartDate
                ' The loop starts at the original anniversary date, which may lie in the past, and
                ' stops before the date fifty years later. A start of 15 March 2000 saves 2000
                ' through 2049, fifty dates in all. For a 29 February start, AddYears(1) moves to
                ' 28 February, and every later year stays on the 28th.
                While EventDate1 < aev.StartDate.AddYears(50)
                    saveEventDate(aev.ID, EventDate1)
                    EventDate1 = EventDate1.AddYears(1)
                End While
            End If

            ' The birthday block mirrors the anniversary block with type "B" and the Birthdays
            ' folder. It runs independently, so a contact can get both events, one, or none.
            If oContact.BirthDate <> Date.FromOADate(0) Then
                aev.LinkID = oContact.ID
                aev.EType = "B"
                If oContact.FirstName <> "" Or oContact.LastName <> "" Then
                    aev.EventText = oContact.FirstName & IIf(oContact.MI <> "", " ", "") & oContact.MI & " " & oContact.LastName & "'s Birthday"
                Else
                    aev.EventText = oContact.Company & "'s Birthday"
                End If
                ' A missing Birthdays folder also rolls back and returns 0, even if the
                ' anniversary event was already added in this call.
                aev.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Birthdays'")
                If aev.FolderID <= 0 Then trans.Rollback() : Return 0
                aev.Reminder = 0
                aev.StartDate = CDate(Format(oContact.BirthDate, "Short Date"))
                aev.EndDate = aev.StartDate
                aev.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                aev.Recurrence.SubType = 0
                ' This uses the same zero-based month and day encoding as the anniversary
                ' recurrence.
                aev.Recurrence.Options1 = Month(oContact.BirthDate) - 1
                aev.Recurrence.Options2 = oContact.BirthDate.Day
                aev.Recurrence.OccurencesNo = 0
                aev.Recurrence.EndDate = Date.FromOADate(0)
                ae.Add(aev)

                EventDate = aev.StartDate
                ' This uses the same fifty-year loop with its own date variable, starting from the
                ' birthday itself.
                While EventDate < aev.StartDate.AddYears(50)
                    saveEventDate(aev.ID, EventDate)
                    EventDate = EventDate.AddYears(1)
                End While
            End If

            ' The commit comes only after both event blocks, so the contact insert is not
            ' committed until event creation has finished without an exception or an early return.
            trans.Commit()
            oContact.DateLastUpdate = Now
            ' The flags are reset only after a successful commit, so a failed add leaves the
            ' contact's flags as they were.
            oContact.ResetFlags()
        Catch ex As Exception
            ' The rethrown exception carries only the original message with a "CContact Add: "
            ' prefix. The original exception type and stack trace are not attached.
            trans.Rollback() : Throw New Exception("CContact Add: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
        ' This returns the identity read after the insert, and is reached only when no early
        ' return or exception occurred.
        Return ID
    End Function
End Class
