Option Compare Text

Imports IxlaVik
Imports stdole
Imports System.Collections

Partial Public Class CAMFIO

    'holds the current session object for AlreZa

#Region "Standard Import Functions, Alarms"


    ''' <summary>
    ''' Fields are double-quoted, with "" for an embedded quote. The columns are category name,
    ''' text, start date, reminder and last-update date. Every alarm goes to the folder
    ''' GetMainFolderID(FT_ALARMS) returns.
    ''' </summary>
    Private Function ImportAlarmsFromCSV(ByRef BRITEREXFolder As BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean

        ' This one alarm object is reused for every row, and each row overwrites the fields
        ' set below.
        Dim objAlarm As New BRITEREXComponents.CAlarm
        Dim objAlarms As New BRITEREXComponents.CAlarms(m_Session)
        Dim objFolder As New BRITEREXComponents.CFolder
        Dim objFolders As New BRITEREXComponents.CFolders(m_Session)


        Dim msg As String = ""
        Dim ImportCount As Integer = 0
        Dim ErrorCount As Integer = 0

        Try

            'check if file exists, returns false if it doesn't
            If Not IO.File.Exists(FileName) Then
                ' A missing file returns False without raising. Other failures are rethrown
                ' with the method name prefixed.
                Return False
            End If

            'set up stream reader for the source file and collection for data
            Dim SR As IO.StreamReader = IO.File.OpenText(FileName)

            Dim DataArray As New ArrayList
            Dim Line As String
            Dim FieldSplitOn As String = ","

            ' An empty line equals vbNullString in VB string comparison, so a blank line is
            ' skipped. Reading stops only at the end of the file, where ReadLine returns Nothing.
            Do
                'lineinput the next line into data
                Line = SR.ReadLine
                ' A quoted field may hold line breaks: while its quotes do not pair up, the
                ' record goes on in the next line.
                Do While (Len(Line) - Len(Replace(Line, """", ""))) Mod 2 = 1 And Not SR.EndOfStream
                    Line = Line & vbCrLf & SR.ReadLine
                Loop
                If Line <> vbNullString Then
                    DataArray.Add(Line)
                    'store the alarm data into the alarm object, skipping the header line
                    If Line <> DataArray.Item(0) Then
                        ' i marks the opening quote of the current field, so the line must
                        ' start with a quote at position 1.
                        Dim i As Long = 1, LastPos As Long
                        Dim Lin As String = Line
                        Dim ArrOut1 As New ArrayList
                        Dim QuoteCounter As Long
                        Dim StartSearch As Long

                        StartSearch = i

                        LastPos = InStr(CInt(StartSearch), Lin, Chr(34) & FieldSplitOn & Chr(34), CompareMethod.Text)

                        'loop through line looking for the first instance of field splitting char followed by a ", store the field data in a file array
                        While LastPos > 0 And LastPos <= Lin.Length

                            QuoteCounter = 1
                            Dim CheckPos As Long = LastPos - 1
                            Dim TempText As String = Mid(Lin, CInt(CheckPos), 1)

                            ' Counts the run of quotes that ends at the match, the match's own
                            ' quote included, back to the field's opening quote at i, which is
                            ' not counted. An even run means that quote is half of an
                            ' escaped "" pair, so the "," lies inside a field. In "a"",""b"
                            ' the match at 4 has a run of 2 and is skipped. In "a""","b" the
                            ' match at 5 has a run of 3 and splits the fields.
                            While CheckPos > i And TempText = Chr(34)
                                QuoteCounter = QuoteCounter + 1
                                CheckPos = CheckPos - 1
                                TempText = Mid(Lin, CInt(CheckPos), 1)
                            End While

                            If QuoteCounter Mod 2 = 0 Then

                                StartSearch = LastPos + 1
                            Else
                                ' Takes the text between the opening quote at i and the
                                ' closing quote at LastPos. In "ab","cd", i is 1 and LastPos
                                ' is 4, giving ab. The next field opens at LastPos + 2.
                                ArrOut1.Add(Mid(Lin, i + 1, LastPos - i - 1))
                                StartSearch = LastPos + 2
                                i = StartSearch
                            End If

                            LastPos = InStr(CInt(StartSearch), Lin, Chr(34) & FieldSplitOn & Chr(34), CompareMethod.Text)

                        End While

                        ' For every field after the first this length overshoots. Mid stops at
                        ' the end of the line, so the closing quote stays on and is removed by
                        ' the Replace calls below.
                        ArrOut1.Add(Mid(Lin, i + 1, Lin.Length - 2))

                        ' Escaped "" pairs are parked as @# while the enclosing quotes are
                        ' stripped, then restored as a single quote. Any literal @# in the
                        ' field also comes out as a quote.
                        ArrOut1(0) = Replace(ArrOut1(0), Chr(34) & Chr(34), "@#")
                        ArrOut1(0) = Replace(ArrOut1(0), Chr(34), "")
                        ArrOut1(0) = Replace(ArrOut1(0), "@#", Chr(34))

                        objAlarm.CategoryID = GetCategoryIDByName(ArrOut1(0))

                        ArrOut1(1) = Replace(ArrOut1(1), Chr(34) & Chr(34), "@#")
                        ArrOut1(1) = Replace(ArrOut1(1), Chr(34), "")
                        ArrOut1(1) = Replace(ArrOut1(1), "@#", Chr(34))
                        objAlarm.Text = ArrOut1(1)

                        ArrOut1(2) = Replace(ArrOut1(2), Chr(34), "")
                        Dim tempdate As Object
                        If ArrOut1(2) = "" Or ArrOut1(2) = "0000-00-00" Then ArrOut1(2) = "1899-12-30"
                        tempdate = Split(ArrOut1(2), "-", , CompareMethod.Text)
                        ' Dates are year-month-day, so "2004-03-15" becomes New Date(2004, 3,
                        ' 15), and an empty or all-zero one the OLE Automation zero date. A part
                        ' out of range, such as a 00 month, raises an error that ends the whole
                        ' import.
                        objAlarm.StartDate = New Date(tempdate(0), tempdate(1), tempdate(2))
                        objAlarm.Reminder = ArrOut1(3)
                        ArrOut1(4) = Replace(ArrOut1(4), Chr(34), "")
                        If ArrOut1(4) = "" Or ArrOut1(4) = "0000-00-00" Then ArrOut1(4) = "1899-12-30"
                        tempdate = Split(ArrOut1(4), "-", , CompareMethod.Text)
                        objAlarm.DateLastUpdate = New Date(tempdate(0), tempdate(1), tempdate(2))
                        objAlarm.FolderID = objFolders.GetMainFolderID(BRITEREXComponents.CFolder.FolderType.FT_ALARMS)

                        If Not objAlarms.AddAlarms(objAlarm) Then


                            ErrorCount = ErrorCount + 1
                        End If

                        ' Counts every data row, so the imported figure in the summary
                        ' includes the rows also counted in ErrorCount.
                        ImportCount = ImportCount + 1

                        'save in viewed events.
                        If objAlarm.StartDate < Now() Then
                            ' Runs after AddAlarms so the highest alarm ID is read once this
                            ' row is stored.
                            SaveInViewedAlarms(GetMaxAlarmID())
                        End If

                    Else
                        ImportCount = ImportCount
                    End If
                End If

            Loop Until Line Is Nothing

            SR.Close()

            Return True

        Catch ex As Exception
            ImportAlarmsFromCSV = False
            Throw New Exception("CAMFIO ImportAlarmsFromCSV: " & ex.Message)
        Finally
            ' Finally runs on every exit, so the summary also appears after a missing file (0
            ' and 0) or an error that ends the import.
            msg = "Successfully imported " & ImportCount & " items. Errors on importing " & ErrorCount & " items."
            MsgBox(msg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try


    End Function

    ''' <summary>
    ''' Same five-column layout as ImportAlarmsFromCSV, but without quoting. Every tab splits,
    ''' so a tab inside the text shifts the later columns.
    ''' </summary>
    Private Function ImportAlarmsFromText(ByRef BRITEREXFolder As BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean

        Dim objAlarm As New BRITEREXComponents.CAlarm
        Dim objAlarms As New BRITEREXComponents.CAlarms(m_Session)
        Dim objFolder As New BRITEREXComponents.CFolder
        Dim objFolders As New BRITEREXComponents.CFolders(m_Session)


        Dim msg As String = ""
        Dim ImportCount As Integer = 0
        Dim ErrorCount As Integer = 0

        Try


            Dim Line As String

            'check if file exists, returns false if it doesn't
            If Not IO.File.Exists(FileName) Then
                Return False
            End If

            'set up stream reader for the source file and collection for data
            Dim SR As IO.StreamReader = IO.File.OpenText(FileName)

            Dim DataArray As New ArrayList
            Dim FieldSplitOn As String = vbTab

            Do
                'lineinput the next line into data
                Line = SR.ReadLine
                If Line <> vbNullString Then
                    DataArray.Add(Line)
                    'store the alarm data into the alarm object, skipping the header line
                    If Line <> DataArray.Item(0) Then

                        Dim AlarmData
                        AlarmData = Split(Line, FieldSplitOn)


                        objAlarm.FolderID = objFolders.GetMainFolderID(BRITEREXComponents.CFolder.FolderType.FT_ALARMS)
                        objAlarm.CategoryID = GetCategoryIDByName(AlarmData(0))

                        objAlarm.Text = AlarmData(1)

                        ' 0000-00-00 means no date and is stored as OLE Automation date 0, 30
                        ' Dec 1899. Being before now, such an alarm is also marked viewed
                        ' below.
                        If AlarmData(2) = "0000-00-00" Then
                            objAlarm.StartDate = DateTime.FromOADate(0)
                        Else
                            Dim StartDateParts As Object
                            StartDateParts = Split(AlarmData(2), "-", , CompareMethod.Text)
                            objAlarm.StartDate = New Date(StartDateParts(0), StartDateParts(1), StartDateParts(2))
                        End If

                        objAlarm.Reminder = AlarmData(3)

                        If AlarmData(4) = "0000-00-00" Then
                            objAlarm.DateLastUpdate = DateTime.FromOADate(0)
                        Else
                            Dim UpdateDateParts As Object
                            UpdateDateParts = Split(AlarmData(4), "-", , CompareMethod.Text)
                            objAlarm.DateLastUpdate = New Date(UpdateDateParts(0), UpdateDateParts(1), UpdateDateParts(2))

                        End If


                        If Not objAlarms.AddAlarms(objAlarm) Then

                            ErrorCount = ErrorCount + 1
                        End If

                        ImportCount = ImportCount + 1

                        'save in viewed events.
                        If objAlarm.StartDate < Now() Then
                            SaveInViewedAlarms(GetMaxAlarmID())
                        End If

                    Else
                        ImportCount = ImportCount
                    End If
                End If

            Loop Until Line Is Nothing

            SR.Close()

            Return True

        Catch ex As Exception
            ImportAlarmsFromText = False
            Throw New Exception("CAMFIO ImportAlarmsFromText: " & ex.Message)
        Finally
            msg = "Successfully imported " & ImportCount & " items. Errors on importing " & ErrorCount & " items."
            MsgBox(msg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try

    End Function

#End Region

    Private Function GetCategoryIDByName(ByVal CategoryName As String) As Long
        Dim lngID As Long
        Dim objCategory As New BRITEREXComponents.CCategory
        Dim objCategories As New BRITEREXComponents.CCategories(m_Session)

        Try

            If CategoryName <> "" Then

                ' Single quotes are doubled to keep the name inside the SQL literal, so O'Neil
                ' becomes 'O''Neil'.
                If objCategories.LoadCategoriesWithCriteria("CAT_Name = '" & Replace(CategoryName, "'", "''") & "'") Then

                    ' If several categories share the name, the last one enumerated wins. No
                    ' match leaves 0.
                    For Each objCategory In objCategories
                        lngID = objCategory.ID
                    Next

                End If
            Else
                lngID = 0
            End If

        Catch ex As Exception
            lngID = 0
            Throw New Exception("CAMFIO GetCategoryNameByID: " & ex.Message)
        End Try

        Return lngID

    End Function

    ''' <summary>
    ''' Matches the display form "Last, First M. Suffix". If nothing matches, a contact is
    ''' created from the name and reloaded to get its ID. 0 means an empty name or still no
    ''' match.
    ''' </summary>
    Private Function GetContactIDByName(ByVal ContactName As String) As Long
        Dim objContacts As New BRITEREXComponents.CContacts(m_Session)
        Dim objContact As New BRITEREXComponents.CContact
        Dim lngID As Long = 0

        Try

            If ContactName <> "" Then

                Dim field As String = "CNT_LastName & IIf(CNT_LastName <> '' And CNT_FirstName <> '', ', ', '') & CNT_FirstName & IIf(CNT_MI <> '', ' ' & CNT_MI & '.', '') & IIf(CNT_Suffix <> '', ' ' & CNT_Suffix, '')"

                If objContacts.LoadContactsWithCriteria(field & " = '" & Replace(ContactName, "'", "''") & "'") Then
                    For Each objContact In objContacts
                        lngID = objContact.ID
                    Next

                End If

                If lngID = 0 Then

                    Dim sContactName As Object

                    ' Split on single spaces and padded to four parts. "Last, First M. Sfx"
                    ' gives Last, First, M and Sfx once the comma and dot are dropped. Empty
                    ' or missing parts leave the property unset.
                    sContactName = Split(ContactName, " ", , CompareMethod.Text)
                    ReDim Preserve sContactName(3)

                    sContactName(0) = Replace(sContactName(0), ",", "", , , CompareMethod.Text)
                    If sContactName(0) <> "" Then
                        objContact.LastName = sContactName(0)
                    End If

                    If sContactName(1) <> "" Then
                        objContact.FirstName = sContactName(1)
                    End If

                    sContactName(2) = Replace(sContactName(2), ".", "", , , CompareMethod.Text)

                    If sContactName(2) <> "" Then
                        objContact.MI = sContactName(2)
                    End If

                    If sContactName(3) <> "" Then
                        objContact.Suffix = sContactName(3)
                    End If

                    objContacts.Add(objContact)

                    ' The new contact is found only if its fields rebuild the same display
                    ' string as ContactName.
                    If objContacts.LoadContactsWithCriteria(field & " = '" & Replace(ContactName, "'", "''") & "'") Then
                        For Each objContact In objContacts
                            lngID = objContact.ID
                        Next
                    End If
                End If
            End If


        Catch ex As Exception
            Throw New Exception("CAMFIO GetContactIDByName: " & ex.Message)
        End Try

        Return lngID

    End Function

    ''' <summary>
    ''' Returns -1 for an empty or unknown description, unlike the 0 returned by the category
    ''' and contact lookups.
    ''' </summary>
    Private Function GetTaskStatusIDByDesc(ByVal TaskStatusDesc As String) As Long
        Dim objTaskstatus As New IxlaVik.BRITEREXComponents.CTag
        Dim objTaskstatuses As New BRITEREXComponents.CTags(m_Session)
        Dim lngID As Long

        Try
            If TaskStatusDesc <> "" Then

                objTaskstatus = objTaskstatuses.GetStatusIDTag(TaskStatusDesc)

                If Not objTaskstatus Is Nothing Then
                    lngID = objTaskstatus.ID
                Else
                    lngID = -1
                End If

            Else
                lngID = -1
            End If

        Catch ex As Exception
            lngID = -1
            Throw New Exception("CAMFIO GetTaskStatusIDByDesc: " & ex.Message)
        End Try

        Return lngID

    End Function

    Private Function CheckOutlookNullDate(ByVal dtOutlook As DateTime) As DateTime

        Try
            ' Dates before 1 Jan 1800 or after 1 Jan 3000 become OLE Automation date 0 (30 Dec
            ' 1899), and both bounds themselves are kept. 1/1 reads the same whether the
            ' culture puts month or day first.
            If dtOutlook < CDate("1/1/1800") Or dtOutlook > CDate("1/1/3000") Then
                Return DateTime.FromOADate(0)
            Else
                Return dtOutlook
            End If

        Catch ex As Exception
            Throw New Exception("CAMFIO CheckOutlookNullDate: " & ex.Message)
        End Try

    End Function

    '**************************************************************************************************
    'Name: SaveInViewedEvents
    'Inputs: Event to be added as viewed
    'Outputs: None
    'Purpose:  Saves the event as viewed
    'Date Written:  6/21/03
    '***************************************************************************************************
    Public Sub SaveInViewedEvents(ByVal EventID As Long)
        Dim Command As New IxlaVik.BRITEREXComponents.CAMFADO.Command(m_Session.AdoMode)

        Try

            With Command
                .Connection = m_Session.Connect2Database
                .CommandText = "INSERT INTO ViewedEvents(VE_EventID, VE_UserID,VE_Date) VALUES(?,?,?)"
                ' The event ID is stored negated, so alarm 42 is written as -42. VE_UserID is
                ' always 0 here.
                .Parameters.Add("VE_EventID", .GetAdoType(IxlaVik.BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = Convert.ToString(EventID * -1)
                .Parameters.Add("VE_UserID", .GetAdoType(IxlaVik.BRITEREXComponents.CAMFADO.AMFADOType.briterexBigInt)).Value = 0
                .Parameters.Add("VE_Date", .GetAdoType(IxlaVik.BRITEREXComponents.CAMFADO.AMFADOType.briterexDate)).Value = Now()
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

        Catch ex As Exception
            Throw New Exception("CAMFIO SaveInViewedEvents: " & ex.Message)
        End Try

    End Sub


End Class
