Imports IxlaVik.BRITEREXComponents

''' <summary>
''' The lookups on a fresh database: categories and colour codings, users, the tag lists, links of
''' contacts to items, tips; and the maps, which open a URL in the browser stand-in.
''' </summary>
Public Class LookupsTests
    Private ReadOnly s As CSession = Databases.OpenSession()

    ''' <summary>
    ''' Keeps load order, so the expected lists also check the order each tag list comes in.
    ''' </summary>
    Private Shared Function Texts(ByVal tags As CTags) As String
        Return String.Join(",", tags.Cast(Of CTag).Select(Function(t) t.Text))
    End Function

    <Fact>
    Public Sub CategoriesAddUpdateFindAndDeleteClearingContacts()
        Dim categories As New CCategories(s)
        Dim c As New CCategory With {.Name = "Work", .Color = 255}
        Dim id = categories.Add(c)
        Dim contact As New CContact With {.FolderID = 1, .LastName = "Lee", .CategoryID = id}
        ' Call lets a statement begin with a New expression.
        Call New CContacts(s).AddContacts(contact)
        c.Name = "Job"
        categories.Update(c)
        Assert.Equal({"Job", "255"}, {categories.Load(id).Name, CStr(categories.Load(id).Color)})
        ' The name lookup ignores case and returns an Integer, hence CInt on the Long ID.
        Assert.Equal(CInt(id), categories.GetCategoryID4Name("job"))
        Assert.Equal("Job", categories.GetCategoryName(id))
        Assert.True(categories.LoadCategoriesWithCriteria("CAT_Color=255"))
        Assert.Equal(1, categories.Count)
        Assert.True(categories.Delete(id))
        Assert.Null(categories.Load(id))
        ' After deleting, the name lookup gives -1 and the contact's category is reset to -1.
        Assert.Equal({-1, -1}, {categories.GetCategoryID4Name("Job"), New CContacts(s).Load(contact.ID).CategoryID})
    End Sub

    <Fact>
    Public Sub ColorCodingsAddUpdateFindAndDeleteClearingContacts()
        Dim codings As New CColorCodings(s)
        Dim c As New CColorCoding With {.Name = "Red", .Color = 255}
        Dim id = codings.Add(c)
        Dim contact As New CContact With {.FolderID = 1, .LastName = "Lee", .ColorCodingID = id}
        Call New CContacts(s).AddContacts(contact)
        c.Name = "Rose"
        codings.Update(c)
        Assert.Equal({"Rose", "255"}, {codings.Load(id).Name, CStr(codings.Load(id).Color)})
        Assert.Equal(CInt(id), codings.GetColorCodingID4Name("rose"))
        Assert.Equal("Rose", codings.GetColorCodingName(id))
        ' An empty criterion loads every coding, and only the one added here is expected.
        Assert.True(codings.LoadColorCodingsWithCriteria(""))
        Assert.Equal(1, codings.Count)
        Assert.True(codings.Delete(id))
        Assert.Null(codings.Load(id))
        ' Deleting the coding resets the contact's ColorCodingID to -1.
        Assert.Equal(-1L, New CContacts(s).Load(contact.ID).ColorCodingID)
    End Sub

    <Fact>
    Public Sub UsersAddUpdateFindAndDelete()
        Dim users As New CUsers(s)
        Dim u As New CUser With {.Name = "Ed", .Password = "p", .FullName = "Ed Ito", .Rights = 2}
        Dim id = users.Add(u)
        u.FullName = "Edward Ito"
        users.Update(u)
        Assert.Equal({"Edward Ito", "2"}, {users.Load(id).FullName, CStr(users.Load(id).Rights)})
        ' The name lookup ignores case; after deletion it gives 0, not -1 as for categories.
        Assert.Equal(id, users.GetUserID4Name("ed"))
        Assert.True(users.LoadUsersWithCriteria("USR_Rights=2"))
        Assert.Equal("Ed", CType(Assert.Single(users), CUser).Name)
        Assert.True(s.CheckUser("Ed", "p"))
        ' CheckUser logs the user into the session, and Rights 2 is expected to make it a data
        ' editor only.
        Assert.Equal({False, True, False}, {s.IsAdministrator, s.IsDataEditor, s.IsDataViewer})
        users.Delete(id)
        Assert.Null(users.Load(id))
        Assert.Equal(0L, users.GetUserID4Name("Ed"))
    End Sub

    <Fact>
    Public Sub TagListsAndAddedCountriesAndStates()
        Dim tags As New CTags(s)
        Assert.True(tags.LoadStateTags())
        Assert.Equal("California,Florida,Illinois,New York,Texas,Washington", Texts(tags))
        Assert.True(tags.LoadPaymentMethodTags())
        Assert.Equal("Cash,Check,Credit Card,Bank Transfer", Texts(tags))
        Assert.True(tags.LoadPaymentCategoryTags())
        ' Each load refills the same collection, replacing the previous list.
        Assert.Equal(5, tags.Count)
        Assert.True(tags.LoadPaymentTypeTags())
        Assert.Equal("Business,Personal", Texts(tags))
        Dim statuses As New CTags(s)
        ' Unlike the other loads, the status list is filled into the collection passed in.
        Assert.True(tags.LoadTaskStatusList(statuses))
        Assert.Equal("Not Started,In Progress,Completed,Deferred,Waiting on someone else", Texts(statuses))
        Dim country As New CTag With {.Text = "Japan"}, state As New CTag With {.Text = "Ohio"}
        Assert.Equal(8L, tags.AddCountry(country))
        ' New IDs follow the seeded rows: six states are listed above and the added one gets 7.
        Assert.Equal(7L, tags.AddState(state))
        Assert.True(tags.LoadCountryTags())
        ' Added countries follow the seeded ones rather than being sorted in.
        Assert.EndsWith(",United States,Japan", Texts(tags))
        Assert.Equal({"Japan", "Ohio", "Completed", "Cash", "Meals", "Personal"},
                     {tags.GetCountryTag(8).Text, tags.GetStateTag(7).Text, tags.GetStatusTag(3).Text, tags.GetPaymentMethodTag(1).Text, tags.GetPaymentCategoryTag(2).Text, tags.GetPaymentTypeTag(2).Text})
        ' Status lookup by text ignores case; unknown texts and IDs give Nothing.
        Assert.Equal(4L, tags.GetStatusIDTag("deferred").ID)
        Assert.Null(tags.GetStatusIDTag("x"))
        Assert.Null(tags.GetStateTag(99))
    End Sub

    <Fact>
    Public Sub LinksContactsToItems()
        Dim contacts As New CContacts(s), links As New CContactLinks(s)
        Dim a As New CContact With {.FolderID = 1, .LastName = "Lee", .FirstName = "Ann"}, b As New CContact With {.FolderID = 1, .LastName = "Kim"}
        contacts.AddContacts(a)
        contacts.AddContacts(b)
        ' Arguments are contact ID, type and item ID; linking the same contact twice adds no
        ' second row, as the final count shows.
        links.LinkContact(a.ID, 2, 7)
        links.LinkContact(a.ID, 2, 7)
        links.LinkContact(b.ID, 2, 7)
        ' Contact 0 marks a link not yet given a contact; commit_links below assigns b to it.
        links.LinkContact(0, 2, 8)
        links.LinkContact(a.ID, -1, 7, "a.txt")
        ' Each contact is shown as last name then first name when set, and the contacts are joined
        ' by a comma as well.
        Assert.Equal("Lee, Ann, Kim", links.Load_Linked_Contacts(7, 2))
        links.DeleteLink(b.ID, 2, 7)
        ' The file name must match, so this call with b.txt leaves the a.txt link in place.
        links.DeleteLink(a.ID, -1, 7, "b.txt")
        Assert.Equal("Lee, Ann", links.Load_Linked_Contacts(7, 2))
        Assert.Equal("Lee, Ann", links.Load_Linked_Contacts(7, -1))
        links.commit_links(b.ID)
        Assert.Equal("Kim", links.Load_Linked_Contacts(8, 2))
        links.LinkContact(0, 2, 9)
        links.drop_bad_links()
        ' Rows left: a to item 7 once, a's file link to item 7, and b to item 8; the contact-0
        ' link to item 9 was dropped.
        Assert.Equal(3L, Items.Scalar(s, "SELECT COUNT(*) FROM ContactItemMap"))
    End Sub

    <Fact>
    Public Sub LoadsTips()
        Dim tips As New Ctips(s)
        Assert.True(tips.LoadTips())
        Assert.Equal("Birthdays", CType(tips(2), Ctip).tipTitle)
        Assert.Equal(3, tips.Count)
    End Sub

    ' The line-th URL that the browser stand-in was given; it runs apart from the test.
    Private Shared Function Logged(ByVal log As String, ByVal line As Integer) As String
        ' Polls up to 100 times at 50 ms, about five seconds, for the log to reach the wanted
        ' line; if it never does, the indexing below throws.
        For i = 1 To 100
            If IO.File.ReadAllLines(log).Length >= line Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Return IO.File.ReadAllLines(log)(line - 1)
    End Function

    <Fact>
    Public Sub MapsOpenTheMapAndDrivingURLsInTheBrowser()
        Dim log = Path.GetTempFileName()
        ' The opened URLs are read back from the file named in BROWSER_LOG; the variable stays set
        ' for the rest of the process.
        Environment.SetEnvironmentVariable("BROWSER_LOG", log)
        Dim maps As New CMaps With {.Address1 = "1 Main St #5", .City1 = "Rome", .Country1 = "IT", .Address2 = "2 Via Po", .Zipcode2 = "00100"}
        maps.GetMap()
        ' Field values appear as given, with spaces and the # unencoded, and unset fields as empty
        ' parameters; the map uses only the first address.
        Assert.Equal("http://www.mapquest.com/maps/map.adp?searchtype=address&formtype=search&countryid=&addtohistory=&country=IT&address=1 Main St #5&city=Rome&state=&zipcode=&submit=Get%20Map", Logged(log, 1))
        maps.GetDriving()
        ' The driving URL carries the first address in its 1 fields and the second in its 2
        ' fields, read from the second logged line.
        Assert.Equal("http://www.mapquest.com/directions/main.adp?go=1&do=nw&un=m&2tabval=address&cl=EN&ct=NA&1tabval=address&1y=IT&1a=1 Main St #5&1c=Rome&1s=&1z=&1ah=&2y=&2a=2 Via Po&2c=&2s=&2z=00100&2ah=&idx=0&id=&aid=", Logged(log, 2))
    End Sub
End Class
