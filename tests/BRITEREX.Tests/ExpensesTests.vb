Imports IxlaVik.BRITEREXComponents

''' <summary>
''' Expenses (CExpenses) on a copy of BRITEREXEmpty.mdb, in the seeded Expenses folder (8) and a
''' folder under it.
''' </summary>
Public Class ExpensesTests
    Private Const ROOT As Integer = 8
    Private ReadOnly Session As CSession = Databases.OpenSession()
    ''' <summary>
    ''' Each load refills this one collection, so Titles reports only the latest load.
    ''' </summary>
    Private ReadOnly Expenses As New CExpenses(Session)

    ''' <summary>
    ''' All expenses fall in one month, on day 5 unless a day is given, so the report and search
    ''' ranges below cover every one of them.
    ''' </summary>
    Private Function AddExpense(ByVal title As String, ByVal cost As Decimal, ByVal reimbursed As Boolean, Optional ByVal folder As Integer = ROOT, Optional ByVal day As Integer = 5, Optional ByVal category As Long = 1) As CExpense
        Dim expense As New CExpense With {.FolderID = folder, .Title = title, .Description = title & " trip", .Cost = cost, .Reimbursed = reimbursed, .ExpDate = New Date(2024, 3, day), .CategoryID = category}
        ' Add must return the new ID and also store it on the object, since the tests go on to use
        ' expense.ID.
        Assert.Equal(Expenses.Add(expense), expense.ID)
        Return expense
    End Function

    ''' <summary>
    ''' Sorting the titles makes the comma list independent of the order a load returns rows in; an
    ''' empty collection gives an empty string.
    ''' </summary>
    Private Function Titles() As String
        Return String.Join(",", Expenses.Cast(Of CExpense).Select(Function(e) e.Title).OrderBy(Function(t) t))
    End Function

    Private Function SubFolder() As Integer
        Return New CFolders(Session).Add(New CFolder With {.Name = "Trips", .ParentID = ROOT, .ItemsType = CFolder.FolderType.FT_EXPENSES})
    End Function

    <Fact>
    Public Sub AddUpdateLoadDelete()
        Dim expense = AddExpense("Taxi", 12.5D, True)
        expense.Vendor = "Cabs"
        Expenses.Update(expense)
        Dim loaded = Expenses.Load(expense.ID)
        Assert.Equal({"Taxi", "Cabs"}, {loaded.Title, loaded.Vendor})
        Assert.Equal(12.5D, loaded.Cost)
        Assert.True(loaded.Reimbursed)
        Assert.Equal(#3/5/2024#, loaded.ExpDate)
        Expenses.Delete(expense.ID)
        Assert.Null(Expenses.Load(expense.ID))
    End Sub

    <Fact>
    Public Sub LoadsForFolderAndWithCriteria()
        AddExpense("Taxi", 12.5D, True)
        AddExpense("Hotel", 80D, False, SubFolder())
        ' Hotel sits in the subfolder, so only Taxi is expected here; the cost filter that follows
        ' then reaches Hotel, 80 being the only cost above 50.
        Expenses.LoadExpenses4Folder(ROOT)
        Assert.Equal("Taxi", Titles())
        Expenses.LoadExpensesWithCriteria("EXP_Cost>50")
        Assert.Equal("Hotel", Titles())
    End Sub

    <Theory>
    <InlineData(True, 0, 31, "Taxi")>
    <InlineData(False, 0, 31, "Hotel,Taxi")>
    <InlineData(False, 2, 31, "Hotel")>
    Public Sub ReportsAFolderOrItsSubfolders(ByVal onlyFolder As Boolean, ByVal category As Long, ByVal lastDay As Integer, ByVal titles As String)
        AddExpense("Taxi", 12.5D, True)
        AddExpense("Hotel", 80D, True, SubFolder(), 6, 2)
        AddExpense("Lunch", 9D, False)
        ' Lunch shares Taxi's folder, day and category yet is in no expected list. Category 0 sets
        ' no category filter, onlyFolder False adds the subfolder's Hotel, and category 2 keeps
        ' Hotel alone.
        Assert.True(Expenses.LoadExpensesReport(#3/1/2024#, New Date(2024, 3, lastDay), category, 0, True, onlyFolder, ROOT))
        ' Me is needed because the titles parameter hides the Titles function.
        Assert.Equal(titles, Me.Titles())
    End Sub

    <Theory>
    <InlineData("ot", 0, 0, "Hotel")>
    <InlineData("", 10, 50, "Taxi")>
    Public Sub Searches(ByVal title As String, ByVal minCost As Decimal, ByVal maxCost As Decimal, ByVal titles As String)
        AddExpense("Taxi", 12.5D, True)
        AddExpense("Hotel", 80D, True)
        AddExpense("Lunch", 9D, False)
        ' Costs of 0 and 0 set no cost bound, since Hotel at 80 is found by the title part 'ot';
        ' with an empty title, 10 to 50 keeps Taxi at 12.5 and drops Lunch at 9 and Hotel at 80.
        Assert.True(Expenses.LoadExpensesSearch(#3/1/2024#, #3/31/2024#, minCost, maxCost, 0, 0, 0, True, title, ""))
        Assert.Equal(titles, Me.Titles())
    End Sub

    <Fact>
    Public Sub SavesToFileWithTotalsEachTimeAndCopies()
        AddExpense("Taxi", 10D, True)
        AddExpense("Lunch", 5.5D, False, category:=2)
        Expenses.LoadExpenses4Folder(ROOT)
        Dim file = Path.GetTempFileName()
        ' Both saves write the same file; the expected totals are those of these two expenses
        ' alone: 10 + 5.5 = 15.5, Taxi reimbursed at 10 and Lunch not at 5.5.
        Assert.True(Expenses.Save2File(Expenses, file))
        Assert.True(Expenses.Save2File(Expenses, file))
        Dim text = IO.File.ReadAllText(file)
        ' Payment method and type are never set on these expenses, yet Cash and Business are
        ' expected; Lunch's category 2 shows as Meals.
        For Each line In {"Payment Method:   Cash", "Type:   Business", "Category:   Meals", "Total items in this report: 2", "Total cost: 15.5",
                          "Number of Items Reimbursed: 1", "Cost of Items Reimbursed: 10", "Number of Items Not Reimbursed: 1", "Cost of Items Not Reimbursed: 5.5"}
            Assert.Contains(line & Environment.NewLine, text)
        Next
        ' Index 1 is expected to be Taxi, the first expense added, whose category 1 shows as
        ' Travel on the copy's last line.
        Assert.StartsWith("Title:   Taxi" & vbNewLine, Expenses.Copy(Expenses(1)))
        Assert.EndsWith("Category:   Travel" & vbNewLine, Expenses.Copy(Expenses(1)))
    End Sub

    <Theory>
    <InlineData("EXP_Title")>
    <InlineData("EXP_CategoryID")>
    Public Sub StepsThroughAFolder(ByVal orderBy As String)
        Dim categories As New CCategories(Session)
        For Each name In {"C", "B", "A"}
            categories.Add(New CCategory With {.Name = name})
        Next
        Dim b = AddExpense("B", 1D, False, category:=2)
        Dim c = AddExpense("C", 1D, False, category:=1)
        Dim a = AddExpense("A", 1D, False, category:=3)
        ' Expense c has category 1, b has 2 and a has 3, so under EXP_CategoryID the expected A,
        ' B, C order runs against the numeric category IDs.
        Assert.Equal(a.ID, Expenses.GotoFirst(b, orderBy).ID)
        Assert.Equal(c.ID, Expenses.GotoLast(b, orderBy).ID)
        Assert.Equal(c.ID, Expenses.GotoNext(b, orderBy).ID)
        Assert.Equal(a.ID, Expenses.GotoPrevious(b, orderBy).ID)
        Assert.Null(Expenses.GotoNext(c, orderBy))
    End Sub

    <Fact>
    Public Sub StepsOnlyWhenUnsavedChangesMayBeLost()
        Dim a = AddExpense("A", 1D, False)
        a.Title = "A2"
        Using boxes As New MessageBoxes("No")
            ' The title change is unsaved, so the move asks first; answering No cancels it and
            ' returns Nothing.
            Assert.Null(Expenses.GotoFirst(a, "EXP_Title"))
            Assert.Equal("All changes will be lost. Do you want to continue?", Assert.Single(boxes.Texts))
        End Using
        Using boxes As New MessageBoxes("Yes")
            ' With Yes the move goes ahead; a is the only expense in the folder, hence also the
            ' last.
            Assert.Equal(a.ID, Expenses.GotoLast(a, "EXP_Title").ID)
        End Using
    End Sub
End Class
