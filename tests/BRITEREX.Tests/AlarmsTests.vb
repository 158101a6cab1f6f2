Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CAlarms on a fresh database: writing an alarm with its notification, recurrence and
''' attachment, loading, marking alarms seen, navigation and the text forms of an alarm.
''' </summary>
Public Class AlarmsTests
    ''' <summary>
    ''' xUnit creates a new class instance for every test, so each test gets its own session from
    ''' Databases.OpenSession and its own CAlarms on it.
    ''' </summary>
    Private ReadOnly s As CSession = Databases.OpenSession()
    Private ReadOnly alarms As New CAlarms(s)

    ''' <summary>
    ''' Builds an alarm that starts ten minutes after its reminder, with Status 2 and Reminder 10,
    ''' in folder 100 unless told otherwise. It returns the copy reloaded by the ID that Add set on
    ''' a, not the object built here.
    ''' </summary>
    Private Function Add(ByVal text As String, ByVal reminder As Date, Optional ByVal folder As Integer = 100) As CAlarm
        Dim a As New CAlarm With {.FolderID = folder, .Text = text, .StartDate = reminder.AddMinutes(10), .ReminderDate = reminder, .Status = 2, .Reminder = 10}
        alarms.Add(a)
        Return alarms.Load(a.ID)
    End Function

    ''' <summary>
    ''' Joins the Text of each alarm in the collection's current load, in enumeration order, so
    ''' "A,B" asserts the order as well as the members.
    ''' </summary>
    Private Function Texts() As String
        Return String.Join(",", alarms.Cast(Of CAlarm).Select(Function(a) a.Text))
    End Function

    <Fact>
    Public Sub AddLoadUpdateDelete()
        ' Recurrence, notification and attachment are all set so that the final count can show
        ' Delete removed their rows along with the alarm.
        Dim a As New CAlarm With {.FolderID = 100, .Text = "Wake", .ReminderDate = #9/1/2025 6:50:00 AM#, .Status = 2, .Recurrence = Items.Yearly(0)}
        a.Notification.Email = "a@b.c"
        a.Attachement.FileName = "a.txt"
        a.Attachement.Content = {1, 2}
        Dim id = alarms.Add(a)
        Dim l = alarms.Load(id)
        Assert.Equal({"Wake", "a@b.c", "a.txt"}, {l.Text, l.Notification.Email, l.Attachement.FileName})
        Assert.Equal(#9/1/2025 6:50:00 AM#, l.ReminderDate)
        Assert.Equal(2, l.Status)
        Assert.Equal(CRecurrence.RecurrenceType.REC_YEARLY, l.Recurrence.RType)

        l.Text = "Get up"
        alarms.Update(l)
        l = alarms.Load(id)
        Assert.Equal({"Get up", "a@b.c", "a.txt"}, {l.Text, l.Notification.Email, l.Attachement.FileName})
        Assert.Equal(CRecurrence.RecurrenceType.REC_YEARLY, l.Recurrence.RType)

        Assert.True(alarms.Delete(l, id))
        Assert.Null(alarms.Load(id))
        ' The three table counts are added, so the expected 0 means none of the three tables keeps
        ' a row once the alarm is deleted.
        Assert.Equal(0L, Items.Scalar(s, "SELECT (SELECT COUNT(*) FROM Recurrences) + (SELECT COUNT(*) FROM Notifications) + (SELECT COUNT(*) FROM Attachements)"))
    End Sub

    <Fact>
    Public Sub AddAlarmsAndLoads()
        Dim b As New CAlarm With {.FolderID = 100, .Text = "B", .ReminderDate = #9/2/2025 8:00:00 AM#}
        Assert.True(alarms.AddAlarms(b))
        Assert.Equal("B", alarms.Load(b.ID).Text)
        Add("A", #9/1/2025 8:00:00 AM#)
        Add("C", #9/1/2025 9:00:00 PM#, 200)
        ' Folder 100 holds B and A, and C is in 200. The expected "A,B" puts A first even though B
        ' was added first.
        Assert.True(alarms.LoadAlarms4Folder(100))
        Assert.Equal("A,B", Texts())
        ' The Long overload filters by folder ID, and the String overload takes an SQL condition.
        ' Under the condition "ALA_Text<>'b'", B is left out, so the match ignores case.
        Assert.True(alarms.LoadAlarmsWithCriteria(200L))
        Assert.Equal("C", Texts())
        Assert.True(alarms.LoadAlarmsWithCriteria("ALA_Text<>'b'"))
        Assert.Equal("A,C", Texts())
        ' Only A and C have reminders on the given day. B's reminder falls on the next day, so it
        ' is excluded.
        Assert.True(alarms.LoadAlarmsInReminderDate(#9/1/2025#))
        Assert.Equal("A,C", Texts())
    End Sub

    <Fact>
    Public Sub MarksSeenByUser()
        Dim a = Add("A", #9/1/2025 8:00:00 AM#)
        Dim show As Boolean
        ' show comes back ByRef. It is True before marking and False after MarkSeenByUser at the
        ' same time. It is True again for another time, so the seen mark is tied to the reminder
        ' time.
        Assert.True(alarms.SeenByUser(#9/1/2025 8:00:00 AM#, show, a))
        Assert.True(show)
        Assert.True(alarms.MarkSeenByUser(#9/1/2025 8:00:00 AM#, a))
        alarms.SeenByUser(#9/1/2025 8:00:00 AM#, show, a)
        Assert.False(show)
        alarms.SeenByUser(#9/2/2025 8:00:00 AM#, show, a)
        Assert.True(show)
    End Sub

    <Fact>
    Public Sub MovingALoadedAlarmMarksItChanged()
        Dim a = Add("A", #9/1/2025#)
        a.FolderID = 200
        Assert.True(a.IsModified)
    End Sub

    <Fact>
    Public Sub Navigates()
        ' The alarms are added as B, A, C, so ordering by ALA_Text differs from the order of their
        ' IDs.
        Dim b = Add("B", #9/2/2025#)
        Dim a = Add("A", #9/1/2025#)
        Dim c = Add("C", #9/3/2025#)
        Assert.Equal(a.ID, alarms.GotoFirst(b, "ALA_Text").ID)
        Assert.Equal(c.ID, alarms.GotoLast(b, "ALA_ReminderDate").ID)
        Assert.Equal(c.ID, alarms.GotoNext(b, "ALA_Text").ID)
        Assert.Equal(a.ID, alarms.GotoPrevious(b, "ALA_Text").ID)
        Assert.Null(alarms.GotoNext(c, "ALA_Text"))
        ' All three alarms share one category, and ordering by it gives b, the first one added.
        Assert.Equal(b.ID, alarms.GotoFirst(a, "ALA_CategoryID").ID)
        Using boxes As New MessageBoxes("No")
            ' An alarm that was never added gives Nothing from GotoPrevious and raises exactly one
            ' message box.
            Assert.Null(alarms.GotoPrevious(New CAlarm With {.FolderID = 100}, "ALA_Text"))
            Assert.Single(boxes.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub TextFormsNameTheMonth()
        Dim a = Add("Rent", #1/15/2025#)
        a.Recurrence = Items.Yearly(0)
        Dim file = Path.GetTempFileName()
        Assert.True(alarms.Save2File(a, file))
        Assert.Contains("Month: 01 January", IO.File.ReadAllText(file))
        Assert.Contains("Reminder:   10" & vbCrLf, alarms.Copy(a))
        ' With SubType 1, Options2 11 shows as "12 December", so that value counts months from
        ' zero. Before the change, the alarm dated in January shows "01 January".
        a.Recurrence.SubType = 1
        a.Recurrence.Options2 = 11
        Assert.Contains("Month: 12 December", alarms.Copy(a))
    End Sub
End Class
