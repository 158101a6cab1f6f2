Imports IxlaVik.BRITEREXComponents

''' <summary>
''' Journals (CJournals) on a copy of BRITEREXEmpty.mdb: entries are filed in year and month
''' folders under the seeded main journal folder (7).
''' </summary>
Public Class JournalsTests
    Private ReadOnly Session As CSession = Databases.OpenSession()
    Private ReadOnly Journals As New CJournals(Session)
    Private ReadOnly Folders As New CFolders(Session)

    ''' <summary>
    ''' No FolderID is set, so Add picks the month folder from JournalDate; FolderID2 is the string
    ''' "3", which LoadJournal4DateFolder matches with folder 3.
    ''' </summary>
    Private Function AddJournal(ByVal day As Date, Optional ByVal name As String = "Day", Optional ByVal category As Long = 0) As CJournal
        Dim journal As New CJournal With {.Text = "<b>Hi</b> there " & day.Day, .JournalDate = day, .Name = name, .CategoryID = category, .FolderID2 = "3"}
        Assert.Equal(Journals.Add(journal), journal.ID)
        Return journal
    End Function

    Private Function FolderID(ByVal name As String) As Integer
        ' Gives -1 when no folder has that name.
        Return Folders.GetFolderIDByCriteria("FLD_Name='" & name & "'")
    End Function

    <Fact>
    Public Sub AddFilesUnderYearAndMonthFolders()
        Dim first = AddJournal(#3/5/2024#)
        ' new_folder is expected True after the first entry of a month, whose year and month
        ' folders had to be created.
        Assert.True(Journals.new_folder)
        Dim month = Folders.Load(first.FolderID)
        Dim year = Folders.Load(month.ParentID)
        Assert.Equal({"03 March", "Month", "2024", "Year"}, {month.Name, month.Description, year.Name, year.Description})
        Assert.Equal(7, year.ParentID)
        ' A second entry in the same month reuses that month's folder.
        Assert.Equal(first.FolderID, AddJournal(#3/9/2024#).FolderID)
        Dim loaded = Journals.Load(first.ID)
        ' The name reads back with a trailing space, and the plain text drops the HTML tags.
        Assert.Equal({"Day ", "Hi there 5"}, {loaded.Name, loaded.GetPlainText()})
        Assert.Equal(#3/5/2024#, loaded.JournalDate)
    End Sub

    <Fact>
    Public Sub UpdateMovesToAMonthFolderAndDropsTheEmptiedOne()
        Dim journal = AddJournal(#3/5/2024#)
        Dim year = FolderID("2024")
        journal.JournalDate = #4/2/2024#
        Journals.Update(journal)
        ' Moving to April drops the emptied March folder and files the entry under the existing
        ' 2024 year folder.
        Assert.Equal(-1, FolderID("03 March"))
        Assert.Equal(FolderID("04 April"), journal.FolderID)
        Assert.Equal(year, Folders.Load(journal.FolderID).ParentID)
        Assert.Equal(#4/2/2024#, Journals.Load(journal.ID).JournalDate)
    End Sub

    <Fact>
    Public Sub AddAndUpdateFileUnderTheMonthFolderOfTheEntrysYear()
        AddJournal(#1/5/2024#)
        Dim entry = AddJournal(#2/5/2025#)
        Dim added = AddJournal(#1/7/2025#)
        entry.JournalDate = #1/9/2025#
        Journals.Update(entry)
        ' Each year gets its own January folder: the 2025 entries, one added and one moved, must
        ' not land in the 2024 January folder of the same name.
        Assert.Equal({"2025", "2025"}, {added, entry}.Select(Function(j) Folders.GetFolderName(Folders.Load(j.FolderID).ParentID)))
    End Sub

    <Fact>
    Public Sub DeleteDropsTheFoldersOfTheLastEntry()
        Dim first = AddJournal(#3/5/2024#)
        Dim second = AddJournal(#3/9/2024#)
        ' The month still holds the second entry, so its folder stays.
        Journals.Delete(first.ID)
        Assert.Null(Journals.Load(first.ID))
        Assert.Equal(second.FolderID, FolderID("03 March"))
        Journals.Delete(second.ID)
        ' Deleting the last entry removes both the month and the year folder.
        Assert.Equal({-1, -1}, {FolderID("03 March"), FolderID("2024")})
    End Sub

    <Fact>
    Public Sub LoadsByDateFolderAndCriteria()
        Dim first = AddJournal(#3/5/2024#, "Alpha")
        Dim second = AddJournal(#3/5/2024#, "Beta")
        AddJournal(#3/9/2024#, "Gamma")
        ' Two entries share the day; the later-added one is returned while both are loaded into
        ' the collection.
        Assert.Equal(second.ID, Journals.LoadJournal4Date(#3/5/2024#).ID)
        Assert.Equal(2, Journals.Count)
        Assert.Equal(second.ID, Journals.LoadJournal4DateFolder(#3/5/2024#, 3).ID)
        ' Folder 4 does not match the FolderID2 value 3 set by AddJournal.
        Assert.Null(Journals.LoadJournal4DateFolder(#3/5/2024#, 4))
        Journals.LoadJournal4Folder(first.FolderID)
        Assert.Equal(3, Journals.Count)
        Assert.Equal(first.ID, Journals.LoadJournalWithCriteria("JOR_Name like 'alpha%'").ID)
        ' One date per entry, in date order, followed by an empty Date element.
        Assert.Equal({#3/5/2024#, #3/5/2024#, #3/9/2024#, Nothing}, Journals.GetUsedDate())
    End Sub

    <Theory>
    <InlineData("2024-03-14", "", "2024-03-15")>
    <InlineData("2024-03-31", "", "2024-04-01")>
    <InlineData("2024-03-31", "2024-04-01", "2024-04-02")>
    Public Sub FindsTheDayAfterTheLastEntryOfAMonth(ByVal last As Date, ByVal nextMonth As String, ByVal expected As Date)
        Dim journal = AddJournal(last)
        If nextMonth <> "" Then AddJournal(CDate(nextMonth))
        ' The result is the day after the month's last entry: the 14th gives the 15th, the 31st
        ' rolls into the next month, and when that day already has an entry the result moves on,
        ' here to the 2nd. The folder and year-month overloads agree.
        Assert.Equal(expected, Journals.LoadJournal4MaxDate(journal.FolderID))
        Assert.Equal(expected, Journals.LoadJournal4MaxDate(2024, 3))
    End Sub

    <Fact>
    Public Sub AMonthWithoutEntriesGivesNow()
        ' A year folder stands for its year's current month, here one without entries.
        Dim journal = AddJournal(New Date(2024, Today.Month Mod 12 + 1, 5))
        ' Month Mod 12 + 1 turns 12 into 1, so the entry never lands in the current month; only
        ' the date part is compared, as the result carries the time of day.
        Assert.Equal(Today, Journals.LoadJournal4MaxDate(2024, Today.Month).Date)
        Assert.Equal(Today, Journals.LoadJournal4MaxDate(Folders.Load(journal.FolderID).ParentID).Date)
    End Sub

    <Theory>
    <InlineData("JOR_Name")>
    <InlineData("JOR_CategoryID")>
    Public Sub StepsThroughAFolder(ByVal orderBy As String)
        Dim categories As New CCategories(Session)
        For Each name In {"C", "B", "A"}
            categories.Add(New CCategory With {.Name = name})
        Next
        Dim b = AddJournal(#3/5/2024#, "B", 2)
        Dim c = AddJournal(#3/6/2024#, "C", 1)
        Dim a = AddJournal(#3/7/2024#, "A", 3)
        ' Entry c has category 1, b has 2 and a has 3, so under JOR_CategoryID the expected A, B,
        ' C order runs against the numeric category IDs.
        Assert.Equal(a.ID, Journals.GotoFirst(b, orderBy).ID)
        Assert.Equal(c.ID, Journals.GotoLast(b, orderBy).ID)
        Assert.Equal(c.ID, Journals.GotoNext(b, orderBy).ID)
        Assert.Equal(a.ID, Journals.GotoPrevious(b, orderBy).ID)
        Assert.Null(Journals.GotoNext(c, orderBy))
    End Sub

    <Fact>
    Public Sub SavesToFile()
        Dim category = New CCategories(Session).Add(New CCategory With {.Name = "Travel"})
        AddJournal(#3/5/2024#, category:=category)
        ' An empty criterion is expected to load the entry, so the collection holds something to
        ' save.
        Journals.LoadJournalWithCriteria("")
        Dim file = Path.GetTempFileName()
        Assert.True(Journals.Save2File(Journals, file))
        ' The one entry gives its plain text, month folder name, category name and short date,
        ' followed by two empty lines.
        Assert.Equal({"Text:   Hi there 5", "Folder:   03 March", "Category:   Travel", "Date:   " & #3/5/2024#.ToShortDateString(), "", ""}, IO.File.ReadAllLines(file))
    End Sub
End Class
