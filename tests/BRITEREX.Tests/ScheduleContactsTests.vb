Imports IxlaVik.BRITEREXComponents

''' <summary>
''' Meeting invitees (CScheduleContacts, table ScheduleUsers) on a copy of BRITEREXEmpty.mdb.
''' </summary>
Public Class ScheduleContactsTests
    ''' <summary>
    ''' The collection keeps the only reference to its session, which is opened for this test
    ''' instance.
    ''' </summary>
    Private ReadOnly Invitees As New CScheduleContacts(Databases.OpenSession())

    ''' <summary>
    ''' Each invitee starts with status 1, the comment "Invited" and a fixed reply date; Add returns
    ''' the ID and also stores it in invitee.ID.
    ''' </summary>
    Private Function Invite(ByVal eventID As Long, ByVal contactID As Long) As CScheduleContact
        Dim invitee As New CScheduleContact With {.EventID = eventID, .ContactID = contactID, .Status = 1, .Comments = "Invited", .ReplyDate = #3/5/2024 10:00:00 AM#}
        Assert.Equal(Invitees.Add(invitee), invitee.ID)
        Return invitee
    End Function

    Private Function Contacts(ByVal eventID As Long) As String
        Invitees.LoadSCWithCriteria(eventID)
        ' Reloads the invitees of one event and gives "contact:status" pairs sorted as text, so
        ' row order does not matter; two invitees give, for example, "7:3,8:2".
        Return String.Join(",", Invitees.Cast(Of CScheduleContact).Select(Function(i) i.ContactID & ":" & i.Status).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub AddUpdateLoadDelete()
        Dim invitee = Invite(5, 7)
        invitee.Comments = "Accepted"
        invitee.Status = 2
        Invitees.Update(invitee)
        Dim loaded = Invitees.Load(invitee.ID)
        ' The values are turned into strings so that one array can hold the IDs, the status and
        ' the comment.
        Assert.Equal({"5", "7", "2", "Accepted"}, {CStr(loaded.EventID), CStr(loaded.ContactID), CStr(loaded.Status), loaded.Comments})
        Assert.Equal(#3/5/2024 10:00:00 AM#, loaded.ReplyDate)
        ' Delete returns True when the row is removed.
        Assert.True(Invitees.Delete(invitee.ID))
        Assert.Null(Invitees.Load(invitee.ID))
    End Sub

    <Fact>
    Public Sub UpdatesTheReplyByEventAndContactOrTheStatusByID()
        Dim first = Invite(5, 7)
        Dim other = Invite(5, 8)
        ' The object passed here has no ID, so UpdateSchedule finds the row by EventID and
        ' ContactID and writes its status and comments.
        Invitees.UpdateSchedule(New CScheduleContact With {.EventID = 5, .ContactID = 7, .Status = 3, .Comments = "Declined"})
        ' UpdateScheduleStatus finds the row by its own ID and changes only the status.
        Invitees.UpdateScheduleStatus(other.ID, 2)
        Assert.Equal("7:3,8:2", Contacts(5))
        Assert.Equal("Declined", Invitees.Load(first.ID).Comments)
    End Sub

    <Fact>
    Public Sub LoadsTheInviteesOfAnEvent()
        Invite(5, 7)
        Dim last = Invite(5, 8)
        Invite(6, 9)
        ' Returns True when the event has invitees. For event 4 it returns False and leaves the
        ' collection empty.
        Assert.True(Invitees.LoadScheduleContactWithCriteria(5))
        Assert.Equal(2, Invitees.Count)
        Assert.False(Invitees.LoadScheduleContactWithCriteria(4))
        Assert.Equal(0, Invitees.Count)
        ' LoadSchContactWithCriteria returns a single invitee, and for event 5 that is the last
        ' one added, contact 8.
        Assert.Equal(last.ID, Invitees.LoadSchContactWithCriteria(5).ID)
        Assert.Equal("9:1", Contacts(6))
    End Sub

    <Fact>
    Public Sub DeletesByEventAndContactOrByEvent()
        Invite(5, 7)
        Invite(5, 8)
        Invite(6, 7)
        ' Only the pair of event 5 and contact 7 is removed; contact 7's row for event 6 stays.
        Invitees.DeleteScheduleContact(5, 7)
        Assert.Equal("8:1", Contacts(5))
        ' Removes every invitee of event 5 and leaves event 6 alone.
        Invitees.DeleteScheduleContactByEventID(5)
        Assert.Equal("", Contacts(5))
        Assert.Equal("7:1", Contacts(6))
    End Sub
End Class
