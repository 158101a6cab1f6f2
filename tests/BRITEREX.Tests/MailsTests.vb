Imports IxlaVik.BRITEREXComponents

''' <summary>
''' Mails (CMails) and their attachments (CMailAttachments) on a copy of BRITEREXEmpty.mdb, in the
''' seeded Mail folder (6).
''' </summary>
Public Class MailsTests
    Private Const INBOX As Integer = 6
    Private ReadOnly Session As CSession = Databases.OpenSession()
    Private ReadOnly Mails As New CMails(Session)
    Private ReadOnly Attachments As New CMailAttachments(Session)

    ''' <summary>
    ''' The boundary embeds the subject, so each mail can be found by it; every mail gets the same
    ''' HTML message and receive time.
    ''' </summary>
    Private Function AddMail(ByVal subject As String, Optional ByVal folder As Integer = INBOX) As CMail
        Dim mail As New CMail With {.FolderID = folder, .Subject = subject, .Message = "<p>Hi <b>there</b></p>", .EmailFrom = "ann@example.com", .Boundary = "--b-" & subject, .ReceiveDate = #3/5/2024 9:30:00 AM#}
        Assert.Equal(Mails.Add(mail), mail.ID)
        Return mail
    End Function

    Private Function Attach(ByVal mail As CMail, ByVal name As String) As CMailAttachment
        Dim attachment As New CMailAttachment With {.MSG_ID = mail.ID, .FileName = name, .Content_Type = "text/plain", .Content = {1, 2, 3}}
        ' Add must return the new ID and also store it on the attachment.
        Assert.Equal(Attachments.Add(attachment), attachment.ID)
        Return attachment
    End Function

    Private Function Subjects() As String
        Return String.Join(",", Mails.Cast(Of CMail).Select(Function(m) m.Subject).OrderBy(Function(s) s))
    End Function

    Private Function FileNames(ByVal mail As CMail) As String
        ' Reloads the mail's attachments into the shared collection, replacing whatever an earlier
        ' load left there.
        Attachments.LoadMAttWithCriteria(mail.ID)
        Return String.Join(",", Attachments.Cast(Of CMailAttachment).Select(Function(a) a.FileName).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub AddUpdateLoadAndDeleteWithAttachments()
        Dim mail = AddMail("Hello")
        Attach(mail, "a.txt")
        mail.Subject = "Hello again"
        Mails.Update(mail)
        Dim loaded = Mails.Load(mail.ID)
        ' GetPlainText drops the HTML tags, leaving the words with one space between them.
        Assert.Equal({"Hello again", "<p>Hi <b>there</b></p>", "Hi there", "ann@example.com"}, {loaded.Subject, loaded.Message, loaded.GetPlainText(), loaded.EmailFrom})
        Assert.Equal(#3/5/2024 9:30:00 AM#, loaded.ReceiveDate)
        Assert.True(Mails.Delete(mail.ID))
        Assert.Null(Mails.Load(mail.ID))
        ' Deleting the mail also removes its attachments.
        Assert.Equal("", FileNames(mail))
    End Sub

    <Fact>
    Public Sub KeepsAccentedTextAndANewSendingTimeOnTheSameDay()
        Dim mail As New CMail With {.FolderID = INBOX, .Subject = "Café", .Message = "<p>Café</p>", .SendingDate = #3/5/2024 8:00:00 AM#}
        Mails.Add(mail)
        Assert.Equal("<p>Café</p>", Mails.Load(mail.ID).Message)
        mail.Message = "<p>Grüße</p>"
        mail.SendingDate = #3/5/2024 9:15:00 AM#
        Mails.Update(mail)
        Dim loaded = Mails.Load(mail.ID)
        ' Accented text must survive both saves, and the new sending time on the same day must
        ' replace the old one; CStr compares the time as well.
        Assert.Equal({"<p>Grüße</p>", CStr(#3/5/2024 9:15:00 AM#)}, {loaded.Message, CStr(loaded.SendingDate)})
    End Sub

    <Fact>
    Public Sub ChangesOneColumn()
        Dim mail = AddMail("Hello")
        Mails.UpdateOther(mail.ID, "flagged")
        mail.ScheduleStatus = 2
        Mails.ChangeScheduleStatus(mail)
        Assert.True(Mails.MarkAsDelete(mail.ID, 8))
        Dim loaded = Mails.Load(mail.ID)
        ' Each call changes its own column only: the subject stays, and MarkAsDelete moves the
        ' mail to folder 8.
        Assert.Equal({"flagged", "2", "8", "Hello"}, {loaded.Other, CStr(loaded.ScheduleStatus), CStr(loaded.FolderID), loaded.Subject})
        loaded.FolderID = INBOX
        ' Move2Folder writes the FolderID set on the object.
        Mails.Move2Folder(loaded)
        Assert.Equal(INBOX, Mails.Load(mail.ID).FolderID)
    End Sub

    <Fact>
    Public Sub LoadsByFolderCriteriaAndBoundary()
        AddMail("One")
        AddMail("Two")
        AddMail("Three", 8)
        Mails.LoadMails4Folder(INBOX)
        Assert.Equal("One,Two", Subjects())
        ' A Long argument loads a folder, a string applies SQL criteria, and a string with True
        ' matches the boundary, here ignoring case.
        Mails.LoadMailsWithCriteria(8L)
        Assert.Equal("Three", Subjects())
        Mails.LoadMailsWithCriteria("MSG_Subject like 't%'")
        ' 't%' matches Two and Three, whatever their folder.
        Assert.Equal("Three,Two", Subjects())
        Mails.LoadMailsWithCriteria("--B-ONE", True)
        Assert.Equal("One", Subjects())
    End Sub

    <Fact>
    Public Sub SavesToFile()
        Dim file = Path.GetTempFileName()
        Assert.True(Mails.Save2File(AddMail("Hello"), file))
        ' Exactly four lines: the message as plain text and the folder by name, Mail being folder
        ' 6.
        Assert.Equal({"Date:   " & CStr(#3/5/2024 9:30:00 AM#), "Subject:   Hello", "Message:   Hi there", "Folder:   Mail"}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub AttachmentsAddLoadAndDelete()
        Dim mail = AddMail("Hello")
        Dim a = Attach(mail, "a.txt")
        Dim b = Attach(mail, "b.txt")
        Dim loaded = Attachments.Load(a.ID)
        Assert.Equal({"a.txt", "text/plain"}, {loaded.FileName, loaded.Content_Type})
        Assert.Equal(New Byte() {1, 2, 3}, loaded.Content)
        ' This call returns the mail's first attachment but leaves the collection empty, whereas
        ' the next load fills it with both.
        Assert.Equal(a.ID, Attachments.LoadMailAttWithCriteria(mail.ID).ID)
        Assert.Equal(0, Attachments.Count)
        ' It is called with the mail's ID, not a folder's.
        Attachments.LoadMailAttachments4Folder(mail.ID)
        Assert.Equal(2, Attachments.Count)
        Assert.True(Attachments.Delete(a.ID))
        Assert.Equal("b.txt", FileNames(mail))
        Items.Scalar(Session, "UPDATE MailAttachments SET MATC_Content=NULL WHERE MATC_ID=" & b.ID)
        ' A NULL content is read back as an empty array rather than Nothing, since Assert.Empty
        ' would fail on Nothing.
        Assert.Empty(Attachments.Load(b.ID).Content)
    End Sub

    <Fact>
    Public Sub DeletesTheAttachmentsOfAMail()
        Dim mail = AddMail("Hello")
        Dim keep = Attach(mail, "a.txt")
        Dim keep2 = Attach(mail, "b.txt")
        Attach(mail, "d.txt")
        Dim other = AddMail("Other")
        Attach(other, "c.txt")
        ' The second argument lists the IDs to keep, comma-separated: d.txt goes, and the other
        ' mail's c.txt is untouched.
        Assert.True(Attachments.DeleteOldAttachments(mail.ID, keep.ID & "," & keep2.ID))
        Assert.Equal("a.txt,b.txt", FileNames(mail))
        Assert.True(Attachments.DeleteAllForMail(mail.ID))
        Assert.Equal("", FileNames(mail))
        ' Both DeleteAllForMail and DeleteByMSGID clear every attachment of the mail they are
        ' given.
        Assert.True(Attachments.DeleteByMSGID(other.ID))
        Assert.Equal("", FileNames(other))
    End Sub
End Class
