Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CNotes on a fresh database: writing, loading, reading a file into a note, navigation and the
''' text forms of a note.
''' </summary>
Public Class NotesTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own session
    ''' and its own CNotes from this initializer.
    ''' </summary>
    Private ReadOnly s As CSession = Databases.OpenSession()
    Private ReadOnly notes As New CNotes(s)

    Private Function Titles() As String
        ' Joins the titles in the order the collection holds them, so an assertion checks both
        ' which notes were loaded and their order; an empty collection gives "".
        Return String.Join(",", notes.Cast(Of CNote).Select(Function(n) n.Title))
    End Function

    <Fact>
    Public Sub AddLoadUpdateDelete()
        ' Add returns the new note's ID, and the later Load, Update and Delete calls all use that
        ' ID.
        Dim id = notes.Add(New CNote With {.FolderID = 100, .Title = "Idea", .Text = "Write it"})
        Dim l = notes.Load(id)
        Assert.Equal({"Idea", "Write it"}, {l.Title, l.Text})
        l.Text = "Done"
        notes.Update(l)
        Assert.Equal("Done", notes.Load(id).Text)
        notes.Delete(id)
        ' After Delete, Load of the same ID gives Nothing rather than throwing.
        Assert.Null(notes.Load(id))
    End Sub

    <Fact>
    Public Sub AddNotesAndLoads()
        Dim a As New CNote With {.FolderID = 100, .Title = "A"}
        ' AddNotes returns True and also sets a.ID, since the next line loads the note by it.
        Assert.True(notes.AddNotes(a))
        Assert.Equal("A", notes.Load(a.ID).Title)
        notes.Add(New CNote With {.FolderID = 200, .Title = "B"})
        ' Loading folder 100 leaves only "A", so the load replaces what the collection held and
        ' does not add to it.
        notes.LoadNotes4Folder(100)
        Assert.Equal("A", Titles())
        Assert.True(notes.LoadNotes4Folder1(200))
        Assert.Equal("B", Titles())
        ' Empty criteria puts no filter on the load, so both notes come back.
        notes.LoadNotesWithCriteria("")
        Assert.Equal(2, notes.Count)
        ' Lower-case 'a' still finds the title "A", so this comparison in the database ignores
        ' case.
        Assert.True(notes.LoadNotesWithCriteria1("NOT_Title='a'"))
        Assert.Equal("A", Titles())
    End Sub

    <Fact>
    Public Sub ReadFromFileReplacesTheText()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "one" & vbCrLf & "two")
        Dim n As New CNote With {.Text = "old"}
        Assert.True(notes.ReadFromFile(n, file))
        ' "one" CRLF "two" comes back as each line followed by a bare CR, including the last one,
        ' and the old text "old" is gone.
        Assert.Equal("one" & vbCr & "two" & vbCr, n.Text)
        ' A missing file makes ReadFromFile throw rather than return False.
        Assert.ThrowsAny(Of Exception)(Function() notes.ReadFromFile(n, file & ".none"))
    End Sub

    <Fact>
    Public Sub Navigates()
        ' The notes are added as B, A, C, so navigation by NOT_Title has to sort by title and
        ' cannot follow insertion order.
        Dim b = notes.Load(notes.Add(New CNote With {.FolderID = 100, .Title = "B"}))
        Dim a = notes.Load(notes.Add(New CNote With {.FolderID = 100, .Title = "A"}))
        Dim c = notes.Load(notes.Add(New CNote With {.FolderID = 100, .Title = "C"}))
        Assert.Equal(a.ID, notes.GotoFirst(b, "NOT_Title").ID)
        Assert.Equal(c.ID, notes.GotoLast(b, "NOT_Title").ID)
        Assert.Equal(c.ID, notes.GotoNext(b, "NOT_Title").ID)
        Assert.Equal(a.ID, notes.GotoPrevious(b, "NOT_Title").ID)
        ' Stepping back from the first note by title gives Nothing.
        Assert.Null(notes.GotoPrevious(a, "NOT_Title"))
        ' All three notes have the same unset category, and the first one returned is b, the
        ' earliest added.
        Assert.Equal(b.ID, notes.GotoFirst(a, "NOT_CategoryID").ID)
        ' A note that was never saved makes navigation show one box; it is answered "No", and the
        ' call returns Nothing.
        Using boxes As New MessageBoxes("No")
            Assert.Null(notes.GotoNext(New CNote With {.FolderID = 100}, "NOT_Title"))
            Assert.Single(boxes.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub TextFormsNameFolderAndCategory()
        ' In the empty database the new category gets ID 1, which the note below refers to through
        ' CategoryID = 1.
        Items.Scalar(s, "INSERT INTO Categories (CAT_Name) VALUES ('Work')")
        Dim folder = CInt(Items.Scalar(s, "SELECT FLD_ID FROM Folders WHERE FLD_Name='Notes'"))
        Dim n As New CNote With {.FolderID = folder, .CategoryID = 1, .Title = "T", .Text = "X"}
        Dim text = notes.Copy(n)
        ' Copy writes each field as its label, three spaces and the value, followed by CRLF; the
        ' unsaved note shows today's short date as its last update.
        Assert.Equal("Title:   T" & vbCrLf & "Text:   X" & vbCrLf & "Folder:   Notes" & vbCrLf & "Category:   Work" & vbCrLf & "Date last updated:   " & Today.ToShortDateString & vbCrLf, text)
        ' The HTML form is the same text with each CRLF replaced by <BR>.
        Assert.Equal(text.Replace(vbCrLf, "<BR>"), notes.CopyToHTML(n))
        Dim file = Path.GetTempFileName()
        Assert.True(notes.Save2File(n, file))
        ' ReadAllLines drops the final line break, so it is added back before comparing with
        ' Copy's text.
        Assert.Equal(text, String.Join(vbCrLf, IO.File.ReadAllLines(file)) & vbCrLf)
    End Sub
End Class
