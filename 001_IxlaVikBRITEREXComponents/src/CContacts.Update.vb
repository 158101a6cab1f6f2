' Holds the update half of the contact collection: Update writes one CContact back to its Contacts
' row and then creates, changes or removes the linked yearly anniversary and birthday events so
' the calendar matches the contact's dates. One connection and transaction are opened first and
' threaded through the shared command object, which is also handed to the event-lookup and delete
' calls so they run inside the same transaction. The anniversary pass always runs before the
' birthday pass, and an early return from either skips the commit. Callers must pass a contact
' whose ID already exists, since the row is matched by CNT_ID only.
Partial Public Class CContacts
    Inherits CAMFCollection

#Region " Methods "

#Region " Update Methods "


    ''' <summary>
    ''' Saves every column of the contact row matching CNT_ID, then keeps the contact's yearly
    ''' anniversary and birthday events in step, all on one connection and transaction. A missing
    ''' protected Anniversaries or Birthdays folder rolls it all back and returns False. Any
    ''' exception is rethrown as a plain Exception whose message starts with "CContact Update: ".
    ''' </summary>
    Public Function Update(ByVal oContact As CContact) As Boolean
        ' The command wrapper is built for the session's AdoMode, and GetAdoType below maps each
        ' OleDbType to the matching type for that mode, so the same parameter code serves
        ' whichever provider the session uses.
        Dim cmd As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Dim oConn As Object
        Dim oTransaction As Object = Nothing
        Try
            ' Attaching both the connection and the transaction to cmd matters because cmd is
            ' later passed to the event lookup and delete helpers, which therefore read and write
            ' within this transaction.
            oConn = m_Session.Connect2Database()
            oTransaction = oConn.BeginTransaction()
            cmd.InnerCommand = oConn.CreateCommand()
            cmd.Connection = oConn
            cmd.Transaction = oTransaction
            ' The rights check runs only after the transaction has begun; for a data-viewer
            ' session a message box is shown and Exit Function returns the default False with
            ' nothing written.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            ' Every editable column is overwritten, not just changed ones, so the caller must
            ' supply a fully loaded contact or blank fields will be saved over existing data.
            Dim sSQL As String = "UPDATE Contacts  SET " & _
            "CNT_FolderID=?," & _
            "CNT_CategoryID=?," & _
            "CNT_LastName=?," & _
            "CNT_FirstName=?," & _
            "CNT_MI=?," & _
            "CNT_Suffix=?," & _
            "CNT_Dear=?," & _
            "CNT_Address=?," & _
            "CNT_City=?," & _
            "CNT_State=?," & _
            "CNT_Country=?," & _
            "CNT_PostalCode=?," & _
            "CNT_Region=?," & _
            "CNT_Phone=?," & _
            "CNT_MobilePhone=?," & _
            "CNT_Email=?," & _
            "CNT_URL=?," & _
            "CNT_JobTitle=?," & _
            "CNT_BirthDate=?," & _
            "CNT_Anniversary=?," & _
            "CNT_Company=?," & _
            "CNT_WorkAddress=?," & _
            "CNT_WorkCity=?," & _
            "CNT_WorkState=?," & _
            "CNT_WorkCountry=?," & _
            "CNT_WorkPostalCode=?," & _
            "CNT_WorkRegion=?," & _
            "CNT_WorkPhone=?," & _
            "CNT_WorkExtension=?," & _
            "CNT_WorkFax=?," & _
            "CNT_WorkEmail=?," & _
            "CNT_WorkURL=?," & _
            "CNT_WorkDepartment=?," & _
            "CNT_WorkOffice=?," & _
            "CNT_Profession=?," & _
            "CNT_AssistantName=?," & _
            "CNT_LastMeetingDate=?," & _
            "CNT_ReferredBy=?," & _
            "CNT_Notes=?," & _
            "CNT_CustomField1=?," & _
            "CNT_CustomField2=?," & _
            "CNT_DateLastUpdate=?," & _
            "CNT_DefaultPhone=?," & _
            "CNT_Image1=?," & _
            "CNT_Image2=?," & _
            "CNT_ColorCodingID=?" & _
            " WHERE " & _
            " CNT_ID=?"
            ' Parameters are added below in exactly the order of the ? markers; the placeholders
            ' carry no names, so reordering either the SET list or the Add calls would shift
            ' values into the wrong columns.
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.Add("FolderID", cmd.GetAdoType(OleDb.OleDbType.BigInt)).Value = oContact.FolderID
            cmd.Parameters.Add("CategoryID", cmd.GetAdoType(OleDb.OleDbType.BigInt)).Value = oContact.CategoryID
            cmd.Parameters.Add("LastName", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.LastName
            cmd.Parameters.Add("FirstName", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.FirstName
            cmd.Parameters.Add("MI", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.MI
            cmd.Parameters.Add("Suffix", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Suffix
            cmd.Parameters.Add("Dear", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Dear
            cmd.Parameters.Add("Address", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Address
            cmd.Parameters.Add("City", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.City
            cmd.Parameters.Add("State", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.State
            cmd.Parameters.Add("Country", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Country
            cmd.Parameters.Add("PostalCode", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.PostalCode
            cmd.Parameters.Add("Region", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Region
            cmd.Parameters.Add("Phone", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Phone
            cmd.Parameters.Add("MobilePhone", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.MobilePhone
            cmd.Parameters.Add("Email", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Email
            cmd.Parameters.Add("URL", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.URL
            cmd.Parameters.Add("JobTitle", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.JobTitle
            ' BirthDate, Anniversary and LastMeetingDate are written as given, so the
            ' Date.FromOADate(0) value used later as the no-date marker is stored as a real date
            ' rather than as a null.
            cmd.Parameters.Add("BirthDate", cmd.GetAdoType(OleDb.OleDbType.Date)).Value = oContact.BirthDate
            cmd.Parameters.Add("Anniversary", cmd.GetAdoType(OleDb.OleDbType.Date)).Value = oContact.Anniversary
            cmd.Parameters.Add("Company", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Company
            cmd.Parameters.Add("WorkAddress", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkAddress
            cmd.Parameters.Add("WorkCity", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkCity
            cmd.Parameters.Add("WorkState", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkState
            cmd.Parameters.Add("WorkCountry", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkCountry
            cmd.Parameters.Add("WorkPostalCode", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkPostalCode
            cmd.Parameters.Add("WorkRegion", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkRegion
            cmd.Parameters.Add("WorkPhone", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkPhone
            cmd.Parameters.Add("WorkExtension", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkExtension
            cmd.Parameters.Add("WorkFax", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkFax
            cmd.Parameters.Add("WorkEmail", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkEmail
            cmd.Parameters.Add("WorkURL", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkURL
            cmd.Parameters.Add("WorkDepartment", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkDepartment
            cmd.Parameters.Add("WorkOffice", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.WorkOffice
            cmd.Parameters.Add("Profession", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.Profession
            cmd.Parameters.Add("AssistantName", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.AssistantName
            cmd.Parameters.Add("LastMeetingDate", cmd.GetAdoType(OleDb.OleDbType.Date)).Value = oContact.LastmeetingDate
            cmd.Parameters.Add("ReferredBy", cmd.GetAdoType(OleDb.OleDbType.VarChar)).Value = oContact.ReferredBy
            cmd.Parameters.Add("Notes", cmd.GetAdoType(OleDb.OleDbType.LongVarChar)).Value = oContact.Notes
            cmd.Parameters.Add("CustomField1", cmd.GetAdoType(OleDb.OleDbType.LongVarChar)).Value = oContact.CustomField1
            cmd.Parameters.Add("CustomField2", cmd.GetAdoType(OleDb.OleDbType.LongVarChar)).Value = oContact.CustomField2
            ' The stored last-update time comes from the clock here, not from the contact object,
            ' whatever value the caller had set.
            cmd.Parameters.Add("DateLastUpdate", cmd.GetAdoType(OleDb.OleDbType.Date)).Value = Now
            cmd.Parameters.Add("DefaultPhone", cmd.GetAdoType(OleDb.OleDbType.BigInt)).Value = oContact.DefaultPhoneNo
            ' A missing photo and a zero-length array are treated alike: both store DBNull, so
            ' passing an empty array clears the image column.
            If oContact.Photo1 Is Nothing Then
                cmd.Parameters.Add("Photo1", cmd.GetAdoType(OleDb.OleDbType.LongVarBinary)).Value = System.DBNull.Value
            Else
                If oContact.Photo1.Length = 0 Then
                    cmd.Parameters.Add("Photo1", cmd.GetAdoType(OleDb.OleDbType.LongVarBinary)).Value = System.DBNull.Value
                Else
                    cmd.Parameters.Add("Photo1", cmd.GetAdoType(OleDb.OleDbType.LongVarBinary)).Value = oContact.Photo1
                End If
            End If
            If oContact.Photo2 Is Nothing Then
                cmd.Parameters.Add("Photo2", cmd.GetAdoType(OleDb.OleDbType.LongVarBinary)).Value = System.DBNull.Value
            Else
                If oContact.Photo2.Length = 0 Then
                    cmd.Parameters.Add("Photo2", cmd.GetAdoType(OleDb.OleDbType.LongVarBinary)).Value = System.DBNull.Value
                Else
                    cmd.Parameters.Add("Photo2", cmd.GetAdoType(OleDb.OleDbType.LongVarBinary)).Value = oContact.Photo2
                End If
            End If
            ' ColorCodingID is the last SET value; the ID added next must stay last because it
            ' feeds the WHERE clause.
            cmd.Parameters.Add("ColorCoding", cmd.GetAdoType(OleDb.OleDbType.BigInt)).Value = oContact.ColorCodingID
            cmd.Parameters.Add("ID", cmd.GetAdoType(OleDb.OleDbType.BigInt)).Value = oContact.ID
            ' The affected-row count is not read, so a CNT_ID that matches no row still carries on
            ' to the event syncing below.
            cmd.ExecuteNonQuery()
            Dim oEvent As New CEvent
            Dim oEvents As New CEvents(m_Session)
            Dim oFolders As New CFolders(m_Session)
            Dim eventID As Long = 0
            Dim folderID As Integer
            ' A result of -1 is treated as the protected Anniversaries folder not existing, which
            ' rolls everything back, including the contact row just updated.
            folderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Anniversaries'")
            If folderID <> -1 Then
                ' The lookup gets cmd so it sees this transaction's state; a returned 0 is read as
                ' no anniversary event yet for this contact in that folder.
                eventID = oEvents.GetEventIDAnniversaryBirthDate("A", oContact.ID, folderID, cmd)
                ' Date.FromOADate(0), 30 December 1899, acts as the marker for no date; any other
                ' anniversary means an event should exist.
                If oContact.Anniversary <> Date.FromOADate(0) Then
                    If eventID = 0 Then
                        oEvent.LinkID = oContact.ID
                        oEvent.EType = "A"
                        If oContact.FirstName <> "" Or oContact.LastName <> "" Then
                            ' The label joins first name, middle initial and last name, adding the
                            ' space before the initial only when there is one: "Ann", "B", "Lee"
                            ' gives "Ann B Lee's Anniversary", and an empty initial gives "Ann
                            ' Lee's Anniversary".
                            oEvent.EventText = oContact.FirstName & IIf(oContact.MI <> "", " ", "") & oContact.MI & " " & oContact.LastName & "'s Anniversary"
                        Else
                            oEvent.EventText = oContact.Company & "'s Anniversary"
                        End If
                        ' The folder is looked up a second time with the same criteria, and here
                        ' any value of zero or below aborts, a stricter test than the -1 check
                        ' above.
                        oEvent.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Anniversaries'")
                        If oEvent.FolderID <= 0 Then
                            oTransaction.Rollback()
                            Return False
                        End If
                        oEvent.Reminder = 0
                        ' Format yields a string that is converted back to a Date under the
                        ' current culture's short date pattern, which is how the time of day is
                        ' dropped.
                        oEvent.StartDate = Format(oContact.Anniversary, "Short Date") 'set date only
                        ' The event spans exactly one day, for example 15 June 00:00 to 16 June
                        ' 00:00.
                        oEvent.EndDate = oEvent.StartDate.AddDays(1)
                        oEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                        oEvent.Recurrence.SubType = 0
                        ' Options1 holds a zero-based month and Options2 the day of month, so an
                        ' anniversary on 15 June gives Options1 = 5 and Options2 = 15.
                        oEvent.Recurrence.Options1 = Month(oContact.Anniversary) - 1
                        oEvent.Recurrence.Options2 = oContact.Anniversary.Day
                        ' Zero occurrences together with the no-date end marker leaves the yearly
                        ' recurrence with no end.
                        oEvent.Recurrence.OccurencesNo = 0
                        oEvent.Recurrence.EndDate = Date.FromOADate(0)
                        oEvents.Add(oEvent)
                    Else
                        ' An existing event is reloaded and only its timing and recurrence are
                        ' reset; its text, folder and link are left as stored, so a renamed
                        ' contact keeps the old event label.
                        oEvent = oEvents.Load(eventID)
                        oEvent.Reminder = 0
                        oEvent.StartDate = Format(oContact.Anniversary, "Short Date") 'set date only
                        oEvent.EndDate = oEvent.StartDate.AddDays(1)
                        oEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                        oEvent.Recurrence.SubType = 0
                        oEvent.Recurrence.Options1 = Month(oContact.Anniversary) - 1
                        oEvent.Recurrence.Options2 = oContact.Anniversary.Day
                        oEvent.Recurrence.OccurencesNo = 0
                        oEvent.Recurrence.EndDate = Date.FromOADate(0)
                        oEvents.Update(oEvent)
                    End If
                Else
                    ' This branch runs when the anniversary is cleared; eventID may be 0 here, and
                    ' the delete is attempted only when Load returns an event for that ID.
                    If oEvents.Load(eventID) IsNot Nothing Then
                        oEvents.DeleteByLinkAndFolder("A", oContact.ID, folderID, oEvents.Load(eventID), cmd)
                    End If
                End If
            Else
                oTransaction.Rollback()
                Return False
            End If
            ' The birthday pass mirrors the anniversary pass step for step, using type "B" and the
            ' protected Birthdays folder; reaching it means the anniversary pass did not abort.
            folderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Birthdays'")
            If folderID <> -1 Then
                ' eventID is overwritten here, so from this point it refers only to the birthday
                ' event.
                eventID = oEvents.GetEventIDAnniversaryBirthDate("B", oContact.ID, folderID, cmd)
                If oContact.BirthDate <> Date.FromOADate(0) Then
                    If eventID = 0 Then
                        oEvent.LinkID = oContact.ID
                        oEvent.EType = "B"
                        If oContact.FirstName <> "" Or oContact.LastName <> "" Then
                            ' Same naming rule as the anniversary label: "Ann", "B", "Lee" gives
                            ' "Ann B Lee's Birthday".
                            oEvent.EventText = oContact.FirstName & IIf(oContact.MI <> "", " ", "") & oContact.MI & " " & oContact.LastName & "'s Birthday"
                        Else
                            oEvent.EventText = oContact.Company & "'s Birthday"
                        End If
                        oEvent.FolderID = oFolders.GetFolderIDByCriteria("FLD_Protected=1 and FLD_Name='Birthdays'")
                        If oEvent.FolderID <= 0 Then
                            oTransaction.Rollback()
                            Return False
                        End If
                        oEvent.Reminder = 0
                        oEvent.StartDate = Format(oContact.BirthDate, "Short Date") 'set date only
                        oEvent.EndDate = oEvent.StartDate.AddDays(1)
                        oEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                        oEvent.Recurrence.SubType = 0
                        ' For a birthday on 3 January, Options1 = 0 and Options2 = 3.
                        oEvent.Recurrence.Options1 = Month(oContact.BirthDate) - 1
                        oEvent.Recurrence.Options2 = oContact.BirthDate.Day
                        oEvent.Recurrence.OccurencesNo = 0
                        oEvent.Recurrence.EndDate = Date.FromOADate(0)
                        oEvents.Add(oEvent)
                    Else
                        oEvent = oEvents.Load(eventID)
                        oEvent.Reminder = 0
                        oEvent.StartDate = Format(oContact.BirthDate, "Short Date") 'set date only
                        oEvent.EndDate = oEvent.StartDate.AddDays(1)
                        oEvent.Recurrence.RType = CRecurrence.RecurrenceType.REC_YEARLY
                        oEvent.Recurrence.SubType = 0
                        oEvent.Recurrence.Options1 = Month(oContact.BirthDate) - 1
                        oEvent.Recurrence.Options2 = oContact.BirthDate.Day
                        oEvent.Recurrence.OccurencesNo = 0
                        oEvent.Recurrence.EndDate = Date.FromOADate(0)
                        oEvents.Update(oEvent)
                    End If
                Else
                    ' Clearing the birth date removes the linked birthday event when one can be
                    ' loaded for the found ID.
                    If oEvents.Load(eventID) IsNot Nothing Then
                        oEvents.DeleteByLinkAndFolder("B", oContact.ID, folderID, oEvents.Load(eventID), cmd)
                    End If
                End If
            Else
                oTransaction.Rollback()
                Return False
            End If
            ' The commit is reached only when both protected folders were found and no step threw,
            ' so the contact row and both events are saved together.
            oTransaction.Commit()
            ' The in-memory contact gets a fresh Now reading, which can differ slightly from the
            ' value written to CNT_DateLastUpdate earlier.
            oContact.DateLastUpdate = Now
            ' Flags are reset only after a successful commit, so a failed or rolled-back update
            ' leaves the contact's flags as they were.
            oContact.ResetFlags()
            Return True
        Catch ex As Exception
            ' oTransaction is still Nothing when connecting or BeginTransaction itself threw, so
            ' there is nothing to roll back in that case.
            If oTransaction IsNot Nothing Then
                oTransaction.Rollback()
            End If
            ' Only the message text is carried over; the original exception type and stack trace
            ' are not attached as an inner exception.
            Throw New Exception("CContact Update: " & ex.Message)
        Finally
            ' This only drops the local reference to the command wrapper once the function has
            ' finished, whichever way it exits.
            cmd = Nothing
        End Try
    End Function

#End Region

#End Region

End Class
