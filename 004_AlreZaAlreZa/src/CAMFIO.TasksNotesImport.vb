' Imports tasks and notes from outside sources into the application's own task and note stores.
' Tasks come from a tab-separated text file, or through late-bound Outlook automation from the
' default Outlook tasks folder and every subfolder beneath it. Notes come from the Notes table of
' an Access database read over OLE DB. Each importer fills a CTask or CNote from one source
' record, passes it to the matching collection's add method, counts rows and failed adds, and
' shows both counts in a message box from its Finally block, so the box appears even when the
' import throws. Option Compare Text makes the string tests below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Data.OleDb
Imports IxlaVik.BRITEREXComponents.CAMFADO
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik

Partial Public Class CAMFIO

#Region "Import MS Task into BRITEREX Task"

    ''' <summary>
    ''' Expects a header line followed by rows of eleven tab-separated fields, in the order listed
    ''' inside the loop. If the file is missing, no import takes place and the function returns
    ''' False, yet the Finally block still reports zero rows. A row with fewer than eleven fields
    ''' raises an index error, which ends the import and is rethrown wrapped with this method's
    ''' name.
    ''' </summary>
    Private Function ImportTasksFromText(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean
        ' One task object is reused for every row, so each row's values overwrite the previous
        ' row's before AddTasks is called.
        Dim objBRITEREXTask As New IxlaVik.BRITEREXComponents.CTask
        Dim objBRITEREXTasks As New IxlaVik.BRITEREXComponents.CTasks(m_Session)
        Dim BRITEREXFclFolder As New IxlaVik.BRITEREXComponents.CFolder
        Dim BRITEREXFols As New IxlaVik.BRITEREXComponents.CFolders(m_Session)
        Dim strError As String = ""
        Dim intRow As Integer = 0
        Dim intError As Integer = 0

        Try
            Dim oText As IO.StreamReader
            Dim strName As String

            If File.Exists(FileName) Then  ' The import file already exists
                oText = File.OpenText(FileName)    'open a text file  

                Dim oList As New ArrayList
                Dim Line As String
                Dim strDelimiter As String = vbTab

                Do
                    Line = oText.ReadLine
                    'Array(0)=CategoryName
                    'Array(1)=ItemName
                    'Array(2)=ItemDescription
                    'Array(3)=AssignedTo
                    'Array(4)=StartDate
                    'Array(5)=DueDate
                    'Array(6)=Priority
                    'Array(7)=StatusText
                    'Array(8)=PercentCompleted
                    'Array(9)=DateCompleted
                    'Array(10)=DateLastUpdate
                    If Line = Nothing Then
                        ' Comparing a String to Nothing also matches an empty string, so a blank
                        ' line is passed over. Only the end of the file, where ReadLine returns
                        ' Nothing, ends the import.
                        If Line Is Nothing Then Exit Do
                    Else
                        ' Every non-blank line is kept, so item 0 is the first line of the file.
                        ' Any line equal to it is treated as the header and skipped, and under
                        ' Option Compare Text the comparison ignores case; a later line that
                        ' repeats the header is skipped too.
                        oList.Add(Line)
                        If Line = oList.Item(0) Then
                            'Do nothing
                        Else
                            Dim LineArray = Split(Line, strDelimiter)

                            ' Each imported task is placed in the main tasks folder looked up
                            ' here, whatever folder was passed in.
                            objBRITEREXTask.FolderID = BRITEREXFols.GetMainFolderID(CFolder.FolderType.FT_TASKS)
                            objBRITEREXTask.CategoryID = GetCategoryIDByName(LineArray(0))
                            objBRITEREXTask.Name = LineArray(1)
                            objBRITEREXTask.Description = LineArray(2)
                            objBRITEREXTask.AssignedTo = LineArray(3)

                            ' Dates are expected as year-month-day. The all-zero placeholder maps
                            ' to Date.FromOADate(0), the OLE Automation base date. Any other value
                            ' is split on "-" and its three parts are converted implicitly to
                            ' integers for New Date(part0, part1, part2). A part that is not
                            ' numeric or is out of range throws and stops the import.
                            If LineArray(4) = "0000-00-00" Then
                                objBRITEREXTask.StartDate = Date.FromOADate(0)
                            Else
                                Dim datArray = Split(LineArray(4), "-")
                                objBRITEREXTask.StartDate = New Date(datArray(0), datArray(1), datArray(2))
                            End If

                            If LineArray(5) = "0000-00-00" Then
                                objBRITEREXTask.DueDate = Date.FromOADate(0)
                            Else
                                Dim datArray2 = Split(LineArray(5), "-")
                                objBRITEREXTask.DueDate = New Date(datArray2(0), datArray2(1), datArray2(2))
                            End If


                            objBRITEREXTask.Priority = LineArray(6)
                            objBRITEREXTask.StatusID = GetTaskStatusIDByDesc(LineArray(7))
                            objBRITEREXTask.Completed = LineArray(8)

                            If LineArray(9) = "0000-00-00" Then
                                objBRITEREXTask.DateCompleted = Date.FromOADate(0)
                            Else
                                Dim datArray3 = Split(LineArray(9), "-")
                                objBRITEREXTask.DateCompleted = New Date(datArray3(0), datArray3(1), datArray3(2))
                            End If


                            If LineArray(10) = "0000-00-00" Then
                                objBRITEREXTask.DateLastUpdate = Date.FromOADate(0)
                            Else
                                Dim datArray4 = Split(LineArray(10), "-")
                                objBRITEREXTask.DateLastUpdate = New Date(datArray4(0), datArray4(1), datArray4(2))
                            End If

                            ' intRow counts each data row processed, including rows AddTasks
                            ' rejected; those rejected rows are also counted in intError.
                            If objBRITEREXTasks.AddTasks(objBRITEREXTask) = False Then intError = intError + 1
                            intRow = intRow + 1


                        End If
                    End If
                Loop Until Line Is Nothing

                oText.Close()

                ImportTasksFromText = True
            End If


        Catch Ex As Exception
            ImportTasksFromText = False
            Throw New Exception("CAMFIO ImportTasksFromText: " & Ex.Message)
        Finally
            ' Runs on success, on a missing file and on an exception alike, so the counts shown
            ' are the ones reached before any failure.
            strError = "Successfully imported " & intRow & " items. Errors on importing " & intError & " items."
            MsgBox(strError, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function
    ''' <summary>
    ''' Creates an Outlook.Application object through late binding and opens the default tasks
    ''' folder of its MAPI namespace. That folder is then passed to the recursive folder import.
    ''' </summary>
    Private Function ImportTasksFromOutlook(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByVal udtMode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim objBRITEREXTask As New IxlaVik.BRITEREXComponents.CTask
        Dim objOutlook
        Dim objNamespace
        Dim oTasksFolder

        Try
            objOutlook = CreateObject("Outlook.Application")
            objNamespace = objOutlook.GetNamespace("MAPI")
            
            'Get the Tasks folder
            oTasksFolder = objNamespace.GetDefaultFolder(olFolderTasks)

            ImportTasksFromOutlook = ImportTasksFromOutlookFolder(BRITEREXFolder, oTasksFolder, udtMode)

            ' The folder import's own result is replaced with True here, so a failure shows up
            ' only as an exception, which is rewrapped below.
            ImportTasksFromOutlook = True
        Catch Ex As Exception
            ImportTasksFromOutlook = False
            Throw New Exception("CAMFIO ImportTasksFromOutlook: " & Ex.Message)
        Finally
            ' Dropping these references allows the COM objects to be released. oTasksFolder may
            ' already be Nothing, because the folder import clears its ByRef parameter.
            oTasksFolder = Nothing
            objNamespace = Nothing
            objOutlook = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imports every item of one Outlook tasks folder, then calls itself for each subfolder. Each
    ''' call keeps its own row and error counts and shows its own message box, so a tree of folders
    ''' produces one report per folder rather than a single total.
    ''' </summary>
    Private Function ImportTasksFromOutlookFolder(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef oTasksFolder As Outlook.MAPIFolder, ByVal udtMode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim objBRITEREXTask As New IxlaVik.BRITEREXComponents.CTask
        Dim objBRITEREXTasks As New IxlaVik.BRITEREXComponents.CTasks(m_Session)
        Dim BRITEREXTagsObj As New IxlaVik.BRITEREXComponents.CTags(m_Session)
        Dim BRITEREXFclFolder As New IxlaVik.BRITEREXComponents.CFolder
        Dim BRITEREXFols As New IxlaVik.BRITEREXComponents.CFolders(m_Session)
        Dim oTasksColl
        Dim olTask As Outlook.TaskItem
        Dim oTask
        Dim strError As String = ""
        Dim intRow As Integer = 0
        Dim intError As Integer = 0

        Try
            ImportTasksFromOutlookFolder = True

            oTasksColl = oTasksFolder.Items

            'Import the Tasks in this folder
            For Each oTask In oTasksColl
                ' Keeps the window responsive while a large folder is being read.
                System.Windows.Forms.Application.DoEvents()
                olTask = Nothing
                olTask = oTask

                If Not olTask Is Nothing Then
                    'transfer the Task into BRITEREX Task
                    objBRITEREXTask.FolderID = BRITEREXFols.GetMainFolderID(CFolder.FolderType.FT_TASKS)
                    ' Fields are read through the late-bound oTask. The subject is cut to its
                    ' first 255 characters.
                    objBRITEREXTask.Name = Left(oTask.Subject, 255)
                    objBRITEREXTask.Description = oTask.Body
                    objBRITEREXTask.Completed = oTask.PercentComplete
                    objBRITEREXTask.StatusID = GetTaskStatusIDByDesc(oTask.Status)
                    objBRITEREXTask.Priority = oTask.SchedulePlusPriority
                    objBRITEREXTask.StartDate = CheckOutlookNullDate(oTask.StartDate)
                    objBRITEREXTask.DueDate = CheckOutlookNullDate(oTask.DueDate)
                    objBRITEREXTask.DateCompleted = CheckOutlookNullDate(oTask.DateCompleted)
                    objBRITEREXTask.DateLastUpdate = CheckOutlookNullDate(oTask.LastModificationTime)
                    If objBRITEREXTasks.AddTasks(objBRITEREXTask) = False Then intError = intError + 1
                    intRow = intRow + 1
                End If
            Next

            'Import Tasks in the subfolders
            For i As Long = 1 To oTasksFolder.Folders.Count
                ' Outlook's Folders collection is 1-based, hence the loop from 1 to Count. Each
                ' recursive result overwrites this method's return value, and an exception in any
                ' subfolder aborts the remaining folders.
                ImportTasksFromOutlookFolder = ImportTasksFromOutlookFolder(BRITEREXFolder, oTasksFolder.Folders.Item(i), udtMode)
            Next i

        Catch Ex As Exception
            ImportTasksFromOutlookFolder = False
            Throw New Exception("CAMFIO ImportTasksFromOutlookFolder: " & Ex.Message)
        Finally
            oTasksColl = Nothing
            ' oTasksFolder is taken ByRef, so clearing it here also clears the variable the caller
            ' passed in.
            oTasksFolder = Nothing

            strError = "Successfully imported " & intRow & " items. Errors on importing " & intError & " items."
            MsgBox(strError, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reads every row of the Notes table in the given Access database through the Jet 4.0 OLE DB
    ''' provider and adds each row as a note. Folder, category and color-coding ids are copied
    ''' exactly as stored in the source file.
    ''' </summary>
    Private Function ImportNotesFromMDB(ByRef BRITEREXFolder As IxlaVik.BRITEREXComponents.CFolder, ByRef FileName As String) As Boolean

        Dim strFileName As String = FileName

        Dim objADOCommand As IxlaVik.BRITEREXComponents.CAMFADO.Command = New IxlaVik.BRITEREXComponents.CAMFADO.Command(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb)
        Dim objrst As Object
        Dim strError As String = ""
        Dim intRow As Integer = 0
        Dim intError As Integer = 0
        Dim strProvider As String
        Dim objADOdb As IxlaVik.BRITEREXComponents.CAMFADO.Connection

        Dim objBRITEREXNote As IxlaVik.BRITEREXComponents.CNote
        Dim BRITEREXNotes As IxlaVik.BRITEREXComponents.CNotes

        Try

            objADOdb = New IxlaVik.BRITEREXComponents.CAMFADO.Connection(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb, False)
            strProvider = ""
            strProvider = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strFileName & ""

            objADOdb.InnerConnection.ConnectionString = strProvider
            ' The connection must be open before the command below runs its reader against it.
            objADOdb.InnerConnection.Open()

            objADOCommand.Connection = objADOdb.InnerConnection

            objADOCommand.CommandText = "SELECT * FROM Notes"
            objrst = objADOCommand.ExecuteReader

            basUtils.Clear()

            With objrst
                While .Read
                    objBRITEREXNote = New IxlaVik.BRITEREXComponents.CNote
                    objBRITEREXNote.FolderID = objrst("NOT_FolderID")
                    objBRITEREXNote.CategoryID = objrst("NOT_CategoryID")
                    objBRITEREXNote.Title = objrst("NOT_Title")
                    objBRITEREXNote.Text = objrst("NOT_Text")
                    objBRITEREXNote.DateLastUpdate = objrst("NOT_DateLastUpdate")
                    objBRITEREXNote.ColorCodingID = objrst("NOT_ColorCodingID")

                    ' A fresh CNotes is created for each row. An Add result of 0 counts that row
                    ' as an error, while intRow still counts it.
                    BRITEREXNotes = New IxlaVik.BRITEREXComponents.CNotes(m_Session)
                    If BRITEREXNotes.Add(objBRITEREXNote) = 0 Then intError = intError + 1
                    intRow = intRow + 1
                End While
            End With

            ImportNotesFromMDB = True

            objrst.Close()


        Catch Ex As Exception
            ImportNotesFromMDB = False
            Throw New Exception("CAMFIO ImportNotesFromMDB: " & Ex.Message)
        Finally
            ' The Nothing checks cover a failure that occurs before the reader or the connection
            ' exists. On success the reader was already closed above.
            If Not objrst Is Nothing Then objrst.Close()
            objrst = Nothing
            objADOCommand = Nothing
            If Not objADOdb Is Nothing Then objADOdb.InnerConnection.Close()

            strError = "Successfully imported " & intRow & " items. Errors on importing " & intError & " items."
            MsgBox(strError, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function


End Class
