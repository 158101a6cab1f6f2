' Exports a CTasks collection to one of four targets: a comma-separated file, an HTML table, a
' tab-separated text file, or the default Outlook Tasks folder. Each exporter walks the collection
' once, turns category and status IDs into display text through GetCategoryNameByID and
' GetTaskStatusDescByID, writes one row or item per task, and counts them in dItems. Every
' exporter shows that count in a message box from its Finally block and rethrows any failure as a
' new Exception whose message starts with the class and method name. Option Compare Text makes
' every string "=" here case-insensitive, which affects the priority and subject matching in the
' Outlook export.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports IxlaVik.BRITEREXComponents
Imports Outlook
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports mshtml

Partial Public Class CAMFIO

   ''' <summary>
   ''' Writes a header row and then one row per task through the Visual Basic file-number I/O
   ''' functions, which put quotes around string values and commas between them.
   ''' </summary>
   Private Function ExportTasks2CSV(ByRef oTasks As CTasks, ByRef FileName As String) As Boolean
      Dim msg As String = ""
      Dim dItems As Integer = 0
      Dim i As Integer = 0
      Try
         Dim oTask As CTask
         Dim oStreamWriter As StreamWriter

         ' Both branches create the file or empty an existing one, and the writer is closed at
         ' once, so FileOpen below starts from an empty file.
         If File.Exists(FileName) Then
            oStreamWriter = New StreamWriter(FileName)
         Else
            oStreamWriter = File.CreateText(FileName)
         End If
         oStreamWriter.Close()

         Dim iOutputFile As Short
         ' FreeFile returns a file number not already in use, and FileOpen, WriteLine and
         ' FileClose all refer to the file through it.
         iOutputFile = FreeFile()
         FileOpen(iOutputFile, FileName, OpenMode.Output)

         WriteLine(iOutputFile, "Category", "Name", "Description", "AssignedTo", "StartDate", "DueDate", "Priority", "Status", "Completed", "DateCompleted", "DateLastUpdate")

         For Each oTask In oTasks
            ' Parts are joined without zero padding, so month 3, day 5 give "Y-3-5". Unlike the
            ' text export, an unset (zero OLE) date is not replaced and is written as its real
            ' year, month and day.
            Dim startdate As String = oTask.StartDate.Year & "-" & oTask.StartDate.Month & "-" & oTask.StartDate.Day
            Dim duedate As String = oTask.DueDate.Year & "-" & oTask.DueDate.Month & "-" & oTask.DueDate.Day
            Dim datecompleted As String = oTask.DateCompleted.Year & "-" & oTask.DateCompleted.Month & "-" & oTask.DateCompleted.Day
            Dim datelastupdate As String = oTask.DateLastUpdate.Year & "-" & oTask.DateLastUpdate.Month & "-" & oTask.DateLastUpdate.Day
            ' CStr turns Completed into text, so WriteLine quotes it like the other string fields.
            WriteLine(iOutputFile, GetCategoryNameByID(oTask.CategoryID), oTask.Name, oTask.Description, oTask.AssignedTo, startdate, duedate, oTask.Priority, GetTaskStatusDescByID(oTask.StatusID), CStr(oTask.Completed), datecompleted, datelastupdate)
            dItems = dItems + 1

         Next
         FileClose(iOutputFile)

         ExportTasks2CSV = True
      Catch ex As Exception
         ExportTasks2CSV = False
         Throw New Exception("CAMFIO ExportTasks2CSV: " & ex.Message)
      Finally
         ' Runs whether or not an exception was thrown, so the count shown is the number of rows
         ' written before any failure.
         msg = "Successfully exported " & dItems & " items."
         MsgBox(msg, vbExclamation, "BRITEREX Daily Planner and PIM")
      End Try
   End Function

   ''' <summary>
   ''' Builds a single HTML page with one table, a header row and one row per task, writing it
   ''' straight to the file through a StreamWriter.
   ''' </summary>
   Private Function ExportTasks2HTML(ByRef oTasks As CTasks, ByRef FileName As String) As Boolean
      Dim msg As String = ""
      Dim oStreamWriter As StreamWriter
      Dim dItems As Integer = 0
      Dim i As Integer = 0
      Try
         Dim oTask As CTask
         ' Either branch leaves the writer on an empty file; StreamWriter(FileName) overwrites
         ' rather than appends.
         If File.Exists(FileName) Then
            oStreamWriter = New StreamWriter(FileName)
         Else
            oStreamWriter = File.CreateText(FileName)
         End If

         oStreamWriter.WriteLine("<html>")
         oStreamWriter.WriteLine("<head><title>Tasks</title></head>")
         oStreamWriter.WriteLine("<body>Tasks")

         oStreamWriter.WriteLine("<table width=100% border=1>")
         oStreamWriter.Write("<tr><td>Category</td>")
         oStreamWriter.Write("<td>Name</td>")
         oStreamWriter.Write("<td>Description</td>")
         oStreamWriter.Write("<td>Assigned To</td>")
         oStreamWriter.Write("<td>Start Date</td>")
         oStreamWriter.Write("<td>Due Date</td>")
         oStreamWriter.Write("<td>Priority</td>")
         oStreamWriter.Write("<td>Status</td>")
         oStreamWriter.Write("<td>Completed</td>")
         oStreamWriter.Write("<td>Date Completed</td>")
         oStreamWriter.Write("<td>Date Last Update</td>")
         oStreamWriter.WriteLine("</tr>")

         For Each oTask In oTasks
            oStreamWriter.WriteLine("<tr>")
            With oTask
               ' Free-text fields are HTML-encoded so characters such as "<" or "&" in task data
               ' cannot break the table markup.
               oStreamWriter.Write("<td>" & Net.WebUtility.HtmlEncode(GetCategoryNameByID(.CategoryID)) & "</td>")
               oStreamWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.Name) & "</td>")
               oStreamWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.Description) & "</td>")
               oStreamWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.AssignedTo) & "</td>")
               ' The OLE Automation zero date counts as "no date" and gives an empty cell.
               ' Otherwise "MM/dd/yyyy" puts the month first, and "/" becomes the current
               ' culture's date separator.
               oStreamWriter.Write("<td>" & IIf(DateTime.Compare(.StartDate, Date.FromOADate(0)) <> 0, Format(.StartDate, "MM/dd/yyyy"), "") & "</td>")
               oStreamWriter.Write("<td>" & IIf(DateTime.Compare(.DueDate, Date.FromOADate(0)) <> 0, Format(.DueDate, "MM/dd/yyyy"), "") & "</td>")
               oStreamWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.Priority) & "</td>")
               oStreamWriter.Write("<td>" & Net.WebUtility.HtmlEncode(GetTaskStatusDescByID(.StatusID)) & "</td>")
               oStreamWriter.Write("<td>" & .Completed & "</td>")
               ' "General Date" includes the time as well as the date, in the current culture's
               ' format, so completion and update times keep their hour and minute.
               oStreamWriter.Write("<td>" & IIf(DateTime.Compare(.DateCompleted, Date.FromOADate(0)) <> 0, Format(.DateCompleted, "General Date"), "") & "</td>")
               oStreamWriter.Write("<td>" & IIf(DateTime.Compare(.DateLastUpdate, Date.FromOADate(0)) <> 0, Format(.DateLastUpdate, "General Date"), "") & "</td>")
            End With
            oStreamWriter.WriteLine("</tr>")
            dItems = dItems + 1
         Next
         oStreamWriter.WriteLine("</table>")

         oStreamWriter.WriteLine("</body>")
         oStreamWriter.Write("</html>")
         ExportTasks2HTML = True
      Catch ex As Exception
         ExportTasks2HTML = False
         Throw New Exception("CAMFIO ExportTasks2HTML: " & ex.Message)
      Finally
         ' Closing in Finally flushes the buffered text and releases the file on both the success
         ' and the exception path.
         If Not oStreamWriter Is Nothing Then oStreamWriter.Close()
         msg = "Successfully exported " & dItems & " items."
         MsgBox(msg, vbExclamation, "BRITEREX Daily Planner and PIM")
      End Try
   End Function

   ''' <summary>
   ''' Writes a tab-separated header and then one tab-separated line per task. Unset dates are shown
   ''' as a fixed placeholder.
   ''' </summary>
   Private Function ExportTasks2Text(ByRef oTasks As CTasks, ByRef FileName As String) As Boolean
      Dim msg As String = ""
      Dim oStreamWriter As StreamWriter
      Dim dItems As Integer = 0
      Dim i As Integer = 0
      Try
         Dim oTask As CTask
         If File.Exists(FileName) Then
            oStreamWriter = New StreamWriter(FileName)
         Else
            oStreamWriter = File.CreateText(FileName)
         End If
         oStreamWriter.WriteLine("Category" & vbTab & "Name" & vbTab & "Description" & vbTab & "AssignedTo" & vbTab & "StartDate" & vbTab & "DueDate" & vbTab & "Priority" & vbTab & "Status" & vbTab & "Completed" & vbTab & "DateCompleted" & vbTab & "DateLastUpdate")


         For Each oTask In oTasks
            Dim startdate As String
            ' The zero OLE date marks an unset date, so it becomes "0000-00-00" and each date
            ' column still holds a value. Other dates are unpadded, so month 3, day 5 give
            ' "Y-3-5".
            If DateTime.Compare(oTask.StartDate, Date.FromOADate(0)) <> 0 Then
               startdate = oTask.StartDate.Year & "-" & oTask.StartDate.Month & "-" & oTask.StartDate.Day
            Else
               startdate = "0000-00-00"
            End If
            Dim duedate As String
            If DateTime.Compare(oTask.DueDate, Date.FromOADate(0)) <> 0 Then
               duedate = oTask.DueDate.Year & "-" & oTask.DueDate.Month & "-" & oTask.DueDate.Day
            Else
               duedate = "0000-00-00"
            End If
            Dim datecompleted As String
            If DateTime.Compare(oTask.DateCompleted, Date.FromOADate(0)) <> 0 Then
               datecompleted = oTask.DateCompleted.Year & "-" & oTask.DateCompleted.Month & "-" & oTask.DateCompleted.Day
            Else
               datecompleted = "0000-00-00"
            End If
            Dim datelastupdate As String
            If DateTime.Compare(oTask.DateLastUpdate, Date.FromOADate(0)) <> 0 Then
               datelastupdate = oTask.DateLastUpdate.Year & "-" & oTask.DateLastUpdate.Month & "-" & oTask.DateLastUpdate.Day
            Else
               datelastupdate = "0000-00-00"
            End If
            With oTask
               ' Fields are joined as they are, with no quoting, and Completed and Priority go
               ' through Visual Basic's default string conversion.
               oStreamWriter.WriteLine(GetCategoryNameByID(.CategoryID) & vbTab & .Name & vbTab & .Description & vbTab & .AssignedTo & vbTab & startdate & vbTab & duedate & vbTab & .Priority & vbTab & GetTaskStatusDescByID(.StatusID) & vbTab & .Completed & vbTab & datecompleted & vbTab & datelastupdate)
            End With
            dItems = dItems + 1
         Next

         ExportTasks2Text = True
      Catch ex As Exception
         ExportTasks2Text = False
         Throw New Exception("CAMFIO ExportTasks2Text: " & ex.Message)
      Finally
         If Not oStreamWriter Is Nothing Then oStreamWriter.Close()
         msg = "Successfully exported " & dItems & " items."
         MsgBox(msg, vbExclamation, "BRITEREX Daily Planner and PIM")
      End Try
   End Function

   ''' <summary>
   ''' Copies tasks into the default Outlook Tasks folder over COM. Mode decides whether each task
   ''' is always added, matched by subject and overwritten, or matched by subject and added only
   ''' when no item matches.
   ''' </summary>
   Private Function ExportTasks2Outlook(ByRef oTasks As CTasks, ByVal Mode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
      Dim oItems As Outlook.Items
      Dim found As Boolean
      Dim msg As String = ""
      Dim dItems As Integer = 0
      Dim i As Integer = 0
      Dim oApp As Outlook.Application
      Dim ons As Outlook.NameSpace
      Dim taskFolder As Outlook.MAPIFolder
      Try
         ' Creating the ApplicationClass starts or attaches to Outlook, and the MAPI namespace
         ' gives access to the user's default folders.
         oApp = New Outlook.ApplicationClass()
         ons = oApp.GetNamespace("MAPI")
         taskFolder = ons.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
         oItems = taskFolder.Items
         Dim ti As Outlook.TaskItem
         Dim oTask As CTask
         For Each oTask In oTasks
            ' IEOM_ADDALL always adds an item, IEOM_AMFOVEROUTLOOK lets this task's data replace a
            ' matching Outlook item, and IEOM_OUTLOOKOVERAMF keeps a matching Outlook item
            ' unchanged.
            Select Case Mode
               Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL
                  ' No lookup happens in this mode, so running it twice on the same tasks creates
                  ' two Outlook items per task.
                  ti = oApp.CreateItem(OlItemType.olTaskItem)
                  With oTask
                     ti.Subject = .Name
                     ti.Body = .Description
                     ' When the date is the zero OLE date, that same zero date is passed on to
                     ' Outlook, so both branches give the same value.
                     ti.StartDate = IIf(DateTime.Compare(.StartDate, Date.FromOADate(0)) <> 0, .StartDate, Date.FromOADate(0))
                     ti.DueDate = IIf(DateTime.Compare(.DueDate, Date.FromOADate(0)) <> 0, .DueDate, Date.FromOADate(0))
                     ' Completed is treated as a percentage, the range Outlook's PercentComplete
                     ' uses.
                     ti.PercentComplete = .Completed
                     ti.DateCompleted = IIf(DateTime.Compare(.DateCompleted, Date.FromOADate(0)) <> 0, .DateCompleted, Date.FromOADate(0))
                     ' Switch returns the value paired with the first true condition. With Option
                     ' Compare Text, "low", "LOW" and "Low" all map to low importance, and a
                     ' priority outside the three names makes Switch return Nothing.
                     ti.Importance = Interaction.Switch(.Priority = "Low", OlImportance.olImportanceLow, .Priority = "Normal", OlImportance.olImportanceNormal, .Priority = "High", OlImportance.olImportanceHigh)
                     ' Status IDs 1 to 5 map to Outlook task states. ID 6 and any other value
                     ' leave Status as the item already had it.
                     Select Case .StatusID
                        Case 1
                           ti.Status = OlTaskStatus.olTaskNotStarted
                        Case 2
                           ti.Status = OlTaskStatus.olTaskInProgress
                        Case 3
                           ti.Status = OlTaskStatus.olTaskComplete
                        Case 4
                           ti.Status = OlTaskStatus.olTaskDeferred
                        Case 5
                           ti.Status = OlTaskStatus.olTaskWaiting
                        Case 6
                     End Select
                  End With
                  ti.Save()
               Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_AMFOVEROUTLOOK
                  found = False
                  Dim iItem As Long
                  ' Outlook collections start at index 1. The scan stops at the first item whose
                  ' subject equals the task name, ignoring case, so with duplicate subjects only
                  ' the first item is updated.
                  For iItem = 1 To oItems.Count
                     ti = oItems.Item(iItem)
                     If ti.Subject = oTask.Name Then
                        found = True
                        Exit For
                     End If
                  Next
                  ' When no subject matches, a new item is created. Otherwise the found item's
                  ' fields are all overwritten with this task's values.
                  If Not found Then ti = oApp.CreateItem(OlItemType.olTaskItem)
                  With oTask
                     ti.Subject = .Name
                     ti.Body = .Description
                     ti.StartDate = IIf(DateTime.Compare(.StartDate, Date.FromOADate(0)) <> 0, .StartDate, Date.FromOADate(0))
                     ti.DueDate = IIf(DateTime.Compare(.DueDate, Date.FromOADate(0)) <> 0, .DueDate, Date.FromOADate(0))
                     ti.PercentComplete = .Completed
                     ti.DateCompleted = IIf(DateTime.Compare(.DateCompleted, Date.FromOADate(0)) <> 0, .DateCompleted, Date.FromOADate(0))
                     ti.Importance = Interaction.Switch(.Priority = "Low", OlImportance.olImportanceLow, .Priority = "Normal", OlImportance.olImportanceNormal, .Priority = "High", OlImportance.olImportanceHigh)
                     Select Case .StatusID
                        Case 1
                           ti.Status = OlTaskStatus.olTaskNotStarted
                        Case 2
                           ti.Status = OlTaskStatus.olTaskInProgress
                        Case 3
                           ti.Status = OlTaskStatus.olTaskComplete
                        Case 4
                           ti.Status = OlTaskStatus.olTaskDeferred
                        Case 5
                           ti.Status = OlTaskStatus.olTaskWaiting
                        Case 6
                     End Select
                  End With
                  ti.Save()
               Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_OUTLOOKOVERAMF
                  found = False
                  Dim iItem As Long
                  For iItem = 1 To oItems.Count
                     ti = oItems.Item(iItem)
                     If ti.Subject = oTask.Name Then
                        found = True
                        Exit For
                     End If
                  Next
                  ' Only a task with no matching subject is written to Outlook. A matching item's
                  ' own data stays as it is.
                  If Not found Then
                     ti = oApp.CreateItem(OlItemType.olTaskItem)
                     With oTask
                        ti.Subject = .Name
                        ti.Body = .Description
                        ti.StartDate = IIf(DateTime.Compare(.StartDate, Date.FromOADate(0)) <> 0, .StartDate, Date.FromOADate(0))
                        ti.DueDate = IIf(DateTime.Compare(.DueDate, Date.FromOADate(0)) <> 0, .DueDate, Date.FromOADate(0))
                        ti.PercentComplete = .Completed
                        ti.DateCompleted = IIf(DateTime.Compare(.DateCompleted, Date.FromOADate(0)) <> 0, .DateCompleted, Date.FromOADate(0))
                        ti.Importance = Interaction.Switch(.Priority = "Low", OlImportance.olImportanceLow, .Priority = "Normal", OlImportance.olImportanceNormal, .Priority = "High", OlImportance.olImportanceHigh)
                        Select Case .StatusID
                           Case 1
                              ti.Status = OlTaskStatus.olTaskNotStarted
                           Case 2
                              ti.Status = OlTaskStatus.olTaskInProgress
                           Case 3
                              ti.Status = OlTaskStatus.olTaskComplete
                           Case 4
                              ti.Status = OlTaskStatus.olTaskDeferred
                           Case 5
                              ti.Status = OlTaskStatus.olTaskWaiting
                           Case 6
                        End Select
                     End With
                     ti.Save()
                  End If
            End Select
            ' Runs for every mode. In IEOM_OUTLOOKOVERAMF with a match, it saves the found item
            ' without changes, and dItems counts each task whether it was added, updated or left
            ' alone.
            ti.Save()
            dItems = dItems + 1

         Next
         ExportTasks2Outlook = True
      Catch ex As Exception
         ExportTasks2Outlook = False
         Throw New Exception("CAMFIO ExportTasks2Outlook: " & ex.Message)
      Finally
         ' Clearing the COM references in Finally lets the Outlook objects be released after both
         ' success and failure.
         oItems = Nothing
         taskFolder = Nothing
         ons = Nothing
         oApp = Nothing
         msg = "Successfully exported " & dItems & " items."
         MsgBox(msg, vbExclamation, "BRITEREX Daily Planner and PIM")
      End Try
   End Function

End Class
