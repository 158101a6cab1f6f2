Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CTasks on a fresh database: writing, loading, the status and priority lists, rolling a
''' recurring task on, navigation and the text forms of a task.
''' </summary>
Public Class TasksTests
    ''' <summary>
    ''' Each test instance gets its own session and its own CTasks.
    ''' </summary>
    Private ReadOnly s As CSession = Databases.OpenSession()
    Private ReadOnly tasks As New CTasks(s)

    ''' <summary>
    ''' The due date is two days after the start, and the yearly recurrence is January 15 with 3
    ''' occurrences; adding the task also stores that recurrence.
    ''' </summary>
    Private Function Add(ByVal name As String, ByVal start As Date, Optional ByVal folder As Integer = 100) As CTask
        Dim t As New CTask With {.FolderID = folder, .Name = name, .StartDate = start, .DueDate = start.AddDays(2), .Recurrence = Items.Yearly(0)}
        tasks.Add(t)
        Return t
    End Function

    Private Function Names() As String
        ' Joins the names in the order the collection holds them.
        Return String.Join(",", tasks.Cast(Of CTask).Select(Function(t) t.Name))
    End Function

    <Fact>
    Public Sub AddLoadUpdateDelete()
        Dim t = Add("Report", #9/1/2025#)
        ' The email set on the task's notification is written by Update and read back with the
        ' task.
        t.Notification.Email = "a@b.c"
        tasks.Update(t)
        Dim l = tasks.Load(t.ID)
        Assert.Equal({"Report", "a@b.c"}, {l.Name, l.Notification.Email})
        Assert.Equal({#9/1/2025#, #9/3/2025#}, {l.StartDate, l.DueDate})
        Assert.Equal(CRecurrence.RecurrenceType.REC_YEARLY, l.Recurrence.RType)

        l.Description = "Q3"
        tasks.Update(l)
        l = tasks.Load(t.ID)
        Assert.Equal({"Q3", "a@b.c"}, {l.Description, l.Notification.Email})
        ' A second Update that changes only the description keeps the notification and the
        ' recurrence's day 15.
        Assert.Equal(15, l.Recurrence.Options2)

        ' Delete also takes the loaded task; afterwards no Recurrences or Notifications rows
        ' remain.
        tasks.Delete(t.ID, l)
        Assert.Null(tasks.Load(t.ID))
        Assert.Equal(0L, Items.Scalar(s, "SELECT (SELECT COUNT(*) FROM Recurrences) + (SELECT COUNT(*) FROM Notifications)"))
    End Sub

    <Fact>
    Public Sub FailedUpdateTakesBackTheNotificationItAdded()
        Dim t = Add("Report", #9/1/2025#)
        t.Notification.Email = "a@b.c"
        ' With the Tasks table gone, Update throws, and the test expects no notification row to be
        ' left behind.
        Items.Scalar(s, "DROP TABLE Tasks")
        Assert.ThrowsAny(Of Exception)(Function() tasks.Update(t))
        Assert.Equal(0L, Items.Scalar(s, "SELECT COUNT(*) FROM Notifications"))
    End Sub

    <Fact>
    Public Sub AddTasksAndLoads()
        Dim b As New CTask With {.FolderID = 100, .Name = "B", .StartDate = #9/2/2025#}
        ' AddTasks returns True and sets b.ID.
        Assert.True(tasks.AddTasks(b))
        Assert.Equal("B", tasks.Load(b.ID).Name)
        Add("A", #9/1/2025#)
        Add("C", #9/3/2025#, 200)
        ' A is listed before B even though it was added later, so the folder list does not follow
        ' insertion order.
        tasks.LoadTasks4Folder(100)
        Assert.Equal("A,B", Names())
        Assert.True(tasks.LoadTasks4Folder1(200))
        Assert.Equal("C", Names())
        tasks.LoadTasksWithCriteria("")
        Assert.Equal(3, tasks.Count)
        ' Lower-case 'b' finds "B", so the criteria compare without regard to case.
        Assert.True(tasks.LoadTasksWithCriteria1("TSK_Name='b'"))
        Assert.Equal("B", Names())
        Dim tags As New CTags(s)
        ' Fills the tag list with one tag per matching task, and the tag's text is the task's
        ' name.
        Assert.True(tasks.LoadTaskTagsWithCriteria(tags, "TSK_FolderID=200"))
        Assert.Equal("C", CType(Assert.Single(tags), CTag).Text)
    End Sub

    <Fact>
    Public Sub ReadsStatusesAndPriorities()
        Dim list As New CTags(s)
        ' The same list is reused, and the second load replaces its contents: 3 priorities, not 5
        ' + 3.
        Assert.True(tasks.LoadTaskStatusList(list))
        Assert.Equal(5, list.Count)
        Assert.True(tasks.LoadTaskPriorityList(list))
        Assert.Equal(3, list.Count)
        Assert.Equal("In Progress", tasks.GetTaskStatus(2).Text)
        Assert.Equal("High", tasks.GetTaskPriority(3).Text)
        ' An unknown status ID gives Nothing.
        Assert.Null(tasks.GetTaskStatus(9))
    End Sub

    <Fact>
    Public Sub ApplyRecurrenceRollsALoadedTaskOn()
        ' The task is loaded from the database, so it carries its stored recurrence and
        ' RecurrenceID.
        Dim l = tasks.Load(Add("Rent", #1/15/2025#).ID)
        l.Completed = 1
        ' Yearly on January 15 moves the start from 1/15/2025 to 1/15/2026, and the due date keeps
        ' its two-day gap, giving 1/17/2026. Completed and RecurrenceID are reset to 0 and the
        ' occurrences drop from 3 to 2, so the Add that follows stores a second recurrence row.
        Assert.True(tasks.ApplyRecurrence(l))
        Assert.Equal({#1/15/2026#, #1/17/2026#}, {l.StartDate, l.DueDate})
        Assert.Equal({0, 0, 2}, {l.Completed, l.RecurrenceID, l.Recurrence.OccurencesNo})
        tasks.Add(l)
        Assert.Equal(2L, Items.Scalar(s, "SELECT COUNT(*) FROM Recurrences"))
        ' A new, empty recurrence cannot roll the task on, and ApplyRecurrence returns False.
        l.Recurrence = New CRecurrence
        Assert.False(tasks.ApplyRecurrence(l))
    End Sub

    <Fact>
    Public Sub MovingALoadedTaskMarksItChanged()
        Dim l = tasks.Load(Add("Rent", #1/15/2025#).ID)
        ' Changing only FolderID on a loaded task sets IsModified.
        l.FolderID = 200
        Assert.True(l.IsModified)
    End Sub

    <Fact>
    Public Sub Navigates()
        ' The tasks are added as B, A, C, so navigation by start date has to sort.
        Dim b = Add("B", #9/2/2025#)
        Dim a = Add("A", #9/1/2025#)
        Dim c = Add("C", #9/3/2025#)
        Assert.Equal(a.ID, tasks.GotoFirst(b, "TSK_StartDate").ID)
        Assert.Equal(c.ID, tasks.GotoLast(b, "TSK_StartDate").ID)
        Assert.Equal(c.ID, tasks.GotoNext(b, "TSK_StartDate").ID)
        Assert.Equal(a.ID, tasks.GotoPrevious(b, "TSK_StartDate").ID)
        ' C is last by name, so GotoNext gives Nothing.
        Assert.Null(tasks.GotoNext(c, "TSK_Name"))
        ' The three tasks share the same unset category, and the first one returned is b, the
        ' earliest added.
        Assert.Equal(b.ID, tasks.GotoFirst(a, "TSK_CategoryID").ID)
        Using boxes As New MessageBoxes("No")
            ' A task that was never saved makes navigation show one box; it is answered "No", and
            ' the call returns Nothing.
            Assert.Null(tasks.GotoLast(New CTask With {.FolderID = 100}, "TSK_Name"))
            Assert.Single(boxes.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub Save2FileWritesWhatCopyGives()
        Dim t = Add("Rent", #1/15/2025#)
        ' StatusID 3 is printed as "Completed".
        t.StatusID = 3
        Dim file = Path.GetTempFileName()
        Assert.True(tasks.Save2File(t, file))
        Dim text = tasks.Copy(t)
        ' ReadAllLines drops the last line break, so it is added back before comparing the file
        ' with Copy's text.
        Assert.Equal(text, String.Join(vbCrLf, IO.File.ReadAllLines(file)) & vbCrLf)
        Assert.Contains("Status:   Completed", text)
        ' The recurrence is printed with Options1 0 as "01 January", then day 15, then the 3
        ' occurrences.
        Assert.Contains("Month: 01 January" & vbCrLf & "Day: 15" & vbCrLf & "Occurrences number:   3", text)
    End Sub
End Class
