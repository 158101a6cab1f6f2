' Imports notes and alarms into the application's own stores from outside sources. Notes come from
' a quoted comma-separated file, a tab-separated file, or the Outlook Notes folder and all its
' subfolders. Alarms come from the Alarms table of an Access database. Each importer fills a
' record object per input row or item, passes it to the collection's add method, and counts rows
' and failed adds. The count message box is shown in each Finally block, so it appears even when
' the error is rethrown. Option Compare Text makes the plain "=" string comparisons below
' case-insensitive.
Option Compare Text
Option Explicit On 

Imports System.IO
Imports IxlaVik
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.basConstants

Partial Public Class CAMFIO
#Region "'Declarations'"
#End Region
#Region "'Methods'"
#Region "Notes related methods"
    ''' <summary>
    ''' Treats the first non-blank line as a header and every later record as four quoted fields:
    ''' category name, title, text and date. If the file does not exist, nothing is read, the
    ''' function returns False, and the message box still reports zero counts.
    ''' </summary>
    Private Function ImportNotesFromCSV(ByRef BRITEREXFolder As BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        Dim rsData As StreamReader
        Dim sLine As String
        Dim arrText As ArrayList
        Dim udtNote As CNote
        Dim udtNotes As CNotes
        Dim sDelimiter As String
        Dim udtFolder As CFolder
        Dim udtFolders As CFolders
        Dim lErrors As Integer
        Dim lSuccess As Integer
        Dim sMessage As String
        Dim lStartPosition As Long
        Dim arrFields As ArrayList
        Dim sFieldData As String
        Dim i As Long
        Dim lMatchPosition As Long
        Dim arrDateFields As Object
        Dim lSearchStart As Long
        Dim lQuoteCount As Long
        Dim sLastChar As String

        ' A single CNote is filled again for each record and handed to AddNotes each time; only
        ' category, title, text, date and folder are set on it.
        udtNote = New CNote
        udtNotes = New CNotes(m_Session)
        udtFolder = New CFolder
        udtFolders = New CFolders(m_Session)
        sMessage = ""
        lSuccess = 0
        lErrors = 0
        Try
            If File.Exists(FileName) = True Then
                rsData = System.IO.File.OpenText(FileName)
                arrText = New ArrayList
                sDelimiter = ","
                Do
                    sLine = rsData.ReadLine
                    ' A quoted field may hold line breaks: while its quotes do not pair up, the
                    ' record goes on in the next line.
                    Do While (Len(sLine) - Len(Replace(sLine, """", ""))) Mod 2 = 1 And Not rsData.EndOfStream
                        ' Joined lines are always rejoined with CR LF, whatever line ending the
                        ' file used.
                        sLine = sLine & vbCrLf & rsData.ReadLine
                    Loop
                    ' ReadLine returns Nothing at end of file, and in VB Nothing and an empty
                    ' string compare equal, so a blank line is skipped here. The loop stops
                    ' only at the end of the file.
                    If sLine = vbNullString Then
                        'Skip this?
                    Else
                        arrText.Add(sLine)
                        ' Because arrText(0) is the first non-blank line, any later record whose
                        ' text equals the header, ignoring case, is skipped as well.
                        If sLine = arrText(0) Then
                            lSuccess = lSuccess
                        Else
                            ' lStartPosition points at the opening quote of the current field, so
                            ' the field's text begins one character after it; every field is
                            ' expected to be quoted.
                            lStartPosition = 1
                            sFieldData = sLine
                            arrFields = New ArrayList
                            lSearchStart = lStartPosition
                            lMatchPosition = InStr(lSearchStart, sFieldData, """,""", CompareMethod.Text)
                            Do While lMatchPosition > 0 And lMatchPosition <= sFieldData.Length
                                lQuoteCount = 1
                                ' Counts the run of quote characters ending at the match,
                                ' starting at 1 for the quote that opens the "," delimiter and
                                ' stopping at the field's opening quote, not counted. An
                                ' odd run means the comma is a real field boundary. An even
                                ' run means this quote closes a doubled "" escape, so the
                                ' search moves past it. In "a""","b" the match is at 5, and
                                ' the quotes at 4 and 3 make the run 3, so the field ends
                                ' there.
                                For i = lMatchPosition - 1 To lStartPosition + 1 Step -1
                                    sLastChar = Mid(sFieldData, i, 1)
                                    If sLastChar = """" Then
                                        lQuoteCount = lQuoteCount + 1
                                    Else
                                        Exit For
                                    End If
                                Next i
                                ' On an even run the search restarts one past the match, at the
                                ' comma, so the same quote is not found again.
                                If lQuoteCount Mod 2 = 0 Then
                                    lSearchStart = lMatchPosition + 1
                                Else
                                    ' The field is the text between its opening quote and the
                                    ' quote that begins the delimiter. In "a","b" the start is 1
                                    ' and the match is 3, so Mid(s, 2, 1) gives a, and the next
                                    ' start becomes 5, the opening quote of b.
                                    arrFields.Add(Mid(sFieldData, lStartPosition + 1, lMatchPosition - lStartPosition - 1))
                                    lSearchStart = lMatchPosition + 2
                                    lStartPosition = lSearchStart
                                End If
                                lMatchPosition = InStr(lSearchStart, sFieldData, """,""", CompareMethod.Text)

                            Loop
                            ' The requested length reaches past the end, so Mid returns the rest
                            ' of the line, and the last field keeps its closing quote. In "a","b"
                            ' this gives b followed by a quote, which the quote removal below
                            ' strips.
                            arrFields.Add(Mid(sFieldData, lStartPosition + 1, sFieldData.Length - 2))
                            ' Doubled quotes are parked as "@#", lone quotes are removed, and then
                            ' the placeholder becomes one quote, so "He said ""hi""" turns into He
                            ' said "hi".
                            arrFields(0) = Replace(arrFields(0), """""", "@#", , , CompareMethod.Text)
                            arrFields(0) = Replace(arrFields(0), """", "", , , CompareMethod.Text)
                            arrFields(0) = Replace(arrFields(0), "@#", """", , , CompareMethod.Text)
                            ' The category is stored by ID, looked up from the name in the first
                            ' field.
                            udtNote.CategoryID = GetCategoryIDByName(arrFields(0))

                            arrFields(1) = Replace(arrFields(1), """""", "@#", , , CompareMethod.Text)
                            arrFields(1) = Replace(arrFields(1), """", "", , , CompareMethod.Text)
                            arrFields(1) = Replace(arrFields(1), "@#", """", , , CompareMethod.Text)
                            udtNote.Title = arrFields(1)
                            arrFields(2) = Replace(arrFields(2), """""", "@#", , , CompareMethod.Text)
                            arrFields(2) = Replace(arrFields(2), """", "", , , CompareMethod.Text)
                            arrFields(2) = Replace(arrFields(2), "@#", """", , , CompareMethod.Text)
                            udtNote.Text = arrFields(2)
                            ' The date field only has its quotes stripped; doubled quotes are not
                            ' unescaped here.
                            arrFields(3) = Replace(arrFields(3), """", "", , , CompareMethod.Text)
                            ' The fourth field must be year, month and day separated by
                            ' hyphens, or empty or all-zero for the OLE Automation zero date
                            ' 1899-12-30. Fewer than three parts, or parts that are not numbers,
                            ' throw and end the whole import through the Catch.
                            If arrFields(3) = "" Or arrFields(3) = "0000-00-00" Then arrFields(3) = "1899-12-30"
                            arrDateFields = Split(arrFields(3), "-", , CompareMethod.Text)
                            udtNote.DateLastUpdate = New Date(arrDateFields(0), arrDateFields(1), arrDateFields(2))
                            ' The target folder is always the main notes folder, looked up again
                            ' for each record.
                            udtNote.FolderID = udtFolders.GetMainFolderID(CFolder.FolderType.FT_NOTES)
                            If udtNotes.AddNotes(udtNote) = False Then
                                lErrors = lErrors + 1
                            End If
                            ' lSuccess counts every parsed record, including those already counted
                            ' in lErrors.
                            lSuccess = lSuccess + 1
                        End If
                    End If
                Loop Until sLine Is Nothing
                rsData.Close()
                ImportNotesFromCSV = True
            End If
        Catch exc As Exception
            ImportNotesFromCSV = False
            ' Only the original message is carried into the new exception, prefixed with the class
            ' and method name.
            Throw New Exception("CAMFIO ImportNotesFromCSV: " & exc.Message)
        Finally
            ' The Finally block runs on success, on a missing file and on an exception, so the
            ' user sees the counts before the caller receives any rethrown error.
            sMessage = "Successfully imported " & lSuccess & " items. Errors on importing " & lErrors & " items."
            MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function
    ''' <summary>
    ''' Each physical line is one record, split on tabs with no quoting, so fields are taken exactly
    ''' as written. Only the literal 0000-00-00 maps to the zero date; an empty date field has no
    ''' special case.
    ''' </summary>
    Private Function ImportNotesFromText(ByRef BRITEREXFolder As BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        Dim rsData As StreamReader
        Dim sLine As String
        Dim arrText As ArrayList
        Dim udtNote As CNote
        Dim udtNotes As CNotes
        Dim sDelimiter As String
        Dim udtFolder As CFolder
        Dim udtFolders As CFolders
        Dim lErrors As Integer
        Dim lSuccess As Integer
        Dim sMessage As String
        Dim arrFields As Object
        Dim arrDateFields As Object

        udtNote = New CNote
        udtNotes = New CNotes(m_Session)
        udtFolder = New CFolder
        udtFolders = New CFolders(m_Session)
        sMessage = ""
        lSuccess = 0
        lErrors = 0
        Try
            If File.Exists(FileName) = True Then
                rsData = System.IO.File.OpenText(FileName)
                arrText = New ArrayList
                sDelimiter = vbTab
                Do
                    sLine = rsData.ReadLine
                    If sLine = vbNullString Then
                        'Skip this?
                    Else
                        arrText.Add(sLine)
                        If sLine = arrText(0) Then
                            lSuccess = lSuccess
                        Else
                            ' A line with fewer than three tabs yields fewer than four elements,
                            ' so reading arrFields(3) throws and ends the whole import.
                            arrFields = Split(sLine, sDelimiter, , CompareMethod.Text)
                            udtNote.FolderID = udtFolders.GetMainFolderID(CFolder.FolderType.FT_NOTES)
                            udtNote.CategoryID = GetCategoryIDByName(arrFields(0))
                            udtNote.Title = arrFields(1)
                            udtNote.Text = arrFields(2)
                            If arrFields(3) = "0000-00-00" Then
                                ' FromOADate(0) is the same OLE Automation zero date the CSV
                                ' importer builds from 1899-12-30.
                                udtNote.DateLastUpdate = Date.FromOADate(0)
                            Else
                                arrDateFields = Split(arrFields(3), "-", , CompareMethod.Text)
                                udtNote.DateLastUpdate = New Date(arrDateFields(0), arrDateFields(1), arrDateFields(2))
                            End If
                            If udtNotes.AddNotes(udtNote) = False Then
                                lErrors = lErrors + 1
                            End If
                            lSuccess = lSuccess + 1
                        End If
                    End If
                Loop Until sLine Is Nothing
                rsData.Close()
                ImportNotesFromText = True
            End If
        Catch exc As Exception
            ImportNotesFromText = False
            Throw New Exception("CAMFIO ImportNotesFromText: " & exc.Message)
        Finally
            sMessage = "Successfully imported " & lSuccess & " items. Errors on importing " & lErrors & " items."
            MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function
    ''' <summary>
    ''' Reaches Outlook late-bound through CreateObject, gets the MAPI namespace and its default
    ''' Notes folder, and then hands the work to the recursive folder importer.
    ''' </summary>
    Private Function ImportNotesFromOutlook( _
        ByRef BRITEREXFolder As BRITEREXComponents.CFolder, _
        ByVal udtMode As CAMFIO.IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim objApplication As Object
        Dim oOL As Object
        Dim oNotesFolder As Object
        Dim oNamespace As Object
        Dim oItems As Object
        Dim oItem As Outlook.NoteItem
        Dim oFolder As Outlook.MAPIFolder

        Dim udtNote As New CNote
        Dim udtNotes As CNotes
        Dim udtTags As CTags

        Try
            objApplication = CreateObject("Outlook.Application")
            oNamespace = objApplication.GetNamespace("MAPI")

            oNotesFolder = oNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)

            ImportNotesFromOutlook = ImportNotesFromOutlookFolder(BRITEREXFolder, oNotesFolder, udtMode)

            ' Any result from the folder import is overwritten, so this returns True whenever no
            ' exception occurs.
            ImportNotesFromOutlook = True
        Catch ex As Exception
            ImportNotesFromOutlook = False
            Throw New Exception("CAMFIO ImportNotesFromOutlook: " & ex.Message)
        Finally
            ' These lines only drop the references; Outlook itself is not asked to quit.
            oNotesFolder = Nothing
            oNamespace = Nothing
            objApplication = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Imports each item in the given folder and then calls itself for each subfolder. Each call
    ''' keeps its own counters and shows its own message box. Because a parent's Finally runs after
    ''' its children return, subfolder boxes appear before the parent's box.
    ''' </summary>
    Private Function ImportNotesFromOutlookFolder( _
                ByRef BRITEREXFolder As BRITEREXComponents.CFolder, _
                ByRef oNotesFolder As Outlook.MAPIFolder, _
                ByVal udtMode As CAMFIO.IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim udtNote As CNote
        Dim udtNotes As CNotes
        Dim udtTags As CTags
        Dim oItems As Object
        Dim oItem As Outlook.NoteItem
        Dim oFolder As Outlook.MAPIFolder
        Dim udtFolder As CFolder
        Dim udtFolders As CFolders
        Dim lErrors As Integer
        Dim lSuccess As Integer
        Dim sMessage As String
        Dim aNote
        Dim i As Long

        udtNote = New CNote
        udtNotes = New CNotes(m_Session)
        udtTags = New CTags(m_Session)
        udtFolder = New CFolder
        udtFolders = New CFolders(m_Session)
        sMessage = ""
        lSuccess = 0
        lErrors = 0

        Try
            oItems = oNotesFolder.Items

            For Each aNote In oItems
                ' DoEvents keeps the window responsive during a long enumeration, but it also lets
                ' other UI events run in the middle of the import.
                System.Windows.Forms.Application.DoEvents()
                oItem = Nothing
                ' The item is converted when it is assigned to the NoteItem-typed variable, and
                ' the check below filters only items that come back as Nothing.
                oItem = aNote
                If Not oItem Is Nothing Then
                    udtNote.FolderID = udtFolders.GetMainFolderID(CFolder.FolderType.FT_NOTES)
                    ' Body and subject are read late-bound from the loop variable. CategoryID is
                    ' never set here, so it keeps whatever value the new CNote started with.
                    udtNote.Text = aNote.Body
                    udtNote.Title = aNote.Subject
                    udtNote.DateLastUpdate = CheckOutlookNullDate(aNote.LastModificationTime)

                    If udtNotes.AddNotes(udtNote) = False Then
                        lErrors = lErrors + 1
                    End If
                    lSuccess = lSuccess + 1
                Else
                    lSuccess = lSuccess
                End If
            Next

            ' Outlook folder collections are indexed from 1, so the loop runs from 1 to Count.
            For i = 1 To oNotesFolder.Folders.Count
                oFolder = oNotesFolder.Folders.Item(i)
                ' A failure in a subfolder is wrapped again at each level, so the message grows
                ' prefixes, for example CAMFIO ImportNotesFromOutlookFolder: CAMFIO
                ' ImportNotesFromOutlookFolder: followed by the original text.
                ImportNotesFromOutlookFolder = ImportNotesFromOutlookFolder(BRITEREXFolder, oFolder, udtMode)
            Next

            ImportNotesFromOutlookFolder = True
        Catch exc As Exception
            ImportNotesFromOutlookFolder = False
            Throw New Exception("CAMFIO ImportNotesFromOutlookFolder: " & exc.Message)
        Finally
            oItems = Nothing
            ' The parameter is ByRef, so setting it to Nothing also clears the variable the caller
            ' passed in.
            oNotesFolder = Nothing
            sMessage = "Successfully imported " & lSuccess & " items. Errors on importing " & lErrors & " items."
            MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Opens an Access database through the Jet 4.0 OLE DB provider and reads every row of its
    ''' Alarms table. Each ALA_ column is copied into a new CAlarm, which is added through its own
    ''' CAlarms instance. Alarms whose reminder time has already passed are then recorded as viewed.
    ''' </summary>
    Private Function ImportAlarmsFromMDB(ByRef BRITEREXFolder As BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        Dim sMDBPath As String
        Dim oBRITEREXAdo As CAMFADO.Command
        Dim udtRS As Object
        Dim udtAlarm As CAlarm
        Dim udtAlarms As CAlarms
        Dim sConnection As String
        Dim udtConnection As CAMFADO.Connection
        Dim sMessage As String
        Dim lRecords As Integer
        Dim lErrors As Integer

        sMDBPath = FileName

        oBRITEREXAdo = New CAMFADO.Command(CAMFADO.ADOMODE.OleDb)
        sMessage = ""
        lRecords = 0
        lErrors = 0
        Try
            udtConnection = New CAMFADO.Connection(CAMFADO.ADOMODE.OleDb, False)
            sConnection = ""
            sConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sMDBPath & ""

            udtConnection.InnerConnection.ConnectionString = sConnection
            udtConnection.InnerConnection.Open()
            oBRITEREXAdo.Connection = udtConnection.InnerConnection

            oBRITEREXAdo.CommandText = "SELECT * FROM Alarms"
            udtRS = oBRITEREXAdo.ExecuteReader

            ' Clear is called only after the connection is open and the query has run, so a
            ' failure to open or query happens before anything Clear resets is touched.
            Call Clear()
            With udtRS
                Do While .Read
                    udtAlarm = New CAlarm

                    udtAlarm.FolderID = udtRS("ALA_FolderID")
                    udtAlarm.CategoryID = udtRS("ALA_CategoryID")
                    udtAlarm.NotificationID = udtRS("ALA_NotificationID")
                    udtAlarm.RecurrenceID = udtRS("ALA_RecurrenceID")
                    udtAlarm.AttachementID = udtRS("ALA_AttachementID")
                    udtAlarm.Text = udtRS("ALA_Text")

                    udtAlarm.StartDate = udtRS("ALA_StartDate")
                    udtAlarm.ReminderDate = udtRS("ALA_ReminderDate")
                    udtAlarm.Status = udtRS("ALA_Status")
                    udtAlarm.DateLastUpdate = udtRS("ALA_DateLastUpdate")
                    udtAlarm.Reminder = udtRS("ALA_Reminder")
                    udtAlarm.ColorCodingID = udtRS("ALA_ColorCodingID")

                    udtAlarms = New CAlarms(m_Session)
                    ' The result of Add is treated as a failure only when it is 0; the row is
                    ' still counted in lRecords.
                    If udtAlarms.Add(udtAlarm) = 0 Then
                        lErrors = lErrors + 1
                    End If
                    lRecords = lRecords + 1
                    ' The ID saved is taken from GetMaxAlarmID, so this relies on the alarm just
                    ' added having the highest ID. It runs even when Add returned 0.
                    If udtAlarm.ReminderDate < Now Then
                        Call SaveInViewedAlarms(GetMaxAlarmID)
                    End If
                Loop
            End With

            ImportAlarmsFromMDB = True
            udtRS.Close()
        Catch exc As Exception
            ImportAlarmsFromMDB = False
            Throw New Exception("CAMFIO ImportAlarmsFromMDB: " & exc.Message)
        Finally
            ' The reader and the connection stay Nothing if an exception occurs before they are
            ' created, and these checks skip closing them in that case.
            If Not udtRS Is Nothing Then udtRS.Close()
            udtRS = Nothing
            oBRITEREXAdo = Nothing
            If Not udtConnection Is Nothing Then udtConnection.InnerConnection.Close()
            ' lRecords counts every row read, including rows whose Add failed.
            sMessage = "Successfully imported " & lRecords & " items. Errors on importing " & lErrors & " items."
            MsgBox(sMessage, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

#End Region

End Class
