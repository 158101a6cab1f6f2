' Reads tasks from an outside file into the planner's task store. ImportTasksFromMDB reads every
' row of the Tasks table from an Access database over OleDb, and ImportTasksFromCSV parses a
' quoted comma-separated export by hand. Each method builds CTask objects, hands them to a CTasks
' collection, and counts both the rows read and the rows the collection refused. In both methods
' the Finally block shows those counts in a message box whether the import finished or failed, and
' any error is rethrown with the method's name prefixed. Option Compare Text makes the string
' comparisons and InStr searches below ignore case.
Option Compare Text

Imports System.IO
Imports Microsoft.Win32
Imports IxlaVik
Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.BRITEREXMathComponents

Partial Public Class CAMFIO

	''' <summary>
	''' Maps each row of the Tasks table, column by column, onto a new CTask and adds it through a
	''' fresh CTasks bound to m_Session.
	''' </summary>
	Private Function ImportTasksFromMDB(ByRef BRITEREXFolder As CFolder, ByRef FileName As String) As Boolean
		Dim ErrorItems As Integer
		Dim Commander As CAMFADO.Command

		Dim rst As Object
		Dim ReturnVal As Boolean
		Dim Cnn As CAMFADO.Connection
		Dim strCnn As String
		Dim BRITEREXTask As CTask
		Dim BRITEREXTasks As CTasks
		Dim ex As Exception

		Dim Out As String
		Dim Items_Saved As Integer

		Commander = New CAMFADO.Command(CAMFADO.ADOMODE.OleDb)

		Out = ""
		Items_Saved = 0
		ErrorItems = 0

		Try
			Cnn = New CAMFADO.Connection(CAMFADO.ADOMODE.OleDb, False)

			strCnn = ""
			' The Jet 4.0 OleDb provider opens the database file named by FileName.
			strCnn = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & FileName & ""

			Cnn.InnerConnection.ConnectionString = strCnn
			Cnn.InnerConnection.Open()

			Commander.Connection = Cnn.InnerConnection
			Commander.CommandText = "SELECT * FROM Tasks"

			rst = Commander.ExecuteReader
			basUtils.Clear()

			With rst
				Do While .Read
					BRITEREXTask = New CTask()

					BRITEREXTask.FolderID = rst("TSK_FolderID")
					BRITEREXTask.RecurrenceID = rst("TSK_RecurrenceID")
					BRITEREXTask.NotificationID = rst("TSK_NotificationID")
					BRITEREXTask.CategoryID = rst("TSK_CategoryID")
					BRITEREXTask.Priority = rst("TSK_Priority")
					BRITEREXTask.StatusID = rst("TSK_StatusID")
					BRITEREXTask.Name = rst("TSK_Name")
					BRITEREXTask.Description = rst("TSK_Description")
					BRITEREXTask.DueDate = rst("TSK_DueDate")
					BRITEREXTask.StartDate = rst("TSK_StartDate")
					BRITEREXTask.AssignedTo = rst("TSK_AssignedTo")
					BRITEREXTask.Completed = rst("TSK_Completed")
					BRITEREXTask.DateCompleted = rst("TSK_DateCompleted")
					BRITEREXTask.DateLastUpdate = rst("TSK_DateLastUpdate")
					BRITEREXTask.ColorCodingID = rst("TSK_ColorCodingID")


					BRITEREXTasks = New CTasks(m_Session)

					' When Add returns 0, the row is counted as failed and the loop moves on to
					' the next row.
					If BRITEREXTasks.Add(BRITEREXTask) = 0 Then
						ErrorItems += 1
					End If

					' Counts every row read, whether or not Add accepted it.
					Items_Saved += 1
				Loop
			End With

			Call rst.Close()
			ReturnVal = True

		Catch ex
			ReturnVal = False

			' Because the error is rethrown, a failed import ends in an exception rather than a
			' False return, and the Finally block runs as it propagates.
			Throw New Exception("CAMFIO ImportTasksFromMDB: " & ex.Message)
		Finally
			If Not rst Is Nothing Then rst.Close()
			rst = Nothing
			Commander = Nothing
			If Not Cnn Is Nothing Then Cnn.InnerConnection.Close()

			' The message is shown on success and on failure, so the counts reached before a
			' failure are still reported.
			Out = "Successfully imported " & Items_Saved & " items. Errors on importing " & ErrorItems & " items."
			MsgBox(Out, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try

		Return ReturnVal
	End Function

	''' <summary>
	''' Imports a quoted, comma-separated export. The first line is taken as the header. Dates must
	''' be in year-month-day order separated by "-"; an empty or all-zero one is read as the OLE
	''' Automation zero date 1899-12-30. A malformed row throws and stops the whole import.
	''' </summary>
	Private Function ImportTasksFromCSV(ByRef BRITEREXFolder As CFolder, ByRef FileName As String) As Boolean
		Dim s As String
		Dim ReturnVal As Boolean
		' One task object and one collection serve every row, and each row overwrites the fields
		' set below before AddTasks is called.
		Dim BRITEREXTask As New CTask
		Dim BRITEREXTasks As New CTasks(m_Session)
		Dim BRITEREXFolders As CFolders
		Dim CFolder As New CFolder()
		Dim Out As String
		Dim Items_Saved As Integer
		Dim ErrorItems As Integer
		Dim ex As Exception

		BRITEREXFolders = New CFolders(m_Session)

		Out = ""
		Items_Saved = 0
		ErrorItems = 0
		Try
			' If the file is missing, nothing is read: ReturnVal stays False and the message
			' reports zero items.
			If File.Exists(FileName) Then
				Dim f As StreamReader = File.OpenText(FileName)
				Dim collection As New ArrayList

				Dim line As String
				Dim SepSign As String

				SepSign = ","

				Do
					line = f.ReadLine()
					' A quoted field may hold line breaks: while its quotes do not pair up, the
					' record goes on in the next line.
					Do While (Len(line) - Len(Replace(line, Chr(34), ""))) Mod 2 = 1 And Not f.EndOfStream
						line = line & vbCrLf & f.ReadLine
					Loop

					'Always avoid the split is return something that is zero length
					If line <> Nothing Then
						' Comparing with Nothing is also true for an empty string, so blank lines
						' are skipped and the first non-blank record is stored first as the
						' header.
						collection.Add(line)

						' Rows that equal the header, ignoring case, are not imported.
						If line <> collection(0) Then

							Dim sTemp As String
							Dim lrow As Long
							Dim lStart As Long
							Dim lNext As Long
							Dim lEnd As Long
							Dim x As ArrayList

							lStart = 1
							sTemp = line
							x = New ArrayList
							lEnd = lStart

							' Fields are split on the three-character sequence quote-comma-quote,
							' and lStart marks the opening quote of the current field. For "a","b"
							' the first match is at position 3, which gives the field a.
							lNext = InStr(lEnd, sTemp, Chr(34) & "," & Chr(34), CompareMethod.Text)
							Do While lNext > 0 And lNext <= Len(sTemp)
								Dim iComma As Long = 1
								Dim i As Long
								Dim s2 As String

								i = lNext - 1
								s2 = Mid(sTemp, i, 1)
								' Counts the run of quotes ending at the delimiter's own quote,
								' back to the field's opening quote at lStart, not counted. An
								' odd run closes the field. An even run means the quote is
								' escaped, so the match lies inside the field. In "x""","y" the
								' run is 3, giving x"" and y.
								Do While (i > lStart) And (s2 = Chr(34))
									iComma += 1
									i -= 1
									s2 = Mid(sTemp, i, 1)
								Loop
								If iComma Mod 2 = 0 Then
									' Steps past an escaped match so the next search finds a later
									' delimiter, while lStart stays on the same field's opening
									' quote.
									lEnd = lNext + 1
									GoTo AvoidCommas1
								End If
								x.Add(Mid(sTemp, lStart + 1, lNext - lStart - 1))
								lEnd = lNext + 2
								lStart = lEnd
AvoidCommas1:
								lNext = InStr(lEnd, sTemp, Chr(34) & "," & Chr(34), CompareMethod.Text)

							Loop

							' The last field runs to the end of the line and keeps its closing
							' quote, which the quote stripping for that column removes.
							x.Add(Mid(sTemp, lStart + 1, Len(sTemp) - 2))

							' Undoes quote doubling: each pair of quotes becomes a placeholder,
							' the remaining lone quotes are dropped, and each placeholder then
							' becomes one quote, so the field text x"" ends as x".
							x.Item(0) = Replace(x.Item(0), Chr(34) & Chr(34), "@#")
							x.Item(0) = Replace(x.Item(0), Chr(34), "")
							x.Item(0) = Replace(x.Item(0), "@#", Chr(34))
							BRITEREXTask.CategoryID = GetCategoryIDByName(x.Item(0))

							x.Item(1) = Replace(x.Item(1), Chr(34) & Chr(34), "@#")
							x.Item(1) = Replace(x.Item(1), Chr(34), "")
							x.Item(1) = Replace(x.Item(1), "@#", Chr(34))
							BRITEREXTask.Name = x.Item(1)

							x.Item(2) = Replace(x.Item(2), Chr(34) & Chr(34), "@#")
							x.Item(2) = Replace(x.Item(2), Chr(34), "")
							x.Item(2) = Replace(x.Item(2), "@#", Chr(34))
							BRITEREXTask.Description = x.Item(2)

							BRITEREXTask.AssignedTo = x.Item(3)

							x.Item(4) = Replace(x.Item(4), Chr(34), "")
							If x.Item(4) = "" Or x.Item(4) = "0000-00-00" Then x.Item(4) = "1899-12-30"
							' Split gives year, month and day strings, which Visual Basic converts
							' to integers for the Date constructor.
							Dim sp = Split(x.Item(4), "-")
							BRITEREXTask.StartDate = New Date(sp(0), sp(1), sp(2))

							x.Item(5) = Replace(x.Item(5), Chr(34), "")
							If x.Item(5) = "" Or x.Item(5) = "0000-00-00" Then x.Item(5) = "1899-12-30"
							Dim sp1 = Split(x.Item(5), "-")
							BRITEREXTask.DueDate = New Date(sp1(0), sp1(1), sp1(2))

							' Priority, AssignedTo and Completed get no quote stripping, so each
							' takes its field text exactly as split.
							BRITEREXTask.Priority = x.Item(6)

							x.Item(7) = Replace(x.Item(7), Chr(34) & Chr(34), "@#")
							x.Item(7) = Replace(x.Item(7), Chr(34), "")
							x.Item(7) = Replace(x.Item(7), "@#", Chr(34))
							BRITEREXTask.StatusID = GetTaskStatusIDByDesc(x.Item(7))

							BRITEREXTask.Completed = x.Item(8)

							x.Item(9) = Replace(x.Item(9), Chr(34), "")
							If x.Item(9) = "" Or x.Item(9) = "0000-00-00" Then x.Item(9) = "1899-12-30"
							Dim sp2 = Split(x.Item(9), "-")
							BRITEREXTask.DateCompleted = New Date(sp2(0), sp2(1), sp2(2))

							x.Item(10) = Replace(x.Item(10), Chr(34), "")
							If x.Item(10) = "" Or x.Item(10) = "0000-00-00" Then x.Item(10) = "1899-12-30"
							Dim sp3 = Split(x.Item(10), "-")
							BRITEREXTask.DateLastUpdate = New Date(sp3(0), sp3(1), sp3(2))

							' Every task is filed in the main tasks folder.
							BRITEREXTask.FolderID = BRITEREXFolders.GetMainFolderID(CFolder.FolderType.FT_TASKS)

							If BRITEREXTasks.AddTasks(BRITEREXTask) = False Then
								ErrorItems += 1
							End If
							Items_Saved += 1
						Else
							' The header line leaves the counters unchanged.
							Items_Saved = Items_Saved
						End If

					End If

				Loop While line IsNot Nothing
				f.Close()
				ReturnVal = True
			End If

		Catch ex
			ReturnVal = False

			Throw New Exception("CAMFIO ImportTasksFromCSV: " & ex.Message)
		Finally
			Out = "Successfully imported " & Items_Saved & " items. Errors on importing " & ErrorItems & " items."
			MsgBox(Out, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
		End Try

		Return ReturnVal
	End Function

End Class
