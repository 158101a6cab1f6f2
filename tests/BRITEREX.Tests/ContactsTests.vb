Imports System.Drawing
Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CContacts on a fresh database: writing with the birthday and anniversary events, loading,
''' navigation, the text forms of a contact, photo resizing and contact lists.
''' </summary>
Public Class ContactsTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own session
    ''' on a fresh copy of the empty database, and totals such as the ContactListsMap count start
    ''' from zero.
    ''' </summary>
    Private ReadOnly s As CSession = Databases.OpenSession()
    Private ReadOnly contacts As New CContacts(s)

    Private Function Add(ByVal last As String, Optional ByVal company As String = "", Optional ByVal folder As Integer = 1) As CContact
        Dim c As New CContact With {.FolderID = folder, .LastName = last, .FirstName = "Ann", .Company = company, .Email = last & "@x.org"}
        Assert.True(contacts.AddContacts(c))
        Return c
    End Function

    ''' <summary>
    ''' Joins the last names of whatever the latest Load call left in the collection, in collection
    ''' order, so each expected string also checks the ORDER BY.
    ''' </summary>
    Private Function Names() As String
        Return String.Join(",", contacts.Cast(Of CContact).Select(Function(c) c.LastName))
    End Function

    ' Type, folder, text and start of the contact's events, with the count and last of their dates.
    Private Function Events(ByVal c As CContact) As String()
        ' Sorting by EVE_Type puts the anniversary ("A") before the birthday ("B").
        Dim e As New CEvents(s), r As New List(Of String)
        e.LoadEventsWithCriteria("EVE_LinkID=" & c.ID & " ORDER BY EVE_Type")
        For Each v As CEvent In e
            Dim last = Items.Scalar(s, "SELECT MAX(EventDate) FROM EventDates WHERE EventID=" & v.ID)
            r.Add(String.Join(" ", v.EType, v.FolderID, v.EventText, Format(v.StartDate, "yyyy-MM-dd"), Items.Scalar(s, "SELECT COUNT(*) FROM EventDates WHERE EventID=" & v.ID), If(IsDBNull(last), "", Format(last, "yyyy-MM-dd"))))
        Next
        Return r.ToArray()
    End Function

    <Fact>
    Public Sub AddMakesBirthdayAndAnniversaryEventsWithFiftyDates()
        ' The birth date and the anniversary each become a yearly event when the contact is added
        ' through Add.
        Dim c As New CContact With {.FolderID = 1, .FirstName = "Ann", .MI = "B", .LastName = "Lee", .BirthDate = #3/3/1990#, .Anniversary = #6/15/2010#}
        ' Add returns the new ID and also stores it in c.ID.
        Assert.Equal(contacts.Add(c), c.ID)
        ' Anniversaries go to folder 10 and birthdays to folder 9, with text built as "First MI
        ' Last's ...". Each event gets 50 dates, the last 49 years after the start: 2010+49=2059
        ' and 1990+49=2039.
        Assert.Equal({"A 10 Ann B Lee's Anniversary 2010-06-15 50 2059-06-15", "B 9 Ann B Lee's Birthday 1990-03-03 50 2039-03-03"}, Events(c))
        Assert.Equal("Lee", contacts.Load(c.ID).LastName)
        Items.Scalar(s, "DROP TABLE EventDates")
        Assert.ThrowsAny(Of Exception)(Function() contacts.Add(New CContact With {.FolderID = 1, .LastName = "Kim", .BirthDate = #3/3/1990#}))
    End Sub

    <Fact>
    Public Sub AddContactsUpdateAndDeleteKeepEventsInStep()
        Dim c = Add("Lee")
        ' This second contact stays in the list after c is deleted, so the list map keeps exactly
        ' one row.
        Dim other = Add("Kim")
        Assert.Empty(Events(c))
        c.LastName = "Lim"
        c.BirthDate = #3/3/1990#
        Assert.True(contacts.Update(c))
        ' Unlike Add, Update creates the birthday event without writing any EventDates, so the
        ' count is 0 and the last date is empty.
        Assert.Equal({"B 9 Ann Lim's Birthday 1990-03-03 0 "}, Events(c))
        Assert.Equal("Lim", contacts.Load(c.ID).LastName)
        ' A date of FromOADate(0) counts as no birthday, so Update removes the event again.
        c.BirthDate = Date.FromOADate(0)
        Assert.True(contacts.Update(c))
        Assert.Empty(Events(c))

        c.Anniversary = #6/15/2010#
        contacts.Update(c)
        ' Passing 0 as the list ID creates a new list, here through the integer-array overload.
        contacts.SaveContactList(0, "Friends", {CInt(c.ID), CInt(other.ID)})
        ' Delete removes the contact, its anniversary event and its list-map row together.
        contacts.Delete(c.ID)
        Assert.Null(contacts.Load(c.ID))
        Assert.Empty(Events(c))
        Assert.Equal(1L, Items.Scalar(s, "SELECT COUNT(*) FROM ContactListsMap"))
        Assert.Equal("Kim", contacts.Load(other.ID).LastName)
    End Sub

    <Theory>
    <InlineData("Anniversaries")>
    <InlineData("Birthdays")>
    Public Sub WritesNothingWithoutTheProtectedEventFolder(ByVal folder As String)
        Dim c = Add("Lee")
        Items.Scalar(s, "UPDATE Folders SET FLD_Protected=0 WHERE FLD_Name='" & folder & "'")
        c.LastName = "Lim"
        Assert.False(contacts.Update(c))
        Assert.False(contacts.AddContacts(New CContact With {.FolderID = 1, .LastName = "Kim", .BirthDate = #3/3/1990#, .Anniversary = #6/15/2010#}))
        Assert.Equal("Lee 1 0", contacts.Load(c.ID).LastName & " " & Items.Scalar(s, "SELECT COUNT(*) FROM Contacts") & " " & Items.Scalar(s, "SELECT COUNT(*) FROM Events"))
    End Sub

    <Fact>
    Public Sub Loads()
        Add("Lee", "Acme")
        Dim b = Add("Abe", "Acme")
        Add("Kim", "Bolt")
        ' Ode is the only contact in folder 2, so the three contacts in folder 1 come back from
        ' the folder load and the three Acme contacts come back across both folders.
        Add("Ode", "Acme", 2)
        Assert.True(contacts.LoadContacts4Folder(1))
        Assert.Equal("Abe,Kim,Lee", Names())
        ' The lowercase literal 'acme' still matches the rows stored as "Acme", including Ode in
        ' folder 2.
        Assert.True(contacts.LoadContactsWithCriteria("CNT_Company='acme' ORDER BY CNT_LastName"))
        Assert.Equal("Abe,Lee,Ode", Names())
        Assert.True(contacts.LoadContactsSameCompany(b.ID))
        Assert.Equal(3, contacts.Count)
        Assert.Equal(b.ID, contacts.getContactIDByEmail("Abe@x.org").ID)
        Assert.Null(contacts.getContactIDByEmail("no@x.org"))
        Dim tags As New CTags(s)
        Assert.True(contacts.LoadContactTagsWithCriteria(tags, "CNT_FolderID=2"))
        ' A contact's tag text is "Last, First".
        Assert.Equal("Ode, Ann", CType(Assert.Single(tags), CTag).Text)
    End Sub

    <Fact>
    Public Sub Navigates()
        ' The contacts are inserted as B, A, C, so their IDs do not follow name order and
        ' navigation has to go by the given column.
        Dim b = Add("B")
        Dim a = Add("A")
        Dim c = Add("C")
        Assert.Equal("A", contacts.GotoFirst(b, "CNT_LastName").LastName)
        Assert.Equal("C", contacts.GotoLast(b, "CNT_LastName").LastName)
        Assert.Equal("B", contacts.GotoNext(a, "CNT_LastName").LastName)
        Assert.Equal("B", contacts.GotoPrevious(c, "CNT_LastName").LastName)
        Assert.Null(contacts.GotoNext(c, "CNT_LastName"))
        Assert.Null(contacts.GotoPrevious(a, "CNT_LastName"))
        ' Only B gets a category. Ordered by CNT_CategoryID, B comes last and C comes just before
        ' it.
        b.CategoryID = New CCategories(s).Add(New CCategory With {.Name = "Key"})
        contacts.Update(b)
        Assert.Equal("B", contacts.GotoLast(a, "CNT_CategoryID").LastName)
        Assert.Equal("C", contacts.GotoPrevious(b, "CNT_CategoryID").LastName)
        ' City is changed but not saved. Navigating then asks whether to drop the change, and with
        ' the box answered No, GotoNext returns Nothing.
        a.City = "Rome"
        Using boxes As New MessageBoxes("No")
            Assert.Null(contacts.GotoNext(a, "CNT_LastName"))
            Assert.Equal({"All changes will be lost. Do you want to continue?"}, boxes.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub Save2FileWritesWhatCopyGives()
        Dim c = Add("Lee")
        c.DefaultPhoneNo = CContact.DEFAULTPHONE.DP_MOBILE
        Dim text = contacts.Copy(c)
        Assert.Contains("Last name:   Lee" & vbCrLf, text)
        ' An empty category prints as a blank value, and an unset last-meeting date prints as
        ' "empty".
        Assert.Contains("Folder:   Contacts" & vbCrLf & "Category:   " & vbCrLf & "Last meeting date:   empty" & vbCrLf, text)
        Assert.EndsWith("Default phone:   Mobile" & vbCrLf, text)
        Assert.Equal(text.Replace(vbCrLf, "<br>"), contacts.CopyToHTML(c))
        Dim file = Path.GetTempFileName()
        Assert.True(contacts.Save2File(c, file))
        ' The file uses Environment.NewLine where Copy uses CRLF.
        Assert.Equal(text.Replace(vbCrLf, Environment.NewLine), IO.File.ReadAllText(file))
        ' Code 0 gives "Home", 2 gives "Work", 3 gives "Work + Extension", and 4 gives Nothing.
        Assert.Equal({"Home", "Work", "Work + Extension", Nothing}, {contacts.getDefaultPhoneNo(0), contacts.getDefaultPhoneNo(2), contacts.getDefaultPhoneNo(3), contacts.getDefaultPhoneNo(4)})
        c.Company = "<b>Acme</b> & Co"
        Assert.Contains("Company:   &lt;b&gt;Acme&lt;/b&gt; &amp; Co<br>", contacts.CopyToHTML(c))
    End Sub

    <Theory>
    <InlineData(1600, 1200, 400, 300)>
    <InlineData(300, 900, 133, 400)>
    <InlineData(100, 50, 100, 50)>
    Public Sub DoConversionFitsPhotoKeepingItsProportions(ByVal w As Integer, ByVal h As Integer, ByVal w2 As Integer, ByVal h2 As Integer)
        ' The photo is scaled to fit 400x400 with its proportions kept. For 1600x1200 the factor
        ' is 400/1600=0.25, giving 400x300. For 300x900 it is 400/900, giving 133.3, stored as
        ' 133x400. The 100x50 image already fits and keeps its size.
        Dim source As New MemoryStream, result As New MemoryStream
        Call New Bitmap(w, h).Save(source, Imaging.ImageFormat.Png)
        source.Position = 0
        contacts.DoConversion(source, Imaging.ImageFormat.Jpeg, 400, 400, result)
        result.Position = 0
        Using b As New Bitmap(result)
            Assert.Equal({w2, h2}, {b.Width, b.Height})
        End Using
    End Sub

    <Fact>
    Public Sub SavesAndDeletesContactLists()
        Dim a = Add("A"), b = Add("B")
        Dim id, bad As Long
        Assert.ThrowsAny(Of Exception)(Sub() contacts.SaveContactList(bad, "Bad", a.ID & ",,x"))
        Assert.Equal(0L, Items.Scalar(s, "SELECT COUNT(*) FROM lstContactLists"))
        ' id starts at 0 and receives the new list ID, so it is checked to be positive afterwards.
        contacts.SaveContactList(id, "Friends", a.ID & ", " & b.ID)
        Assert.True(id > 0)
        ' List membership is stored in the Contacts.CNT_ContactListID column.
        Assert.Equal(2L, Items.Scalar(s, "SELECT COUNT(*) FROM Contacts WHERE CNT_ContactListID=" & id))
        ' Saving under an existing ID renames the list and replaces its members, leaving only B.
        contacts.SaveContactList(id, "Pals", {CInt(b.ID)})
        Assert.True(contacts.LoadContactsWithContactList(id))
        Assert.Equal("B", Names())
        Dim tags As New CTags(s)
        Assert.Equal("Pals", tags.GetContactListTag(id).Text)
        Assert.True(tags.LoadContactListTags())
        Assert.Equal("Pals", CType(Assert.Single(tags), CTag).Text)
        ' After the delete, the list has no contacts and no tag.
        contacts.DeleteContactList(id)
        contacts.LoadContactsWithContactList(id)
        Assert.Equal(0, contacts.Count)
        Assert.Null(tags.GetContactListTag(id))
    End Sub
End Class
