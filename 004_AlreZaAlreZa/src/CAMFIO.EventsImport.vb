' Imports events into a given folder from three sources: a comma-separated file with quoted
' fields, a tab-separated file, and the Outlook calendar, whose subfolders are walked recursively.
' Each path refills one CEvent per call for every record with the folder's ID, text, location and
' dates. It hands that CEvent to CEvents.AddEvents and, when the event has already ended, passes
' GetMaxEventID to SaveInViewedEvents right after the insert. The file readers treat the first
' line as a header and expect six fields per row: text, location, contact name, then start, end
' and last-update dates as year-month-day. Every import shows a message box with its counts from
' its Finally block, even when it fails, and rethrows any error as a new exception that carries
' only the original message.
Option Compare Text
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class CAMFIO


#Region "Import/Export Events"
    ''' <summary>
    ''' Reads a comma-separated file whose fields are wrapped in double quotes, and adds one event
    ''' per line after the header to BRITEREXFolder. A missing file returns False without an error. Any
    ''' bad line throws and stops the whole import.
    ''' </summary>
    Private Function ImportEventsFromCSV(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        ' One CEvent is created per call and refilled for every row, so any property a row does
        ' not assign keeps the value from the row before.
        Dim newEvent As New IxlaVik.BRITEREXComponents.CEvent
        ' CEvents is bound to the session in m_Session, and its AddEvents reports each row's
        ' outcome as a Boolean.
        Dim oEvents As New IxlaVik.BRITEREXComponents.CEvents(m_Session)
       
        Dim oNewFolder As New IxlaVik.BRITEREXComponents.CFolder
        Dim oFolders As New IxlaVik.BRITEREXComponents.CFolders(m_Session)

        Dim MessageText As String
        MessageText = ""

        ' ImportedItems counts every data row sent to AddEvents, failed ones included, while
        ' ErrorItems counts only the rows for which AddEvents returned False.
        Dim ImportedItems As Integer = 0
        Dim ErrorItems As Integer = 0

        Try

            ' When the file is missing, nothing is read and the function keeps its default False,
            ' yet the Finally block still shows the message box with both counts at zero.
            If System.IO.File.Exists(FileName) Then
                'Open existing file
                Dim fsSource As System.IO.StreamReader
                fsSource = System.IO.File.OpenText(FileName)

                Dim strRecord As String
                ' Every non-blank record is kept here, and item 0 is the header line that each
                ' later record is compared with to decide whether to skip it.
                Dim arRecords As New ArrayList

                ' Data
                Dim newEventRows As ArrayList
                Dim newEventRow As String
                ' Fields are split on the three-character sequence quote, comma, quote, so the
                ' parser expects every field, the first and last included, to be enclosed in
                ' quotes.
                Dim FieldsDelimeter As String = ","

                Do
                    ' ReadLine returns Nothing once the end of the file is reached, and that is
                    ' what ends the outer Do loop.
                    strRecord = fsSource.ReadLine
                    ' A quoted field may hold line breaks: while its quotes do not pair up, the
                    ' record goes on in the next line.
                    Do While (Len(strRecord) - Len(Replace(strRecord, """", ""))) Mod 2 = 1 And Not fsSource.EndOfStream
                        ' Pieces are joined with vbCrLf whatever line ending the file used, so a
                        ' multi-line field always carries CR LF breaks into the event.
                        strRecord = strRecord & vbCrLf & fsSource.ReadLine
                    Loop
                    ' In VB an empty string equals Nothing, so a blank line is passed over. Only
                    ' the end of the file, where ReadLine returns Nothing, ends the loop.
                    If strRecord <> Nothing Then
                        ' Under Option Compare Text the header check below ignores case, and it
                        ' compares content rather than position, so a later record identical to
                        ' the header, ignoring case, is skipped as well.
                        arRecords.Add(strRecord)
                        'skip the first line
                        If (strRecord <> arRecords.Item(0)) Then

                            ' nStartFrom is where the next search for a separator begins;
                            ' nStartFrom2 is the 1-based position of the current field's opening
                            ' quote and starts at 1 for the first field.
                            Dim nStartFrom As Long
                            Dim nStartFrom2 As Long = 1
                            Dim QuotesOccurence As Long

                            Dim FoundAt As Long

                            newEventRow = strRecord
                            newEventRows = New ArrayList

                            nStartFrom = nStartFrom2

                            ' InStr is 1-based and returns 0 when no quote-comma-quote sequence
                            ' remains, which ends the loop below.
                            FoundAt = InStr(CInt(nStartFrom), newEventRow, """" & FieldsDelimeter & """", CompareMethod.Text)

                            Do While (FoundAt > 0) And (FoundAt <= newEventRow.Length)
                                'count quotes before all columns exept the first one. If quotes occures odd times (1,3,5) than this delimeter inside string

                                Dim CurPos As Long = 1
                                ' CurPos counts the quote of the match plus any run of quotes just
                                ' before it, back to the field's opening quote at nStartFrom2,
                                ' which is not counted. An even total means that quote is an
                                ' escaped "" inside the text, so the search goes on past it.
                                Dim StartPos As Long = FoundAt - 1
                                Dim TestChar As String = Mid(newEventRow, CInt(StartPos), 1)

                                Do While (StartPos > nStartFrom2) And (TestChar = """")
                                    'count quotes before searching char
                                    CurPos += 1
                                    StartPos -= 1
                                    TestChar = Mid(newEventRow, CInt(StartPos), 1)
                                Loop

                                ' Example: in the record "a"",""b" the match at position 4 has one
                                ' quote before it, at 3, so CurPos is 2 and the search resumes at
                                ' 5; no further match exists, so the record yields a single field
                                ' that later becomes a","b.
                                If CurPos Mod 2 = 0 Then
                                    'no columns separator found, it is in text
                                    nStartFrom = FoundAt + 1
                                Else
                                    'text separator
                                    newEventRows.Add(Mid(newEventRow, CInt(nStartFrom2 + 1), CInt(FoundAt - nStartFrom2 - 1)))
                                    ' Skipping the comma lands on the next field's opening quote,
                                    ' which becomes both the new search start and the new field
                                    ' start.
                                    nStartFrom = FoundAt + 2
                                    nStartFrom2 = nStartFrom
                                End If
                                FoundAt = InStr(CInt(nStartFrom), newEventRow, """" & FieldsDelimeter & """")
                            Loop
                            ' The last field is cut with a length of the whole record less two,
                            ' which runs past its end, so Mid returns the rest of the record
                            ' including the closing quote: for "a","b""","c" it yields c followed
                            ' by a quote. When that field is the sixth, the quote stripping below
                            ' removes it.
                            newEventRows.Add(Mid(newEventRow, CInt(nStartFrom2 + 1), newEventRow.Length - 2))

                            ' Field 0 is unescaped in three steps: each doubled quote is parked as
                            ' @#, the remaining single quotes are dropped, then @# turns back into
                            ' one quote, so b"" becomes b".
                            newEventRows.Item(0) = Replace(newEventRows.Item(0), """""", "@#")
                            newEventRows.Item(0) = Replace(newEventRows.Item(0), """", "")
                            newEventRows.Item(0) = Replace(newEventRows.Item(0), "@#", """")

                            ' A row with fewer than six fields makes ArrayList.Item throw, which
                            ' stops the whole import, and fields past the sixth are ignored.
                            newEvent.EventText = newEventRows.Item(0)
                            newEvent.Location = newEventRows.Item(1)
                            ' Fields 1 and 2 are used as parsed, with escaped quotes still
                            ' doubled, and field 2 holds a contact name that GetContactIDByName
                            ' turns into an ID.
                            newEvent.ContactID = Me.GetContactIDByName(newEventRows.Item(2))
                            newEventRows.Item(3) = Replace(newEventRows.Item(3), """", "")
                            ' An empty or all-zero start date is replaced with 1899-12-30, so
                            ' Split yields three parts for those rows. An end date set this way
                            ' lies in the past and causes the row to be marked viewed below.
                            If newEventRows.Item(3) = "" Or newEventRows.Item(3) = "0000-00-00" Then newEventRows.Item(3) = "1899-12-30"
                            Dim arTmp As Object = Microsoft.VisualBasic.Split(newEventRows.Item(3), "-")
                            ' Dates must be year-month-day separated by "-", and an empty or
                            ' all-zero one is read as the OLE Automation zero date 1899-12-30. They
                            ' are converted late-bound, so a malformed part throws.
                            newEvent.StartDate = New Date(arTmp(0), arTmp(1), arTmp(2))
                            newEventRows.Item(4) = Replace(newEventRows.Item(4), """", "")
                            If newEventRows.Item(4) = "" Or newEventRows.Item(4) = "0000-00-00" Then newEventRows.Item(4) = "1899-12-30"
                            arTmp = Microsoft.VisualBasic.Split(newEventRows.Item(4), "-")
                            newEvent.EndDate = New Date(arTmp(0), arTmp(1), arTmp(2))
                            newEventRows.Item(5) = Replace(newEventRows.Item(5), """", "")
                            If newEventRows.Item(5) = "" Or newEventRows.Item(5) = "0000-00-00" Then newEventRows.Item(5) = "1899-12-30"
                            arTmp = Microsoft.VisualBasic.Split(newEventRows.Item(5), "-")
                            newEvent.DateLastUpdate = New Date(arTmp(0), arTmp(1), arTmp(2))

                            'assign foldeID it is foolder where inserted
                            newEvent.FolderID = BRITEREXFolder.ID

                            'insert this row
                            If Not oEvents.AddEvents(newEvent) Then
                                ErrorItems += 1
                            End If
                            ' This count grows even when AddEvents failed, so the imported total
                            ' in the message includes the errors.
                            ImportedItems += 1

                            ' Events that have already ended are handled right after their insert:
                            ' the value GetMaxEventID returns at that moment goes to
                            ' SaveInViewedEvents.
                            If newEvent.EndDate < Now Then
                                SaveInViewedEvents(GetMaxEventID)
                            End If

                        Else
                            'skip the first line

                            ImportedItems += 0
                        End If 'end if sting not first string 

                    End If 'end if string not nothing
                Loop Until strRecord Is Nothing

                fsSource.Close()

                ImportEventsFromCSV = True

            End If


        Catch ex As Exception
            ImportEventsFromCSV = False
            ' Only the message of the original exception is kept; its type and stack trace are not
            ' passed on as an inner exception.
            Throw New Exception("CAMFIO ImportEventsFromText: " & ex.Message)

        Finally

            ' Finally runs on success, on a missing file and on failure alike, so the counts shown
            ' are those reached before any exception, and the box appears before the wrapped
            ' exception reaches the caller.
            MessageText = "Successfully imported " & CStr(ImportedItems) & " items. Errors on importing " & _
             CStr(ErrorItems) & " items."
            MsgBox(MessageText, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

        End Try


    End Function

    ''' <summary>
    ''' Tab-separated counterpart of ImportEventsFromCSV with the same header skip, six-field
    ''' layout, counting and message box, but fields are used exactly as split: no quotes are
    ''' removed and a tab inside a field cannot be escaped.
    ''' </summary>
    Private Function ImportEventsFromText(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        Dim newEvent As New IxlaVik.BRITEREXComponents.CEvent
        Dim oEvents As New IxlaVik.BRITEREXComponents.CEvents(m_Session)
       
        Dim oNewFolder As New IxlaVik.BRITEREXComponents.CFolder
        Dim oFolders As New IxlaVik.BRITEREXComponents.CFolders(m_Session)

        Dim MessageText As String
        MessageText = ""

        Dim ImportedItems As Integer = 0
        Dim ErrorItems As Integer = 0

        Try

            If System.IO.File.Exists(FileName) Then
                'Open existing file
                Dim fsSource As System.IO.StreamReader
                fsSource = System.IO.File.OpenText(FileName)

                Dim strRecord As String
                Dim arRecords As New ArrayList

                ' Data
                Dim newEventRow As Object
                Dim FieldsDelimeter As String = vbTab

                Do
                    strRecord = fsSource.ReadLine
                    If strRecord <> Nothing Then
                        arRecords.Add(strRecord)
                        'skip the first line
                        If (strRecord <> arRecords.Item(0)) Then

                            ' Split returns a string array, so a row with fewer than six
                            ' tab-separated fields throws when a missing field is read, and that
                            ' stops the import.
                            newEventRow = Microsoft.VisualBasic.Split(strRecord, FieldsDelimeter)

                            With newEvent

                                'assign foldeID it is foolder where inserted
                                .FolderID = BRITEREXFolder.ID

                                .EventText = newEventRow(0)
                                .Location = newEventRow(1)
                                .ContactID = GetContactIDByName(newEventRow(2))

                                ' dates
                                If newEventRow(3) = "0000-00-00" Then
                                    .StartDate = Date.FromOADate(0)
                                Else
                                    Dim arTmp As Object = Microsoft.VisualBasic.Split(newEventRow(3), "-")
                                    ' The parts are converted late-bound to year, month and day,
                                    ' so a part that is not a number, or a day out of range for
                                    ' its month, throws.
                                    .StartDate = New Date(arTmp(0), arTmp(1), arTmp(2))
                                End If

                                If newEventRow(4) = "0000-00-00" Then
                                    .EndDate = Date.FromOADate(0)
                                Else
                                    Dim arTmp As Object = Microsoft.VisualBasic.Split(newEventRow(4), "-")
                                    .EndDate = New Date(arTmp(0), arTmp(1), arTmp(2))
                                End If

                                If newEventRow(5) = "0000-00-00" Then
                                    .DateLastUpdate = Date.FromOADate(0)
                                Else
                                    Dim arTmp As Object = Microsoft.VisualBasic.Split(newEventRow(5), "-")
                                    .DateLastUpdate = New Date(arTmp(0), arTmp(1), arTmp(2))
                                End If

                            End With

                            'insert this row
                            If Not oEvents.AddEvents(newEvent) Then
                                ErrorItems += 1
                            End If
                            ImportedItems += 1

                            ' As in the CSV import, a zero end date of 1899-12-30 always lies
                            ' before Now, so such rows are always marked.
                            If newEvent.EndDate < Now Then
                                SaveInViewedEvents(GetMaxEventID)
                            End If

                        Else
                            'skip the first line

                            ImportedItems += 0
                        End If 'end if sting not first string 

                    End If 'end if string not nothing
                Loop Until strRecord Is Nothing

                fsSource.Close()

                ImportEventsFromText = True

            End If


        Catch ex As Exception
            ImportEventsFromText = False
            Throw New Exception("CAMFIO ImportEventsFromText: " & ex.Message)

        Finally

            MessageText = "Successfully imported " & CStr(ImportedItems) & " items. Errors on importing " & _
             CStr(ErrorItems) & " items."
            MsgBox(MessageText, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

        End Try


    End Function

    ''' <summary>
    ''' Starts Outlook through late-bound COM automation and takes the default MAPI folder for
    ''' olFolderCalendar. It then imports that folder and all its subfolders into BRITEREXFolder.
    ''' </summary>
    Private Function ImportEventsFromOutlook(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByVal udtMode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean

        Dim newEvent As New IxlaVik.BRITEREXComponents.CEvent

        Dim objFolder As Object
        Dim objNameSpace As Object
        Dim objOutlook As Object

        Try
            'Start outlook and extract items
            'From folder

            objOutlook = CreateObject("Outlook.Application")
            objNameSpace = objOutlook.GetNamespace("MAPI")

            ' Grab the calendar folder
            objFolder = objNameSpace.GetDefaultFolder(olFolderCalendar)

            ImportEventsFromOutlook = ImportEventsFromOutlookFolder(BRITEREXFolder, objFolder, udtMode)
            ' True replaces whatever the folder import returned. A failure there arrives as an
            ' exception that the Catch below wraps again, so its message gains a second prefix.
            ImportEventsFromOutlook = True


        Catch ex As Exception
            ImportEventsFromOutlook = False

            Throw New Exception("CAMFIO ImportEventsFromOutlook: " & ex.Message)
        Finally
            ' Clearing these variables only drops the .NET references to the Outlook objects.
            objFolder = Nothing
            objNameSpace = Nothing
            objOutlook = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Imports every item of one Outlook folder, then calls itself for each subfolder, so a whole
    ''' folder tree lands flat in the single BRITEREXFolder. Each call has its own CEvent, counters
    ''' and message box, so a tree of five folders shows five boxes, each with only its own folder's
    ''' counts.
    ''' </summary>
    Private Function ImportEventsFromOutlookFolder(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef oEventsFolder As Outlook.MAPIFolder, ByVal udtMode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean

        Dim newEvent As New IxlaVik.BRITEREXComponents.CEvent
        Dim oEvents As New IxlaVik.BRITEREXComponents.CEvents(m_Session)


        Dim objItems As Object
        Dim objItem As Object
        Dim objApntmnt As Outlook.AppointmentItem

        Dim objSubFolder As Outlook.MAPIFolder

        Dim oNewTags As New IxlaVik.BRITEREXComponents.CTags(m_Session)

        Dim oNewFolder As New IxlaVik.BRITEREXComponents.CFolder
        Dim oFolders As New IxlaVik.BRITEREXComponents.CFolders(m_Session)

        Dim MessageText As String
        MessageText = ""

        Dim ImportedItems As Integer = 0
        Dim ErrorItems As Integer = 0

        Try
            'Start outlook and extract items
            'From folder

            objItems = oEventsFolder.Items

            ' Grab each item from loop over para

            For Each objItem In objItems
                ' DoEvents lets the window process pending messages between items, so the UI stays
                ' responsive, but its event handlers can run in the middle of the import.
                System.Windows.Forms.Application.DoEvents()
                objApntmnt = Nothing
                ' The item is assigned late-bound under Option Strict Off, and items that come
                ' back as Nothing are skipped; the fields below are read from objItem itself.
                objApntmnt = objItem

                If Not objApntmnt Is Nothing Then

                    newEvent.FolderID = BRITEREXFolder.ID
                    ' Subject and location are cut to 255 and 128 characters. The reminder lead
                    ' time in minutes is also copied, which the file imports never set, while
                    ' ContactID is not assigned here.
                    newEvent.EventText = Left(objItem.Subject, 255)
                    newEvent.Location = Left(objItem.Location, 128)
                    newEvent.Reminder = objItem.ReminderMinutesBeforeStart

                    newEvent.StartDate = CheckOutlookNullDate(objItem.Start)
                    newEvent.EndDate = CheckOutlookNullDate(objItem.End)
                    newEvent.DateLastUpdate = CheckOutlookNullDate(objItem.LastModificationTime)

                    'insert this event

                    If Not oEvents.AddEvents(newEvent) Then
                        ErrorItems += 1
                    End If
                    ImportedItems += 1

                    ' This is the same past-end rule as in the file imports, applied to the date
                    ' CheckOutlookNullDate returned for the item's End.
                    If newEvent.EndDate < Now Then
                        SaveInViewedEvents(GetMaxEventID)
                    End If


                Else
                    'skip problem item
                    ImportedItems += 0
                End If


            Next


            ' get subfolders and call recursively
            For i As Long = 1 To oEventsFolder.Folders.Count
                ' Outlook's Folders collection is 1-based, so the loop runs from 1 to Count. Each
                ' recursive result is overwritten by the True that follows, and a failure arrives
                ' as an exception that gets wrapped once more at every level.
                objSubFolder = oEventsFolder.Folders.Item(i)
                ImportEventsFromOutlookFolder = ImportEventsFromOutlookFolder(BRITEREXFolder, objSubFolder, udtMode)
            Next

            ImportEventsFromOutlookFolder = True


        Catch ex As Exception
            ImportEventsFromOutlookFolder = False
            Throw New Exception("CAMFIO ImportEventsFromOutlookFolder: " & ex.Message)
        Finally
            objItems = Nothing
            ' Because the parameter is ByRef, this also clears the caller's variable. In the
            ' recursive loop that is objSubFolder, which is reassigned before its next use, and at
            ' the top it is the folder variable of ImportEventsFromOutlook.
            oEventsFolder = Nothing

            ' These counts cover this folder's items only; the subfolder calls already showed
            ' their own boxes, which appear before this one.
            MessageText = "Successfully imported " & CStr(ImportedItems) & " items. Errors on importing " & _
             CStr(ErrorItems) & " items."
            MsgBox(MessageText, MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

        End Try

    End Function

#End Region

End Class
