Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CFolders on a fresh database (main folders 1 Contacts to 8 Expenses, then 9 Birthdays and 10
''' Anniversaries under 4 Events): writing, the loads and lookups, and the journal clean-up.
''' </summary>
Public Class FoldersTests
    Private ReadOnly s As CSession = Databases.OpenSession()
    Private ReadOnly folders As New CFolders(s)

    ''' <summary>
    ''' Every folder made by this helper is of journal type; Add returns the new folder's ID.
    ''' </summary>
    Private Function Add(ByVal name As String, ByVal parent As Integer, Optional ByVal description As String = "") As Integer
        Return folders.Add(New CFolder With {.Name = name, .ParentID = parent, .ItemsType = CFolder.FolderType.FT_JOURNAL, .Description = description})
    End Function

    ''' <summary>
    ''' The names keep the order a load returns, so the expected strings also check ordering, here
    ''' by name.
    ''' </summary>
    Private Function Names() As String
        Return String.Join(",", folders.Cast(Of CFolder).Select(Function(f) f.Name))
    End Function

    <Fact>
    Public Sub AddUpdateLoadDelete()
        Dim id = Add("Work", 1)
        Dim f = folders.Load(id)
        ' The FT_JOURNAL type reads back as 8, which differs from the main journal folder's ID of
        ' 7 checked below.
        Assert.Equal({"Work", "1", "8", "False"}, {f.Name, CStr(f.ParentID), CStr(f.ItemsType), CStr(f._Protected)})
        f.Name = "Home"
        f.Options = 3
        f._Protected = True
        folders.updateFolder(f)
        f = folders.Load(id)
        Assert.Equal({"Home", "3", "True"}, {f.Name, CStr(f.Options), CStr(f._Protected)})
        folders.delete(id)
        Assert.Null(folders.Load(id))
    End Sub

    <Fact>
    Public Sub LoadsAndFinds()
        ' Tree built here: a under Events (4), b and c under a, and d under b.
        Dim a = Add("A", 4), b = Add("B", a), c = Add("C", a), d = Add("D", b)
        Assert.True(folders.LoadRootFolders(Nothing))
        Assert.Equal("Alarms,Contacts,Events,Expenses,Journal,Mail,Notes,Tasks", Names())
        Assert.True(folders.LoadChildFolders(Nothing, 4))
        Assert.Equal("A,Anniversaries,Birthdays", Names())
        Assert.True(folders.LoadFoldersWithCriteria("FLD_Name LIKE 'b%'"))
        Assert.Equal("B,Birthdays", Names())
        Dim walk As New CFolders(s)
        ' The result starts with a comma, lists the folder itself, then descends depth first, so
        ' d, under b, comes before c.
        Assert.Equal($",{a},{b},{d},{c}", walk.LoadChildFolderRecursive(a))
        Assert.Equal($",{b},{d}", walk.LoadChildFolderRecursive(b))
        Assert.Equal("Events", folders.GetRoot4Folder(a).Name)
        ' For d the expected folder is its parent B, not Events; for a main folder such as 4 it is
        ' the folder itself.
        Assert.Equal("B", folders.GetRoot4Folder(d).Name)
        Assert.Equal("Events", folders.GetRoot4Folder(4).Name)
        Assert.Equal(c, folders.GetFolderIDByCriteria("FLD_Name='c'"))
        ' Misses give different values: -1 here, 0 from FindFolderByName and an empty name from
        ' GetFolderName.
        Assert.Equal(-1, folders.GetFolderIDByCriteria("FLD_Name='x'"))
        Assert.Equal(CLng(d), folders.FindFolderByName("D"))
        Assert.Equal(0L, folders.FindFolderByName("x"))
        Assert.Equal(7, folders.GetMainFolderID(CFolder.FolderType.FT_JOURNAL))
        ' No main folder is expected for items type 5.
        Assert.Equal(0, folders.GetMainFolderID(5))
        Assert.Equal({"Birthdays", ""}, {folders.GetFolderName(9), folders.GetFolderName(99)})
    End Sub

    <Fact>
    Public Sub DeletesEmptyJournalMonthsThenYears()
        ' Year 2024 holds only an empty month, while the month under 2025 receives a journal
        ' entry.
        Dim y1 = Add("2024", 7, "Year"), m1 = Add("01 January", y1, "Month")
        Dim y2 = Add("2025", 7, "Year"), m2 = Add("02 February", y2, "Month")
        Dim journals As New CJournals(s)
        journals.Add(New CJournal With {.FolderID = m2, .Name = "Day", .JournalDate = #2/1/2025#})
        Dim cmd = Items.CallerCommand(s)
        ' Months go first, so 2024, once its only month is gone, is empty when the years are
        ' checked.
        folders.DeleteEmptyFoldersMonth(cmd)
        folders.DeleteEmptyFoldersYear(cmd)
        ' Both deletions run in this command's transaction, which is committed before the check.
        cmd.Transaction.Commit()
        folders.LoadFoldersWithCriteria("FLD_ParentID IN (7," & y1 & "," & y2 & ")")
        Assert.Equal("02 February,2025", Names())
    End Sub
End Class
