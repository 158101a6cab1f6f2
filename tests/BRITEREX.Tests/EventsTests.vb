Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CEvents on a fresh database: writing, loading by the criteria the calendar uses, navigation and
''' the text forms of an event.
''' </summary>
Public Class EventsTests
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test starts on its own fresh database.
    ''' </summary>
    Private ReadOnly s As CSession = Databases.OpenSession()
    Private ReadOnly events As New CEvents(s)

    ''' <summary>
    ''' By default the event goes in folder 100, lasts one hour, and has type "E". The helper relies
    ''' on Add filling in e.ID.
    ''' </summary>
    Private Function Add(ByVal text As String, ByVal start As String, Optional ByVal folder As Integer = 100, Optional ByVal link As Integer = 0) As CEvent
        Dim e As New CEvent With {.FolderID = folder, .EventText = text, .Location = "Room", .StartDate = Date.Parse(start), .EndDate = Date.Parse(start).AddHours(1), .EType = "E", .LinkID = link}
        events.Add(e)
        Return e
    End Function

    Private Function Texts() As String
        Return String.Join(",", events.Cast(Of CEvent).Select(Function(e) e.EventText))
    End Function

    <Fact>
    Public Sub AddLoadUpdateDelete()
        ' The recurrence is stored in its own row and loads back as REC_YEARLY.
        Dim e As New CEvent With {.FolderID = 100, .EventText = "Meeting", .StartDate = #9/1/2025 10:00:00 AM#, .EndDate = #9/1/2025 11:00:00 AM#, .Recurrence = Items.Yearly(0)}
        e.Notification.Email = "a@b.c"
        Dim id = events.Add(e)
        Assert.Equal(id, e.ID)
        Dim l = events.Load(id)
        Assert.Equal({"Meeting", "a@b.c"}, {l.EventText, l.Notification.Email})
        Assert.Equal({e.StartDate, e.EndDate}, {l.StartDate, l.EndDate})
        Assert.Equal(CRecurrence.RecurrenceType.REC_YEARLY, l.Recurrence.RType)

        l.EventText = "Lunch"
        ' Updating with a blank CRecurrence deletes the recurrence row while keeping the
        ' notification email.
        l.Recurrence = New CRecurrence
        events.Update(l)
        l = events.Load(id)
        Assert.Equal({"Lunch", "a@b.c"}, {l.EventText, l.Notification.Email})
        Assert.Equal(0L, Items.Scalar(s, "SELECT COUNT(*) FROM Recurrences"))

        events.ViewEvent(l)
        ' ViewEvent records the event ID negated.
        Assert.Equal(-id, Items.Scalar(s, "SELECT VE_EventID FROM ViewedEvents"))
        Assert.True(events.Delete(id, l))
        Assert.Null(events.Load(id))
        ' Deleting the event also removes its notification row.
        Assert.Equal(0L, Items.Scalar(s, "SELECT COUNT(*) FROM Notifications"))
    End Sub

    <Fact>
    Public Sub AddEventsAndDeleteEvent()
        Dim e As New CEvent With {.EventText = "Call"}
        ' An event with only its text set is still accepted.
        Assert.True(events.AddEvents(e))
        Assert.Equal("Call", events.Load(e.ID).EventText)
        Assert.True(events.DeleteEvent(e.ID))
        Assert.Null(events.Load(e.ID))
    End Sub

    <Fact>
    Public Sub LoadsByCriteria()
        ' A and C are in folder 100 and B is in folder 200; C is the only one linked to 9.
        Add("A", "2025-09-01 10:00")
        Add("B", "2025-09-01 10:10", 200)
        Add("C", "2025-09-02 09:00", link:=9)
        Assert.True(events.LoadEvents4Folder(100))
        Assert.Equal("A,C", Texts())
        ' The overloads used here, in order: no argument loads every event, a Long loads a folder,
        ' a Date loads that day, and the "m" form loads the date's month.
        Assert.True(events.LoadEventsWithCriteria())
        Assert.Equal(3, events.Count)
        Assert.True(events.LoadEventsWithCriteria(200L))
        Assert.Equal("B", Texts())
        Assert.True(events.LoadEventsWithCriteria(#9/1/2025#))
        Assert.Equal("A,B", Texts())
        Assert.True(events.LoadEventsWithCriteria(#9/30/2025#, "m"))
        Assert.Equal(3, events.Count)
        ' The 15-minute window from 10:00 finds A in folder 100. With folder 0 the same window
        ' yields only B.
        Assert.True(events.LoadEventsInMins(#9/1/2025 10:00:00 AM#, 15, 100))
        Assert.Equal("A", Texts())
        Assert.True(events.LoadEventsInMins(#9/1/2025 10:00:00 AM#, 15, 0))
        Assert.Equal("B", Texts())
        Assert.True(events.LoadEventsWithDateFolderCriteria(#9/2/2025#, 100))
        Assert.Equal("C", Texts())
        Assert.True(events.LoadLinkedEvent(9))
        Assert.Equal("C", Texts())
    End Sub

    <Fact>
    Public Sub LoadRecEventsWithCriteriaTakesOccurrenceDates()
        Add("A", "2025-09-01 10:00")
        ' R is stored as starting on 8/1, and saveEventDate records two later occurrence dates for
        ' it.
        Dim r As New CEvent With {.EventText = "R", .StartDate = #8/1/2025 8:00:00 AM#, .EndDate = #8/1/2025 9:00:00 AM#, .Recurrence = Items.Yearly(7)}
        events.Add(r)
        events.saveEventDate(r, #9/1/2025 8:00:00 AM#)
        events.saveEventDate(r, #9/3/2025 8:00:00 AM#)
        Assert.True(events.LoadRecEventsWithCriteria(#9/1/2025#))
        ' Loading 9/1 gives R at its 8:00 occurrence before A at 10:00, and events(1) carries that
        ' occurrence time instead of R's stored start.
        Assert.Equal("R,A", Texts())
        Assert.Equal(#9/1/2025 8:00:00 AM#, CType(events(1), CEvent).StartDate)
        Items.Scalar(s, "DROP TABLE EventDates")
        Assert.ThrowsAny(Of Exception)(Sub() events.saveEventDate(r, #9/5/2025 8:00:00 AM#))
    End Sub

    <Fact>
    Public Sub FindsAndDeletesBirthdayEventsOnCallersCommand()
        Dim e As New CEvent With {.FolderID = 100, .EType = "B", .LinkID = 7, .Recurrence = Items.Yearly(2)}
        events.Add(e)
        ' The lookup and the delete share the caller's command and its transaction. Only after the
        ' commit does a new command see 0, with the recurrence row gone as well.
        Dim c = Items.CallerCommand(s)
        Assert.Equal(e.ID, events.GetEventIDAnniversaryBirthDate("B", 7, 100, c))
        Assert.True(events.DeleteByLinkAndFolder("B", 7, 100, e, c))
        c.Transaction.Commit()
        Assert.Equal(0L, events.GetEventIDAnniversaryBirthDate("B", 7, 100, Items.CallerCommand(s)))
        Assert.Equal(0L, Items.Scalar(s, "SELECT COUNT(*) FROM Recurrences"))
    End Sub

    <Fact>
    Public Sub SchedulesSending()
        Dim e = Add("Invite", "2025-09-01 10:00")
        ' The sending date is held as a string. Looking it up with 0 finds the event, while with 1
        ' it returns Nothing.
        e.ScheduleSendingDate = "2025-08-30 08:00:00"
        events.UpdateScheculeSendingDate(e)
        Assert.Equal(e.ID, events.LoadEventsBySendingDate("2025-08-30 08:00:00", 0).ID)
        Assert.Null(events.LoadEventsBySendingDate("2025-08-30 08:00:00", 1))
    End Sub

    <Fact>
    Public Sub Navigates()
        ' The events are inserted as B, A, C, so their IDs do not follow start order.
        Dim b = Add("B", "2025-09-02 10:00")
        Dim a = Add("A", "2025-09-01 10:00")
        Dim c = Add("C", "2025-09-03 10:00")
        Assert.Equal(a.ID, events.GotoFirst(b, "EVE_StartDate").ID)
        Assert.Equal(c.ID, events.GotoLast(b, "EVE_StartDate").ID)
        Assert.Equal(c.ID, events.GotoNext(b, "EVE_StartDate").ID)
        Assert.Equal(a.ID, events.GotoPrevious(b, "EVE_StartDate").ID)
        Assert.Equal(b.ID, events.GotoNext(a, "EVE_Text").ID)
        Assert.Null(events.GotoNext(c, "EVE_StartDate"))
        ' No event has a category, and the expected first event under that ordering is B.
        Assert.Equal(b.ID, events.GotoFirst(a, "EVE_CategoryID").ID)
        Using boxes As New MessageBoxes("No")
            ' An unsaved event triggers one prompt, and with the box answered No, GotoFirst
            ' returns Nothing.
            Assert.Null(events.GotoFirst(New CEvent With {.FolderID = 100}, "EVE_Text"))
            Assert.Equal("All changes will be lost. Do you want to continue?", Assert.Single(boxes.Texts))
        End Using
    End Sub

    <Fact>
    Public Sub Save2FileWritesWhatCopyGives()
        Dim e = Add("Birthday", "2025-01-15")
        e.Recurrence = Items.Yearly(0)
        Dim file = Path.GetTempFileName()
        Assert.True(events.Save2File(e, file))
        Dim text = events.Copy(e)
        ' Rejoining the file's lines with vbNewLine, plus one trailing newline, must give back the
        ' Copy text exactly.
        Assert.Equal(text, String.Join(vbNewLine, IO.File.ReadAllLines(file)) & vbNewLine)
        Assert.Contains("Month: 01 January" & vbNewLine & "Day: 15" & vbNewLine & "Occurrences number:   3", text)
        ' Changing the subtype and Options2 still leaves the month line in the text.
        e.Recurrence.SubType = 1
        e.Recurrence.Options2 = 0
        Assert.Contains("Month: 01 January", events.Copy(e))
    End Sub

    <Theory>
    <InlineData("2025-09-01 23:00", "2025-09-02 01:00", "E", True)>
    <InlineData("2025-09-01 08:00", "2025-09-01 20:00", "E", False)>
    <InlineData("2025-09-01 08:00", "2025-09-01 09:00", "B", True)>
    Public Sub IsAllDayEvent(ByVal start As String, ByVal [end] As String, ByVal type As String, ByVal allDay As Boolean)
        Assert.Equal(allDay, New CEvent With {.StartDate = Date.Parse(start), .EndDate = Date.Parse([end]), .EType = type}.IsAllDayEvent())
    End Sub
End Class
