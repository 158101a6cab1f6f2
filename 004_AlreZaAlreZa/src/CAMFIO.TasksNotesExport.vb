' Writes a task collection to an XML file and a note collection to an Access database, a CSV file,
' an HTML page, a tab-separated text file or the Outlook Notes folder. Each export walks its
' collection once and counts the items it handles. Any failure becomes a new exception whose
' message starts with the class and function name. The Finally block shows a message box with the
' count, so the box also appears after a failure, reporting the items done up to that point.
' Option Compare Text makes the string = tests here ignore case, including the Outlook
' subject-to-title match.
Option Compare Text

Imports AlreZa.AlreZa.CCommon
Imports IxlaVik.BRITEREXComponents
Imports System.ComponentModel


Imports System.IO
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class CAMFIO

#Region "Fields"


#End Region

#Region "Private functions"

    ''' <summary>
    ''' Builds the whole XML tree in memory under a Tasks root, with one Task element per task and
    ''' one child element per field, then writes it to FileName in a single Save. Category and
    ''' Status are written as the names returned by GetCategoryNameByID and GetTaskStatusDescByID,
    ''' not as IDs. It returns True only when the save completes; otherwise it throws.
    ''' </summary>
    Private Function ExportTasks2XML(ByRef oTasks As IxlaVik.BRITEREXComponents.CTasks, ByRef FileName As String) As Boolean
        Dim oWriter As System.Xml.XmlTextWriter
        Dim msg As String
        Dim lCounter As Integer, lCounterError As Integer
        Dim oTask As IxlaVik.BRITEREXComponents.CTask
        Dim xmlElem As XmlElement
        Dim xmlElem2 As XmlElement
        Dim oFile As StreamWriter

        oWriter = Nothing

        msg = ""
        lCounter = 0
        lCounterError = 0

        Try

            'XML init
            If System.IO.File.Exists(FileName) Then
                ' Opening an existing file with a StreamWriter truncates it, and CreateText makes
                ' a new one, so after the Close below the target exists and is empty.
                oFile = New StreamWriter(FileName)
            Else
                oFile = System.IO.File.CreateText(FileName)
            End If
            ' The file is closed at once because its content is produced later by xmlDoc.Save,
            ' which rewrites the whole file.
            oFile.Close()

            Dim xmlDoc As New XmlDocument()
            ' The root is built detached and is added to the document only after every Task
            ' element has been appended to it.
            Dim rootNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "Tasks", "")

            For Each oTask In oTasks
                xmlElem = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Task", ""), XmlElement)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "ID", ""), XmlElement)
                ' ID, Priority and Completed go through Visual Basic's implicit conversion to text
                ' if they are not already strings.
                xmlElem2.InnerText = oTask.ID
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Category", ""), XmlElement)
                xmlElem2.InnerText = GetCategoryNameByID(oTask.CategoryID)
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Name", ""), XmlElement)
                xmlElem2.InnerText = oTask.Name
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Description", ""), XmlElement)
                xmlElem2.InnerText = oTask.Description
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "AssignedTo", ""), XmlElement)
                xmlElem2.InnerText = oTask.AssignedTo
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "StartDate", ""), XmlElement)
                ' XmlConvert with "yyyy-MM-dd" keeps only the date part and pads month and day to
                ' two digits, so month 3 and day 5 end in "-03-05".
                xmlElem2.InnerText = System.Xml.XmlConvert.ToString(oTask.StartDate, "yyyy-MM-dd")
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "DueDate", ""), XmlElement)
                xmlElem2.InnerText = System.Xml.XmlConvert.ToString(oTask.DueDate, "yyyy-MM-dd")
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Priority", ""), XmlElement)
                xmlElem2.InnerText = oTask.Priority
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Status", ""), XmlElement)
                xmlElem2.InnerText = GetTaskStatusDescByID(oTask.StatusID)
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "Completed", ""), XmlElement)
                xmlElem2.InnerText = oTask.Completed
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "DateCompleted", ""), XmlElement)
                xmlElem2.InnerText = System.Xml.XmlConvert.ToString(oTask.DateCompleted, "yyyy-MM-dd")
                xmlElem.AppendChild(xmlElem2)
                xmlElem2 = CType(xmlDoc.CreateNode(XmlNodeType.Element, "DateLastUpdate", ""), XmlElement)
                xmlElem2.InnerText = System.Xml.XmlConvert.ToString(oTask.DateLastUpdate, "yyyy-MM-dd")
                xmlElem.AppendChild(xmlElem2)
                rootNode.AppendChild(xmlElem)
                lCounter += 1
            Next oTask

            xmlDoc.AppendChild(rootNode)
            ' With PreserveWhitespace set, Save adds no indentation, so the built tree is written
            ' as a single line.
            xmlDoc.PreserveWhitespace = True
            xmlDoc.Save(FileName)
            ExportTasks2XML = True
        Catch Ex As System.Exception
            ExportTasks2XML = False
            ' Callers receive a plain Exception that carries only the original message text,
            ' prefixed with the class and function name.
            Throw New System.Exception("CAMFIO ExportTasks2XML: " & Ex.Message)
        Finally
            ' Finally runs after the rethrow too, so this text reports the count reached even when
            ' the export failed part-way.
            msg = "Successfully exported " & lCounter & " items."
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Replaces the target with a copy of the template database, opens it through the Jet OLE DB
    ''' provider, drops and recreates the Notes table, and then inserts one row per note with a
    ''' reused parameterised command.
    ''' </summary>
    Private Function ExportNotes2MDB(ByRef oNotes As IxlaVik.BRITEREXComponents.CNotes, ByRef FileName As String) As Boolean
        Dim oCmd As IxlaVik.BRITEREXComponents.CAMFADO.Command
        Dim msg As String
        Dim lCounter As Integer, lCounterError As Integer
        Dim oNote As IxlaVik.BRITEREXComponents.CNote
        ' NOT_ID is an IDENTITY column, so the inserts below leave it out and the database numbers
        ' the rows from 1.
        Dim sql As String = "CREATE TABLE [Notes]([NOT_ID] int IDENTITY(1,1) NOT NULL,[NOT_FolderID] int NOT NULL,[NOT_CategoryID] int NOT NULL"
        sql &= ",[NOT_Title] memo NOT NULL,[NOT_Text] memo NOT NULL,[NOT_DateLastUpdate] datetime NOT NULL"
        sql &= ",[NOT_ColorCodingID] number NOT NULL)"
        Dim ConStr As String
        ' The file named by FileSource serves as the template that is copied over the target.
        Dim TemplateFile As String = FileSource
        Dim FullFileName As String = FileName
        Dim oCon As IxlaVik.BRITEREXComponents.CAMFADO.Connection
        Dim oFile As StreamWriter
        oCmd = New IxlaVik.BRITEREXComponents.CAMFADO.Command(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb)
        msg = ""
        lCounter = 0
        lCounterError = 0

        Try
            If System.IO.File.Exists(FullFileName) Then
                oFile = New StreamWriter(FullFileName)
            Else
                oFile = System.IO.File.CreateText(FullFileName)
            End If
            oFile.Close()

            'Overwrite it by copying the template file
            System.IO.File.Copy(TemplateFile, FullFileName, True)

            ' By this point the Copy with overwrite set to True has replaced the emptied target
            ' with the template, so the connection opens a valid database file.
            oCon = New IxlaVik.BRITEREXComponents.CAMFADO.Connection(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb, False)
            ConStr = ""

            ' The data source path is wrapped in double quotes so that a path containing spaces or
            ' semicolons stays one value.
            ConStr = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=""" & FullFileName & """"
            oCon.InnerConnection.ConnectionString = ConStr
            oCon.InnerConnection.Open()

            ' Any error from the drop, such as the template having no Notes table, is swallowed so
            ' the CREATE below runs in either case.
            Try
                With oCmd
                    .CommandText = "Drop table Notes"
                    .Connection = oCon.InnerConnection
                    .ExecuteNonQuery()
                End With
            Catch Ex As System.Exception
            End Try

            With oCmd
                .CommandText = sql
                .Connection = oCon.InnerConnection
                .ExecuteNonQuery()
            End With

            For Each oNote In oNotes
                With oCmd
                    ' OLE DB binds ? placeholders by position, not by name, so the Add calls below
                    ' must follow this column order, with Text before Title.
                    .CommandText = "INSERT INTO Notes (NOT_FolderID,NOT_CategoryID,NOT_Text,NOT_Title,NOT_DateLastUpdate,NOT_ColorCodingID) VALUES (?,?,?,?,?,?)"
                    ' The same command object serves every note, so the previous note's parameters
                    ' must be cleared or they would accumulate.
                    .Parameters.Clear()
                    .Parameters.Add("FolderID", .GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNote.FolderID
                    .Parameters.Add("CategoryID", .GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNote.CategoryID
                    .Parameters.Add("Text", .GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oNote.Text
                    .Parameters.Add("Title", .GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oNote.Title
                    .Parameters.Add("DateLastUpdate", .GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oNote.DateLastUpdate
                    ' ColorCodingID is bound as a big integer to match the number column in the
                    ' CREATE statement.
                    .Parameters.Add("ColorCodingID", .GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oNote.ColorCodingID
                    .ExecuteNonQuery()
                End With
                lCounter += 1
            Next oNote

            ExportNotes2MDB = True
        Catch Ex As System.Exception
            ExportNotes2MDB = False
            Throw New System.Exception("CAMFIO ExportNotes2MDB: " & Ex.Message)
        Finally
            oCmd = Nothing
            ' oCon is still Nothing when the failure happens before the connection is created,
            ' which is why it is checked before closing.
            If Not oCon Is Nothing Then oCon.InnerConnection.Close()
            msg = "Successfully exported " & lCounter & " items."
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Uses the Visual Basic file-number functions, whose WriteLine separates fields with commas
    ''' and wraps string values in double quotes, giving a header row and then one row per note.
    ''' </summary>
    Private Function ExportNotes2CSV(ByRef oNotes As IxlaVik.BRITEREXComponents.CNotes, ByRef FileName As String) As Boolean
        Dim msg As String
        Dim lCounter As Integer, lCounterError As Integer
        Dim oNote As IxlaVik.BRITEREXComponents.CNote
        Dim oFile As StreamWriter
        Dim oFileH As Short
        Dim sDate As String

        msg = ""
        lCounter = 0
        lCounterError = 0

        Try
            If File.Exists(FileName) Then
                oFile = New StreamWriter(FileName)
            Else
                oFile = System.IO.File.CreateText(FileName)
            End If
            ' The StreamWriter step only ensures an empty file exists; FileOpen in Output mode
            ' then opens it again for the real writing.
            oFile.Close()

            ' FreeFile returns a file number not currently in use, and every later WriteLine and
            ' FileClose call must use it.
            oFileH = FreeFile()
            FileOpen(oFileH, FileName, OpenMode.Output)
            WriteLine(oFileH, "Category", "Title", "Text", "DateLastUpdate")


            For Each oNote In oNotes
                ' Year, Month and Day are joined without padding, so month 3 and day 5 end in
                ' "-3-5".
                sDate = oNote.DateLastUpdate.Year & "-" & oNote.DateLastUpdate.Month & "-" & oNote.DateLastUpdate.Day
                WriteLine(oFileH, GetCategoryNameByID(oNote.CategoryID), oNote.Title, oNote.Text, sDate)
                lCounter += 1
            Next oNote

            FileClose(oFileH)


            ExportNotes2CSV = True
        Catch Ex As System.Exception
            ExportNotes2CSV = False
            Throw New System.Exception("CAMFIO ExportNotes2CSV: " & Ex.Message)
        Finally
            msg = "Successfully exported " & lCounter & " items."
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Writes one table row per note into an HTML page, with Title and Text HTML-encoded.
    ''' </summary>
    Private Function ExportNotes2HTML(ByRef oNotes As IxlaVik.BRITEREXComponents.CNotes, ByRef FileName As String) As Boolean
        Dim oWriter As System.IO.StreamWriter = Nothing
        Dim msg As String
        Dim lCounter As Integer, lCounterError As Integer
        Dim oNote As IxlaVik.BRITEREXComponents.CNote

        msg = ""
        lCounter = 0
        lCounterError = 0

        Try
            If File.Exists(FileName) Then
                ' Both branches leave a writer positioned on an empty file: an existing file is
                ' truncated and a missing one is created.
                oWriter = New StreamWriter(FileName)
            Else
                oWriter = System.IO.File.CreateText(FileName)
            End If

            'Write to the new file
            oWriter.WriteLine("<html>")
            oWriter.WriteLine("<head><title>Notes</title></head>")
            oWriter.WriteLine("<body>Notes")
            oWriter.WriteLine("<table width=100% border=1>")

            ' The header cells use Write so that the whole row ends with a single line break at
            ' the closing tr.
            oWriter.Write("<tr><td>Category</td>")
            oWriter.Write("<td>Title</td>")
            oWriter.Write("<td>Text</td>")
            oWriter.Write("<td>Date Last Update</td>")
            oWriter.WriteLine("</tr>")

            For Each oNote In oNotes
                oWriter.WriteLine("<tr>")
                With oNote
                    ' Category, Title and Text are HTML-encoded, so characters such as < and &
                    ' show as text and are not read as markup.
                    oWriter.Write("<td>" & Net.WebUtility.HtmlEncode(GetCategoryNameByID(.CategoryID)) & "</td>")
                    oWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.Title) & "</td>")
                    oWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.Text) & "</td>")
                    ' Date.FromOADate(0) serves as the no-date marker: such notes get an empty
                    ' cell, and others are formatted as "General Date" using the current culture.
                    oWriter.Write("<td>" & IIf(.DateLastUpdate <> Date.FromOADate(0), Format(.DateLastUpdate, "General Date"), "") & "</td>")
                End With
                oWriter.WriteLine("</tr>")
                lCounter += 1
            Next oNote
            oWriter.WriteLine("</table>")
            oWriter.WriteLine("</body>")
            oWriter.Write("</html>")
            ExportNotes2HTML = True
        Catch Ex As System.Exception
            ExportNotes2HTML = False
            Throw New System.Exception("CAMFIO ExportNotes2HTML: " & Ex.Message)
        Finally
            ' Closing here flushes the buffered output on both paths, so a failed export still
            ' leaves the rows written up to that point.
            If oWriter IsNot Nothing Then oWriter.Close()
            msg = "Successfully exported " & lCounter & " items."
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Writes a tab-separated text file with a header line and one line per note, with the fields
    ''' in the same order as the CSV export.
    ''' </summary>
    Private Function ExportNotes2Text(ByRef oNotes As IxlaVik.BRITEREXComponents.CNotes, ByRef FileName As String) As Boolean
        Dim oWriter As System.IO.StreamWriter = Nothing
        Dim msg As String
        Dim lCounter As Integer, lCounterError As Integer
        Dim oNote As IxlaVik.BRITEREXComponents.CNote
        Dim sDate As String

        msg = ""
        lCounter = 0
        lCounterError = 0

        Try
            If File.Exists(FileName) Then
                oWriter = New StreamWriter(FileName)
            Else
                oWriter = System.IO.File.CreateText(FileName)
            End If

            oWriter.WriteLine("Category" & vbTab & "Title" & vbTab & "Text" & vbTab & "DateLastUpdate")

            For Each oNote In oNotes
                ' A date equal to Date.FromOADate(0) is written as the literal "0000-00-00". Other
                ' dates are written unpadded as year-month-day.
                If oNote.DateLastUpdate <> Date.FromOADate(0) Then
                    sDate = oNote.DateLastUpdate.Year & "-" & oNote.DateLastUpdate.Month & "-" & oNote.DateLastUpdate.Day
                Else
                    sDate = "0000-00-00"
                End If
                With oNote
                ' Title and Text are written as they are, so any tab or line break inside them
                ' appears unchanged in the output.
                oWriter.WriteLine(GetCategoryNameByID(.CategoryID) & vbTab &
                                  .Title & vbTab &
                                  .Text & vbTab &
                                  sDate )
                End With
                lCounter += 1
            Next oNote
            ExportNotes2Text = True
        Catch Ex As System.Exception
            ExportNotes2Text = False
            Throw New System.Exception("CAMFIO ExportNotes2Text: " & Ex.Message)
        Finally
            If oWriter IsNot Nothing Then oWriter.Close()
            msg = "Successfully exported " & lCounter & " items."
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Automates Outlook through its object model and writes notes into the default Notes folder of
    ''' the MAPI namespace. Mode chooses the behaviour for each note: add a new note every time,
    ''' overwrite a matching Outlook note, or add only notes with no match.
    ''' </summary>
    Private Function ExportNotes2Outlook(ByRef oNotes As IxlaVik.BRITEREXComponents.CNotes, _
                                          ByVal Mode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim msg As String
        Dim lCounter As Integer, lCounterError As Integer
        Dim oNote As IxlaVik.BRITEREXComponents.CNote
        Dim oFldr As Outlook.MAPIFolder
        Dim oOutlookApp As Outlook.Application
        Dim oItems As Outlook.Items
        Dim oNSpc As Outlook.NameSpace
        Dim lCounter1 As Long, lCounter2 As Long
        Dim oNoteItem As Outlook.NoteItem
        Dim Match As Boolean

        msg = ""
        lCounter = 0
        lCounterError = 0

        Try
            oOutlookApp = New Outlook.Application
            oNSpc = oOutlookApp.GetNamespace("MAPI")
            oFldr = oNSpc.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)
            oItems = oFldr.Items

            For Each oNote In oNotes
                Select Case Mode
                    Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL
                        oNoteItem = oOutlookApp.CreateItem(Outlook.OlItemType.olNoteItem)
                        With oNote
                            ' Outlook reads a note item's Subject from the first line of its Body,
                            ' so putting the title first lets later runs find this note by title.
                            oNoteItem.Body = .Title & vbNewLine & .Text
                        End With
                        oNoteItem.Save()
                    ' This mode overwrites the body of the first Outlook note whose Subject equals
                    ' the title. It creates a new note when none matches.
                    Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_AMFOVEROUTLOOK
                        Match = False
                        ' Outlook collections are 1-based. Each note scans the whole folder, so n
                        ' notes against m existing items cost up to n times m comparisons.
                        For lCounter1 = 1 To oItems.Count
                            oNoteItem = oItems.Item(lCounter1)
                            If oNoteItem.Subject = oNote.Title Then
                                Match = True
                                Exit For
                            End If
                        Next lCounter1
                        If Match = False Then
                            oNoteItem = oOutlookApp.CreateItem(Outlook.OlItemType.olNoteItem)
                        End If
                        With oNote
                            oNoteItem.Body = .Title & vbNewLine & .Text
                        End With
                        oNoteItem.Save()
                    ' This mode leaves a matching Outlook note untouched and saves a new item only
                    ' when no Subject equals the title.
                    Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_OUTLOOKOVERAMF
                        Match = False
                        For lCounter2 = 1 To oItems.Count
                            oNoteItem = oItems.Item(lCounter2)
                            If oNoteItem.Subject = oNote.Title Then
                                Match = True
                                Exit For
                            End If
                        Next lCounter2
                        If Match = False Then
                            oNoteItem = oOutlookApp.CreateItem(Outlook.OlItemType.olNoteItem)
                            With oNote
                                oNoteItem.Body = .Title & vbNewLine & .Text
                            End With
                            oNoteItem.Save()
                        End If
                End Select
                ' The counter increases for every note processed, including notes skipped because
                ' Outlook already had a match.
                lCounter += 1
            Next oNote

            ExportNotes2Outlook = True
        Catch Ex As System.Exception
            ExportNotes2Outlook = False
            Throw New System.Exception("CAMFIO ExportNotes2Outlook: " & Ex.Message)
        Finally
            ' Dropping the references frees this code's hold on the COM objects, and Outlook
            ' itself is not told to quit.
            oItems = Nothing
            oFldr = Nothing
            oNSpc = Nothing
            oOutlookApp = Nothing
            msg = "Successfully exported " & lCounter & " items."
            MsgBox(msg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
    End Function

#End Region

End Class
