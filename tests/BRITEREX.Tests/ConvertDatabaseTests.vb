Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CSession.convertDatabase: an older database file, here a copy of BRITEREXEmpty.mdb filled
''' through the library, becomes a new copy of the empty one holding its rows, the old file kept
''' beside it as NAME_old.mdb.
''' </summary>
Public Class ConvertDatabaseTests
    ''' <summary>
    ''' Runs the SQL on a new command and connection of its own, so it reads whatever is stored in
    ''' that session's file, and returns the scalar as an Integer.
    ''' </summary>
    Private Shared Function Count(ByVal session As CSession, ByVal sql As String) As Integer
        Dim command As New CAMFADO.Command(CAMFADO.ADOMODE.OleDb)
        command.Connection = session.Connect2Database()
        command.CommandText = sql
        Return CInt(command.ExecuteScalar())
    End Function

    <Fact>
    Public Sub CopiesTheRowsIntoANewDatabaseAndKeepsTheOldFile()
        Dim file = Databases.NewDatabase()
        Dim old = Databases.OpenSession(file)
        Dim folders As New CFolders(old)
        Dim work = folders.Add(New CFolder With {.Name = "Work", .ParentID = 1, .ItemsType = CFolder.FolderType.FT_CONTACTS})
        folders.Add(New CFolder With {.Name = "Clients", .ParentID = work, .ItemsType = CFolder.FolderType.FT_CONTACTS})
        Call New CCategories(old).Add(New CCategory With {.Name = "Family"})
        ' The birthday's yearly recurrence comes first in both files, so the old recurrence IDs are not the new ones.
        Call New CContacts(old).Add(New CContact With {.FolderID = work, .FirstName = "Ann", .LastName = "Lee", .BirthDate = #4/2/1980#})
        ' The weekly task and the daily event are expected to carry REC_Type 2 and 1 in the
        ' converted Recurrences table.
        Call New CTasks(old).Add(New CTask With {.FolderID = 2, .Name = "Pay bills", .Recurrence = New CRecurrence With {.RType = CRecurrence.RecurrenceType.REC_WEEKLY, .Options1 = 1, .EndDate = Date.FromOADate(0)}})
        Call New CEvents(old).Add(New CEvent With {.FolderID = 4, .EventText = "Standup", .StartDate = #3/4/2024 9:00:00 AM#, .EndDate = #3/4/2024 9:15:00 AM#, .Recurrence = New CRecurrence With {.RType = CRecurrence.RecurrenceType.REC_DAILY, .Options1 = 1, .EndDate = Date.FromOADate(0)}})
        ' Without a recurrence, the event must come out with EVE_RecurrenceID=0.
        Call New CEvents(old).Add(New CEvent With {.FolderID = 4, .EventText = "Meeting", .StartDate = #3/5/2024 10:00:00 AM#, .EndDate = #3/5/2024 11:00:00 AM#})
        Call New CNotes(old).Add(New CNote With {.FolderID = 3, .Title = "Idea", .Text = "Write it down"})
        Call New CAlarms(old).Add(New CAlarm With {.FolderID = 5, .Text = "Wake up", .StartDate = #3/5/2024 7:00:00 AM#})
        Call New CUsers(old).Add(New CUser With {.Name = "Bob", .Rights = 2})

        Using boxes As New MessageBoxes()
            ' The conversion reports through exactly one message box, which asks for a restart.
            Call New CSession().convertDatabase(file, "")
            Assert.Equal("Please, restart the application in order to complete the conversion!", Assert.Single(boxes.Texts))
        End Using

        Dim converted = Databases.OpenSession(file)
        ' The backup sits beside the file, so BRITEREXab.mdb gets BRITEREXab_old.mdb.
        Dim backup = Databases.OpenSession(Path.Combine(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file) & "_old.mdb"))
        For Each check In {"Folders WHERE FLD_Name='Clients' AND FLD_ParentID IN (SELECT FLD_ID FROM Folders WHERE FLD_Name='Work' AND FLD_ParentID=1)",
                           "Categories WHERE CAT_Name='Family'", "Contacts WHERE CNT_LastName='Lee' AND CNT_FolderID IN (SELECT FLD_ID FROM Folders WHERE FLD_Name='Work')",
                           "Tasks WHERE TSK_Name='Pay bills' AND TSK_FolderID=2 AND TSK_RecurrenceID IN (SELECT REC_ID FROM Recurrences WHERE REC_Type=2)",
                           "Events WHERE EVE_Text='Meeting' AND EVE_FolderID=4 AND EVE_RecurrenceID=0",
                           "Events WHERE EVE_Text='Standup' AND EVE_RecurrenceID IN (SELECT REC_ID FROM Recurrences WHERE REC_Type=1)",
                           "Notes WHERE NOT_Title='Idea' AND NOT_FolderID=3", "Alarms WHERE ALA_Text='Wake up' AND ALA_FolderID=5", "Users WHERE USR_Name='Bob'"}
            ' Each check must match exactly one row in both the converted file and the backup, and
            ' the check text becomes the assertion message.
            Assert.True(1 = Count(converted, "SELECT COUNT(*) FROM " & check), check)
            Assert.True(1 = Count(backup, "SELECT COUNT(*) FROM " & check), check)
        Next
    End Sub

    <Fact>
    Public Sub ReportsARowThatCannotBeConvertedAndCopiesTheOtherTables()
        Dim file = Databases.NewDatabase()
        Dim old = Databases.OpenSession(file)
        Call New CContacts(old).Add(New CContact With {.FolderID = 999, .LastName = "Lee"})
        Call New CNotes(old).Add(New CNote With {.FolderID = 3, .Title = "Idea"})
        Using boxes As New MessageBoxes()
            Call New CSession().convertDatabase(file, "")
            Assert.StartsWith("Some data could not be converted!", Assert.Single(boxes.Texts))
        End Using
        Assert.Equal(1, Count(Databases.OpenSession(file), "SELECT COUNT(*) FROM Notes WHERE NOT_Title='Idea'"))
    End Sub

    <Fact>
    Public Sub ReportsAFileThatCannotBeOpened()
        Using boxes As New MessageBoxes()
            ' A missing file produces one message box instead of an exception.
            Call New CSession().convertDatabase(Path.Combine(Path.GetTempPath(), "BRITEREXMissing.mdb"), "")
            Assert.Equal("There is problem opening this database!", Assert.Single(boxes.Texts))
        End Using
    End Sub
End Class
