Imports IxlaVik.BRITEREXComponents

''' <summary>
''' CSession on a fresh database: logging in and out, the database's version, finding a contact by
''' phone number, the folder tree and the refusal of a viewer's write.
''' </summary>
Public Class SessionTests
    ''' <summary>
    ''' Each test instance gets its own session, logged in as Administrator, as the next test shows.
    ''' </summary>
    Private ReadOnly s As CSession = Databases.OpenSession()

    <Fact>
    Public Sub LogsInReadsVersionAndLogsOut()
        Assert.Equal("Administrator", s.UserName)
        ' The Administrator counts only as an administrator, not as a data editor or a data
        ' viewer.
        Assert.Equal({True, False, False}, {s.IsAdministrator, s.IsDataEditor, s.IsDataViewer})
        Dim version = "", type = ""
        ' GetDBInfo fills the two ByRef strings; the empty database reports version "1.0" and type
        ' "BRITEREX".
        Assert.True(s.GetDBInfo(version, type))
        Assert.Equal({"1.0", "BRITEREX"}, {version, type})
        ' A wrong password returns False and leaves the current login connected.
        Assert.False(s.CheckUser("Administrator", "wrong"))
        Assert.True(s.IsUserConnected)
        s.DisconnecttUser()
        Assert.False(s.IsUserConnected)
        ' After the user disconnects, even building a collection on the session throws.
        Assert.ThrowsAny(Of Exception)(Function() New CContacts(s))
    End Sub

    <Fact>
    Public Sub ConnectsMoreTimesThanThePoolHasConnections()
        Dim version = "", type = ""
        ' Each GetDBInfo connects again, and 40 calls in a row must all succeed.
        For i = 1 To 40
            Assert.True(s.GetDBInfo(version, type))
        Next
    End Sub

    <Fact>
    Public Sub FindsContactByAnyOfItsPhoneNumbers()
        Dim c As New CContact With {.FolderID = 1, .LastName = "Lee", .Phone = "555-1", .MobilePhone = "555-2", .WorkPhone = "555-3", .WorkFax = "555-4"}
        Call New CContacts(s).AddContacts(c)
        ' WorkFax, the last of the four numbers, also finds the contact; a number that no contact
        ' has gives -1.
        Assert.Equal(CInt(c.ID), s.GetContactIDByPhoneNumber("555-4"))
        Assert.Equal(-1, s.GetContactIDByPhoneNumber("555-9"))
    End Sub

    <Fact>
    Public Sub FindsNoteIDAndFolderBySubject()
        Dim note As New CNote With {.FolderID = 3, .Title = "Idea"}
        Call New CNotes(s).Add(note)
        Dim id, folderID As Integer
        ' The query must name its columns ID and FolderID; GetObjectID copies them into the two
        ' ByRef integers.
        Assert.True(s.GetObjectID("SELECT NOT_ID AS ID, NOT_FolderID AS FolderID FROM Notes WHERE NOT_Title = 'Idea'", id, folderID))
        Assert.Equal({CInt(note.ID), 3}, {id, folderID})
    End Sub

    <Fact>
    Public Sub FillsTreeWithChildrenOfParent()
        Dim root As New TreeNode("root")
        ' Rows whose third column equals the parent value 1 become children, so A and C are added
        ' and B, with 2 there, is left out. The fourth column minus one becomes the node's
        ' ImageIndex.
        s.fill_treeview(1, root, {{"10", "", "1", "2", "A"}, {"11", "", "2", "1", "B"}, {"12", "", "1", "1", "C"}}, 3)
        Assert.Equal({"A", "C"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({1, 0}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.ImageIndex))
    End Sub

    <Fact>
    Public Sub ViewerIsRefusedAWrite()
        ' Rights 4 makes this user a viewer.
        Dim viewer As New CUser With {.Name = "Guest", .Password = "g", .Rights = 4}
        Call New CUsers(s).Add(viewer)
        Assert.True(s.CheckUser("Guest", "g"))
        Using boxes As New MessageBoxes()
            Assert.Equal(0L, New CContacts(s).Add(New CContact With {.FolderID = 1, .LastName = "Lee"}))
            ' The refusal is shown as exactly one box with this text.
            Assert.Equal({"You don't have rights to insert/edit data"}, boxes.Texts)
        End Using
        ' The refused Add leaves the Contacts table empty.
        Assert.Equal(0L, Items.Scalar(s, "SELECT COUNT(*) FROM Contacts"))
    End Sub
End Class
