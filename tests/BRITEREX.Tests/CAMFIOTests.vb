Imports System.Xml
Imports IxlaVik.BRITEREXComponents
Imports AlreZa.AlreZa
Imports AlreZa.AlreZa.CAMFIO

''' <summary>
''' CAMFIO (004) on a new copy of BRITEREXEmpty.mdb: each folder kind exported to a file and
''' imported back, the HTML and XML exports, and the viewed events and alarms.
''' </summary>
Public Class CAMFIOTests
    Implements IDisposable
    ''' <summary>
    ''' Each test gets its own session and a temporary directory named with a new GUID, so runs
    ''' never share files. Dispose deletes the directory and everything in it.
    ''' </summary>
    Private ReadOnly m_Session As CSession = Databases.OpenSession()
    Private ReadOnly m_IO As New CAMFIO(m_Session)
    Private ReadOnly m_Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "CAMFIO" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Dir, True)
    End Sub

    ' The properties each file format carries for a kind, and so what a round trip keeps.
    Private Shared Function Carried(ByVal kind As CFolder.FolderType) As String()
        ' Order matters: Describe joins the names in this order, and the HTML and XML test reads
        ' index 1 of each list.
        Select Case kind
            Case CFolder.FolderType.FT_CONTACTS
                Return Split("CategoryID LastName FirstName MI Suffix Dear BirthDate Address City Region State PostalCode Country Phone MobilePhone Email URL Company WorkDepartment WorkOffice JobTitle Profession AssistantName WorkAddress WorkCity WorkRegion WorkState WorkPostalCode WorkCountry WorkPhone WorkExtension WorkEmail WorkFax WorkURL LastmeetingDate ReferredBy Notes Anniversary CustomField1 CustomField2")
            Case CFolder.FolderType.FT_EVENTS
                Return Split("EventText Location ContactID StartDate EndDate")
            Case CFolder.FolderType.FT_TASKS
                Return Split("CategoryID Name Description AssignedTo StartDate DueDate Priority StatusID Completed DateCompleted")
            Case CFolder.FolderType.FT_NOTES
                Return Split("CategoryID Title Text")
            Case Else
                Return Split("CategoryID Text StartDate Reminder")
        End Select
    End Function

    ''' <summary>
    ''' Fifteen cases: each of the five kinds with each of the three importable file formats.
    ''' </summary>
    Public Shared Iterator Function RoundTrips() As IEnumerable(Of Object())
        For Each kind In {CFolder.FolderType.FT_CONTACTS, CFolder.FolderType.FT_EVENTS, CFolder.FolderType.FT_TASKS, CFolder.FolderType.FT_NOTES, CFolder.FolderType.FT_ALARMS}
            For Each fileFormat In {IMPORT_FILE_FORMAT.IMP_MDB, IMPORT_FILE_FORMAT.IMP_CSV, IMPORT_FILE_FORMAT.IMP_TEXT}
                Yield New Object() {kind, fileFormat}
            Next
        Next
    End Function

    <Theory, MemberData(NameOf(RoundTrips))>
    Public Sub ExportedFileImportsBackIntoAnotherFolder(ByVal kind As CFolder.FolderType, ByVal format As IMPORT_FILE_FORMAT)
        Dim source = NewFolder(kind)
        Dim added = AddSamples(kind, source.ID)
        Dim csv = format = IMPORT_FILE_FORMAT.IMP_CSV
        ' Only the CSV case adds the sparse item, with its empty fields, doubled quotes and line
        ' break. The text and Access cases carry just the two samples.
        If csv Then added.Add(AddSparse(kind, source.ID))
        ' These are the IDs that exist before the import, so the imported items are later found as
        ' those whose ID is not in this list.
        Dim before = Items(kind).Select(Function(item) item.ID).ToList()
        ' Both arrays are indexed by the import format's value. IMP_TEXT, IMP_CSV and IMP_MDB must
        ' therefore be 0, 1 and 2 for the extension and export format to match the case.
        Dim file = Path.Combine(m_Dir, "export." & {"txt", "csv", "mdb"}(format))
        Dim exportFormat = {EXPORT_FILE_FORMAT.EXP_FORMAT_TEXT, EXPORT_FILE_FORMAT.EXP_FORMAT_CSV, EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS}(format)

        Using boxes As New MessageBoxes()
            Assert.True(m_IO.ExportFolder2File(source, file, exportFormat, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL))
            ' A blank line after the header row of a text or CSV file is passed over.
            If format <> IMPORT_FILE_FORMAT.IMP_MDB Then
                Dim lines = IO.File.ReadAllLines(file).ToList()
                lines.Insert(1, "")
                IO.File.WriteAllLines(file, lines)
            End If
            ' The sparse event's contact, "Doe, Jane", is missing where the file is imported: the import makes it.
            If csv And kind = CFolder.FolderType.FT_EVENTS Then Call New CContacts(m_Session).Delete(CType(added(2), CEvent).ContactID)
            ' The import goes into a second new folder. Carried names leave out FolderID, so the
            ' target folder does not affect the comparison.
            Assert.True(m_IO.ImportFile2Folder(NewFolder(kind), file, format))
            ' Exactly two boxes are expected, the export's and the import's, both counting added.
            ' That count is 3 for CSV (two samples plus the sparse item) and 2 for the other
            ' formats.
            Assert.Equal({"Successfully exported " & added.Count & " items.", "Successfully imported " & added.Count & " items. Errors on importing 0 items."}, boxes.Texts)
        End Using
        ' The import created a new "Doe, Jane" contact. The expected event is pointed at that
        ' contact's ID before comparing, since its old contact was deleted.
        If csv And kind = CFolder.FolderType.FT_EVENTS Then CType(added(2), CEvent).ContactID = Items(CFolder.FolderType.FT_CONTACTS).Cast(Of CContact).Single(Function(c) c.LastName = "Doe" And c.FirstName = "Jane").ID
        ' Describe sorts its lines, so the order in which the import adds items does not matter.
        Assert.Equal(Describe(kind, added), Describe(kind, Items(kind).Where(Function(item) Not before.Contains(item.ID))))
    End Sub

    ' A copy of a BRITEREX database, whose contacts and events keep some fields null, imports.
    <Theory>
    <InlineData(CFolder.FolderType.FT_CONTACTS)>
    <InlineData(CFolder.FolderType.FT_EVENTS)>
    Public Sub ImportsFromACopyOfABriterexDatabase(ByVal kind As CFolder.FolderType)
        ' The samples go into the session database before it is copied, so the copied file
        ' contains them.
        Dim samples = AddSamples(kind, NewFolder(kind).ID)
        Dim file = Path.Combine(m_Dir, "copy.mdb")
        IO.File.Copy(m_Session.DatabasePath, file)
        Dim before = Items(kind).Select(Function(item) item.ID).ToList()
        Using boxes As New MessageBoxes()
            Assert.True(m_IO.ImportFile2Folder(NewFolder(kind), file, IMPORT_FILE_FORMAT.IMP_MDB))
        End Using
        ' Expecting exactly the samples back assumes the copy holds no other items of this kind.
        Assert.Equal(Describe(kind, samples), Describe(kind, Items(kind).Where(Function(item) Not before.Contains(item.ID))))
    End Sub

    ' A CSV file's dates left empty, or written all-zero as the text export writes an unset one,
    ' are read as no date.
    <Theory>
    <InlineData(CFolder.FolderType.FT_CONTACTS, "")>
    <InlineData(CFolder.FolderType.FT_EVENTS, "0000-00-00")>
    <InlineData(CFolder.FolderType.FT_TASKS, "")>
    <InlineData(CFolder.FolderType.FT_NOTES, "0000-00-00")>
    <InlineData(CFolder.FolderType.FT_ALARMS, "0000-00-00")>
    Public Sub CsvImportReadsAnEmptyOrAllZeroDateAsNoDate(ByVal kind As CFolder.FolderType, ByVal unset As String)
        Dim source = NewFolder(kind)
        AddSparse(kind, source.ID)
        Dim file = Path.Combine(m_Dir, "export.csv")
        Dim before = Items(kind).Select(Function(item) item.ID).ToList()
        Using boxes As New MessageBoxes()
            Assert.True(m_IO.ExportFolder2File(source, file, EXPORT_FILE_FORMAT.EXP_FORMAT_CSV, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL))
            ' The pattern matches every quoted digits-dash-digits-dash-digits value, which is each
            ' date the CSV export wrote. It replaces each one with the quoted unset form of the
            ' case.
            IO.File.WriteAllText(file, System.Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(file), """\d+-\d+-\d+""", """" & unset & """"))
            Assert.True(m_IO.ImportFile2Folder(NewFolder(kind), file, IMPORT_FILE_FORMAT.IMP_CSV))
            Assert.Equal("Successfully imported 1 items. Errors on importing 0 items.", boxes.Texts.Last())
        End Using
        Dim imported = Items(kind).Single(Function(item) Not before.Contains(item.ID))
        ' Each carried name containing "Date", plus Anniversary, must come back as OLE Automation
        ' day 0, the value used for no date.
        For Each name In Carried(kind).Where(Function(n) n.Contains("Date") Or n = "Anniversary")
            Assert.Equal(Date.FromOADate(0), CDate(CallByName(imported, name, CallType.Get)))
        Next
    End Sub

    ' An Access file exported and imported from, then renamed, keeps its items when its old name
    ' is exported to again: the export and the import let go of the file.
    <Theory>
    <InlineData(CFolder.FolderType.FT_CONTACTS)>
    <InlineData(CFolder.FolderType.FT_EVENTS)>
    <InlineData(CFolder.FolderType.FT_TASKS)>
    <InlineData(CFolder.FolderType.FT_NOTES)>
    <InlineData(CFolder.FolderType.FT_ALARMS)>
    Public Sub ExportingAgainToAnAccessFileNameLeavesTheRenamedFile(ByVal kind As CFolder.FolderType)
        Dim file = Path.Combine(m_Dir, "export.mdb")
        Dim source = NewFolder(kind)
        Dim samples = AddSamples(kind, source.ID)
        Dim before As List(Of Long)
        Using boxes As New MessageBoxes()
            m_IO.ExportFolder2File(source, file, EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL)
            m_IO.ImportFile2Folder(NewFolder(kind), file, IMPORT_FILE_FORMAT.IMP_MDB)
            IO.File.Move(file, file & ".old")
            source = NewFolder(kind)
            AddSparse(kind, source.ID)
            ' The second export writes a different, sparse folder under the old name. The import
            ' below reads the renamed file, which must still hold the first two samples.
            m_IO.ExportFolder2File(source, file, EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL)
            ' IDs are taken after the earlier import and the second export, so only what the last
            ' import adds is compared.
            before = Items(kind).Select(Function(item) item.ID).ToList()
            Assert.True(m_IO.ImportFile2Folder(NewFolder(kind), file & ".old", IMPORT_FILE_FORMAT.IMP_MDB))
        End Using
        Assert.Equal(Describe(kind, samples), Describe(kind, Items(kind).Where(Function(item) Not before.Contains(item.ID))))
    End Sub

    ''' <summary>
    ''' Ten cases: each of the five kinds with HTML and with XML.
    ''' </summary>
    Public Shared Iterator Function Documents() As IEnumerable(Of Object())
        For Each kind In {CFolder.FolderType.FT_CONTACTS, CFolder.FolderType.FT_EVENTS, CFolder.FolderType.FT_TASKS, CFolder.FolderType.FT_NOTES, CFolder.FolderType.FT_ALARMS}
            Yield New Object() {kind, EXPORT_FILE_FORMAT.EXP_FORMAT_HTML}
            Yield New Object() {kind, EXPORT_FILE_FORMAT.EXP_FORMAT_XML}
        Next
    End Function

    <Theory, MemberData(NameOf(Documents))>
    Public Sub ExportsHtmlAndXmlWithOneRowPerItem(ByVal kind As CFolder.FolderType, ByVal format As EXPORT_FILE_FORMAT)
        Dim source = NewFolder(kind)
        Dim samples = AddSamples(kind, source.ID)
        Dim file = Path.Combine(m_Dir, "export." & If(format = EXPORT_FILE_FORMAT.EXP_FORMAT_XML, "xml", "html"))
        Using boxes As New MessageBoxes()
            Assert.True(m_IO.ExportFolder2File(source, file, format, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL))
            Assert.Equal({"Successfully exported 2 items."}, boxes.Texts)
        End Using
        Dim text = IO.File.ReadAllText(file)
        If format = EXPORT_FILE_FORMAT.EXP_FORMAT_XML Then
            Dim doc As New XmlDocument
            doc.LoadXml(text)
            ' The XML root has one child element per exported item, two for the two samples.
            Assert.Equal(2, doc.DocumentElement.ChildNodes.Count)
        Else
            ' Splitting on "<tr>" gives one more piece than there are rows. Three rows are
            ' expected for two items, so the page has one row besides the items.
            Assert.Equal(3, Split(text, "<tr>").Length - 1)
        End If
        ' Each item's texts are there, encoded: every carried one in the HTML page, the second one
        ' (last name, location, name, title or text) in the XML file.
        For Each item In samples
            For Each name In If(format = EXPORT_FILE_FORMAT.EXP_FORMAT_XML, {Carried(kind)(1)}, Carried(kind))
                Dim value = CallByName(item, name, CallType.Get)
                ' Only String values are checked, and in their HtmlEncode form. The samples' "&",
                ' "<" and ">" must therefore appear encoded, while dates and numbers are passed
                ' over.
                If TypeOf value Is String Then Assert.Contains(Net.WebUtility.HtmlEncode(value), text)
            Next
        Next
    End Sub

    ' Kind, Outlook folder and item type, the Outlook and BRITEREX properties an item is matched
    ' by, an Outlook property the export writes, and the BRITEREX properties the import gets back.
    Public Shared Iterator Function OutlookKinds() As IEnumerable(Of Object())
        ' The last field is a space-separated list of names, split later and passed to Describe.
        Yield New Object() {CFolder.FolderType.FT_CONTACTS, Outlook.OlDefaultFolders.olFolderContacts, Outlook.OlItemType.olContactItem, "LastName", "LastName", "JobTitle", "LastName FirstName MI Address City State Country PostalCode MobilePhone Company JobTitle Profession AssistantName BirthDate Anniversary"}
        Yield New Object() {CFolder.FolderType.FT_EVENTS, Outlook.OlDefaultFolders.olFolderCalendar, Outlook.OlItemType.olAppointmentItem, "Subject", "EventText", "Location", "EventText Location StartDate EndDate Reminder"}
        Yield New Object() {CFolder.FolderType.FT_TASKS, Outlook.OlDefaultFolders.olFolderTasks, Outlook.OlItemType.olTaskItem, "Subject", "Name", "Body", "Name Description StartDate DueDate Completed"}
        Yield New Object() {CFolder.FolderType.FT_NOTES, Outlook.OlDefaultFolders.olFolderNotes, Outlook.OlItemType.olNoteItem, "Subject", "Title", "Body", "Title"}
    End Function

    <Theory, MemberData(NameOf(OutlookKinds))>
    Public Sub ExportsToOutlookInEachModeThenImportsItsFolderAndSubfolder(ByVal kind As CFolder.FolderType, ByVal olFolder As Outlook.OlDefaultFolders, ByVal olType As Outlook.OlItemType,
                                                                        ByVal olKey As String, ByVal key As String, ByVal olChanged As String, ByVal kept As String)
        Dim source = NewFolder(kind)
        Dim samples = AddSamples(kind, source.ID)
        Dim app As New Outlook.Application
        Dim folder = app.GetNamespace("MAPI").GetDefaultFolder(olFolder)
        ' The test runs against the live default Outlook folder, which may already hold items.
        ' count is its current size plus the two samples the first export must add.
        Dim count = folder.Items.Count + 2
        ' Finds the one Outlook item whose olKey matches the first sample's key. Single throws if
        ' an export left a duplicate.
        Dim first = Function() folder.Items.Cast(Of Object)().Single(Function(item) CStr(CallByName(item, olKey, CallType.Get)) = CStr(CallByName(samples(0), key, CallType.Get)))

        Using boxes As New MessageBoxes()
            Assert.True(m_IO.ExportFolder2File(source, "", EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK, IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL))
            Assert.Equal(count, folder.Items.Count)
            ' Outlook's own changes are kept by OUTLOOKOVERAMF and overwritten by AMFOVEROUTLOOK;
            ' neither adds an item that Outlook has.
            CallByName(first(), olChanged, CallType.Let, If(kind = CFolder.FolderType.FT_NOTES, first().Subject & vbNewLine, "") & "Changed")
            Assert.True(m_IO.ExportFolder2File(source, "", EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK, IMPORTEXPORT_OUTLOOK_MODE.IEOM_OUTLOOKOVERAMF))
            Assert.EndsWith("Changed", CStr(CallByName(first(), olChanged, CallType.Get)))
            Assert.True(m_IO.ExportFolder2File(source, "", EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK, IMPORTEXPORT_OUTLOOK_MODE.IEOM_AMFOVEROUTLOOK))
            Assert.DoesNotContain("Changed", CStr(CallByName(first(), olChanged, CallType.Get)))
            Assert.Equal(count, folder.Items.Count)
            ' Three exports, each with its own box counting two items, in the three modes.
            Assert.Equal(Enumerable.Repeat("Successfully exported 2 items.", 3), boxes.Texts)
        End Using

        ' The extra item gets "In a subfolder" as its key, or as its body for a note. It is saved,
        ' then moved into a new subfolder of the default folder.
        Dim extra = app.CreateItem(olType)
        CallByName(extra, If(kind = CFolder.FolderType.FT_NOTES, "Body", olKey), CallType.Let, "In a subfolder")
        extra.Save()
        extra.Move(folder.Folders.Add("Subfolder"))
        Dim before = Items(kind).Select(Function(item) item.ID).ToList()
        Using boxes As New MessageBoxes()
            Assert.True(m_IO.ImportFile2Folder(NewFolder(kind), "", IMPORT_FILE_FORMAT.IMP_OUTLOOK))
            ' One box for each folder, the subfolder's first.
            Assert.Equal({"Successfully imported 1 items. Errors on importing 0 items.", "Successfully imported " & count & " items. Errors on importing 0 items."}, boxes.Texts)
        End Using
        Dim added = Items(kind).Where(Function(item) Not before.Contains(item.ID)).ToList()
        ' One more than count: everything the default folder held after the exports, plus the
        ' subfolder's item.
        Assert.Equal(count + 1, added.Count)
        Assert.Contains("In a subfolder", Describe(kind, added, {key}))
        Dim imported = Describe(kind, added, Split(kept))
        ' Contains rather than equality is used because the import also brings in items the
        ' Outlook folder held before the test.
        Assert.All(Describe(kind, samples, Split(kept)), Sub(sample) Assert.Contains(sample, imported))
    End Sub

    ' The modes that look for a matching Outlook contact pass over a distribution list.
    <Fact>
    Public Sub ExportsContactsToOutlookBesideADistributionList()
        Dim source = NewFolder(CFolder.FolderType.FT_CONTACTS)
        ' A single contact named after the folder, whose name includes a GUID, so it matches no
        ' other contact.
        Call New CContacts(m_Session).Add(New CContact With {.FolderID = source.ID, .LastName = source.Name})
        Dim app As New Outlook.Application
        Dim folder = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
        Dim list = app.CreateItem(Outlook.OlItemType.olDistributionListItem)
        list.DLName = "Team"
        list.Save()
        ' Only the exported contact may be added. The distribution list is deleted in Finally,
        ' even when an assert fails.
        Dim count = folder.Items.Count + 1
        Try
            Using boxes As New MessageBoxes()
                Assert.True(m_IO.ExportFolder2File(source, "", EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK, IMPORTEXPORT_OUTLOOK_MODE.IEOM_AMFOVEROUTLOOK))
                Assert.True(m_IO.ExportFolder2File(source, "", EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK, IMPORTEXPORT_OUTLOOK_MODE.IEOM_OUTLOOKOVERAMF))
                Assert.Equal(Enumerable.Repeat("Successfully exported 1 items.", 2), boxes.Texts)
            End Using
            Assert.Equal(count, folder.Items.Count)
        Finally
            list.Delete()
        End Try
    End Sub

    <Fact>
    Public Sub SavesViewedEventsAndAlarmsUnderTheNegatedHighestID()
        ' A new database has no events and no alarms.
        Assert.Equal(0L, m_IO.GetMaxEventID())
        Assert.Equal(0L, m_IO.GetMaxAlarmID())
        AddSamples(CFolder.FolderType.FT_EVENTS, NewFolder(CFolder.FolderType.FT_EVENTS).ID)
        AddSamples(CFolder.FolderType.FT_ALARMS, NewFolder(CFolder.FolderType.FT_ALARMS).ID)
        Dim maxEvent = Items(CFolder.FolderType.FT_EVENTS).Max(Function(item) item.ID)
        Dim maxAlarm = Items(CFolder.FolderType.FT_ALARMS).Max(Function(item) item.ID)
        Assert.Equal(maxEvent, m_IO.GetMaxEventID())
        Assert.Equal(maxAlarm, m_IO.GetMaxAlarmID())

        ' Each save should leave one row holding the negated highest ID with user 0, as Query
        ' checks.
        m_IO.SaveInViewedEvents(m_IO.GetMaxEventID())
        m_IO.SaveInViewedAlarms(m_IO.GetMaxAlarmID())
        Assert.Equal({-maxEvent & " 0"}, Query("SELECT VE_EventID, VE_UserID, VE_Date FROM ViewedEvents"))
        Assert.Equal({-maxAlarm & " 0"}, Query("SELECT VA_AlarmID, VA_UserID, VA_Date FROM ViewedAlarms"))
    End Sub

    ' Rows as "id user", for rows dated within the last minute.
    Private Function Query(ByVal sql As String) As List(Of String)
        ' Every row's third column must fall within the last minute. The first two columns are
        ' returned as Long values joined by a space.
        Dim command As New CAMFADO.Command(m_Session.AdoMode)
        command.Connection = m_Session.Connect2Database
        command.CommandText = sql
        Dim rows As New List(Of String)
        Dim reader = command.ExecuteReader
        While reader.Read
            Assert.InRange(CDate(reader(2)), Now.AddMinutes(-1), Now)
            rows.Add(CLng(reader(0)) & " " & CLng(reader(1)))
        End While
        reader.Close()
        Return rows
    End Function

    ' A new folder of the kind under the kind's main folder.
    Friend Function NewFolder(ByVal kind As CFolder.FolderType) As CFolder
        Dim folders As New CFolders(m_Session)
        ' The GUID keeps folder names unique. Add is expected to set folder.ID, which callers read
        ' to place items.
        Dim folder As New CFolder With {.Name = "CAMFIO " & Guid.NewGuid().ToString("N"), .ItemsType = kind, .ParentID = folders.GetMainFolderID(kind)}
        folders.Add(folder)
        Return folder
    End Function

    ' Every item of the kind in the database.
    Friend Function Items(ByVal kind As CFolder.FolderType) As List(Of CAMFItem)
        ' Declared as Object and late-bound, so one loop serves all five collection types. The
        ' empty criteria load every item, and tasks and notes use their "1" loaders.
        Dim all As Object
        Select Case kind
            Case CFolder.FolderType.FT_CONTACTS
                all = New CContacts(m_Session)
                all.LoadContactsWithCriteria("")
            Case CFolder.FolderType.FT_EVENTS
                all = New CEvents(m_Session)
                all.LoadEventsWithCriteria("")
            Case CFolder.FolderType.FT_TASKS
                all = New CTasks(m_Session)
                all.LoadTasksWithCriteria1("")
            Case CFolder.FolderType.FT_NOTES
                all = New CNotes(m_Session)
                all.LoadNotesWithCriteria1("")
            Case Else
                all = New CAlarms(m_Session)
                all.LoadAlarmsWithCriteria("")
        End Select
        Dim list As New List(Of CAMFItem)
        For Each item In all
            list.Add(item)
        Next
        Return list
    End Function

    ' The carried properties of each item, one line per item, sorted.
    Friend Shared Function Describe(ByVal kind As CFolder.FolderType, ByVal items As IEnumerable(Of CAMFItem), Optional ByVal names As String() = Nothing) As List(Of String)
        ' Properties are joined by "|" in the order given, using names when passed and
        ' Carried(kind) otherwise. Lines are sorted, so two lists compare equal whatever their
        ' order.
        Return items.Select(Function(item) String.Join("|", (If(names, Carried(kind))).Select(Function(name) CStr(CallByName(item, name, CallType.Get))))).OrderBy(Function(line) line).ToList()
    End Function

    ' Two items of the kind in the folder, with every carried property set (dates at midnight,
    ' as the text formats keep only the day); one is dated in the past, one in the future.
    Friend Function AddSamples(ByVal kind As CFolder.FolderType, ByVal folderID As Integer) As List(Of CAMFItem)
        ' Each call adds a new "Business" category, and its returned ID becomes the samples'
        ' CategoryID.
        Dim category = New CCategories(m_Session).Add(New CCategory With {.Name = "Business"})
        Dim added As New List(Of CAMFItem)
        For i = 1 To 2
            ' Sample 1 is dated thirty days before today and sample 2 thirty days after.
            Dim day = Today.AddDays(If(i = 1, -30, 30))
            Select Case kind
                Case CFolder.FolderType.FT_CONTACTS
                    Dim contact As New CContact With {.FolderID = folderID, .CategoryID = category, .BirthDate = #3/7/1975#.AddDays(i), .LastmeetingDate = day, .Anniversary = #6/1/2001#.AddDays(i)}
                    ' Each carried text property gets its name and the index, such as "City 1".
                    ' Category, dates and Anniversary are skipped, and Company and Address are
                    ' then overwritten with values containing a comma, an ampersand and a hash.
                    For Each name In Carried(kind).Where(Function(n) n <> "CategoryID" And Not n.EndsWith("Date") And n <> "Anniversary")
                        CallByName(contact, name, CallType.Let, name & " " & i)
                    Next
                    contact.Company = "Smith, Jones & Co " & i
                    contact.Address = "Flat #" & i & ", Elm St"
                    Dim contacts As New CContacts(m_Session)
                    contacts.Add(contact)
                    added.Add(contact)
                Case CFolder.FolderType.FT_EVENTS
                    ' Each event gets its own new contact, and only the first contact has a middle
                    ' initial.
                    Dim contact As New CContact With {.FolderID = folderID, .LastName = "Smith" & i, .FirstName = "John", .MI = If(i = 1, "Q", "")}
                    Dim contacts As New CContacts(m_Session)
                    contacts.Add(contact)
                    ' EventText contains HTML tags, and Location contains a comma, so exports must
                    ' encode or quote them for the text to read back.
                    Dim [event] As New CEvent With {.FolderID = folderID, .EventText = "Meeting <b>" & i & "</b>", .Location = "Room, " & i, .ContactID = contact.ID, .StartDate = day, .EndDate = day.AddDays(1), .Reminder = 15, .EType = "E"}
                    Dim events As New CEvents(m_Session)
                    events.Add([event])
                    added.Add([event])
                Case CFolder.FolderType.FT_TASKS
                    Dim task As New CTask With {.FolderID = folderID, .CategoryID = category, .Name = "Task " & i, .Description = "Call the bank, then " & i, .AssignedTo = "Anna & Bob " & i, .StartDate = day, .DueDate = day.AddDays(2), .Priority = "High", .StatusID = i, .Completed = 40 + i, .DateCompleted = day.AddDays(1)}
                    Dim tasks As New CTasks(m_Session)
                    tasks.Add(task)
                    added.Add(task)
                Case CFolder.FolderType.FT_NOTES
                    Dim note As New CNote With {.FolderID = folderID, .CategoryID = category, .Title = "Note " & i, .Text = "Buy milk & eggs " & i}
                    Dim notes As New CNotes(m_Session)
                    notes.Add(note)
                    added.Add(note)
                Case Else
                    ' Text with angle brackets checks that HTML and XML exports encode it.
                    Dim alarm As New CAlarm With {.FolderID = folderID, .CategoryID = category, .Text = "Alarm <" & i & ">", .StartDate = day, .ReminderDate = day, .Reminder = 10 + i}
                    Dim alarms As New CAlarms(m_Session)
                    alarms.Add(alarm)
                    added.Add(alarm)
            End Select
        Next
        Return added
    End Function

    ' An item of the kind in the folder with empty fields (the first one too, but an event's text)
    ' and doubled quotes and a line break in a text, all of which the CSV import reads back.
    Friend Function AddSparse(ByVal kind As CFolder.FolderType, ByVal folderID As Integer) As CAMFItem
        ' Built for every kind, but stored only for contacts and for events, where it becomes the
        ' event's contact.
        Dim contact As New CContact With {.FolderID = folderID, .CategoryID = 0, .LastName = "Doe", .FirstName = "Jane", .Address = "12 ""Elm"" St" & vbCrLf & "Flat 3"}
        Dim item As CAMFItem
        Select Case kind
            Case CFolder.FolderType.FT_CONTACTS
                Call New CContacts(m_Session).Add(contact)
                Return contact
            Case CFolder.FolderType.FT_EVENTS
                Call New CContacts(m_Session).Add(contact)
                item = New CEvent With {.FolderID = folderID, .EventText = "Say ""hi""" & vbCrLf & "twice", .Location = "", .ContactID = contact.ID, .StartDate = Today, .EndDate = Today, .EType = "E"}
                Call New CEvents(m_Session).Add(item)
            Case CFolder.FolderType.FT_TASKS
                ' The task has no category, description, assignee, priority or completion, so
                ' those columns are empty in the CSV.
                item = New CTask With {.FolderID = folderID, .Name = "Say ""hi""" & vbCrLf & "twice", .StatusID = 1, .StartDate = Today, .DueDate = Today, .DateCompleted = Today}
                Call New CTasks(m_Session).Add(item)
            Case CFolder.FolderType.FT_NOTES
                item = New CNote With {.FolderID = folderID, .Title = "Say ""hi""" & vbCrLf & "twice"}
                Call New CNotes(m_Session).Add(item)
            Case Else
                item = New CAlarm With {.FolderID = folderID, .CategoryID = 0, .Text = "Ring ""twice""" & vbCrLf & "at noon", .StartDate = Today, .ReminderDate = Today}
                Call New CAlarms(m_Session).Add(item)
        End Select
        Return item
    End Function
End Class
