' Exports the note and alarm collections to files in several formats: notes go to XML, and alarms
' go to an Access database through the Jet OLE DB provider, to CSV, to HTML or to tab-separated
' text. Each routine first makes sure the target file exists and is emptied or overwritten. It
' then walks the collection once, writing one record per item and counting them, with category IDs
' turned into names through GetCategoryNameByID. Any failure is rethrown as a new exception whose
' message is prefixed with the class and routine name. Each routine shows its item count in a
' message box from its Finally block, so the box appears whether the Try block succeeded or threw.
Option Compare Text

Imports System.IO
Imports System.Xml

Imports IxlaVik.BRITEREXComponents
Imports IxlaVik.BRITEREXComponents.CAMFADO

Partial Public Class CAMFIO

    '/////////////////////////////////////////////////////////////////////////////////////
    '////////////////////////////////EXPORT ROUTINES//////////////////////////////////////
    '/////////////////////////////////////////////////////////////////////////////////////

    'Export to Notes to XML
    Private Function ExportNotes2XML(ByRef oNotes As IxlaVik.BRITEREXComponents.CNotes, ByRef FileName As String) As Boolean
        ' Builds the whole XML tree in memory and writes it with one Save at the end. If the loop
        ' fails, the target file stays empty, because it was already truncated by the StreamWriter
        ' step. Returns True on success; on error it throws rather than returning False.
        Dim sStatus As String = ""
        Dim lExportCounter As Integer = 0
        Dim lDeletedCounter As Integer = 0
        Try
            'create a new xml file
            Dim oNote As IxlaVik.BRITEREXComponents.CNote
            Dim swWriter As StreamWriter
            Dim xmlTW As XmlTextWriter = Nothing

            ' Opening a StreamWriter on an existing path truncates it, and File.CreateText makes a
            ' new file, so after Close the file exists and is empty. The writer is closed at once
            ' so it does not hold the file when XmlDocument.Save reopens it.
            If File.Exists(FileName) = True Then
                swWriter = New StreamWriter(FileName)
            Else
                swWriter = File.CreateText(FileName)
            End If
            swWriter.Close()

            Dim oXML = New XmlDocument      'create a new xml document
            Dim xNotes = oXML.CreateNode(XmlNodeType.Element, "Notes", "")      'create the root element named Notes
            Dim xNote As XmlElement = Nothing
            Dim xElement As XmlElement = Nothing
            For Each oNote In oNotes
                xNote = oXML.CreateNode(XmlNodeType.Element, "Note", "")
                xElement = oXML.CreateNode(XmlNodeType.Element, "ID", "")
                xElement.InnerText = oNote.ID
                xNote.AppendChild(xElement)
                xElement = oXML.CreateNode(XmlNodeType.Element, "Category", "")
                ' Category is exported by name, not by ID, so the numeric CategoryID is not in the
                ' XML.
                xElement.InnerText = GetCategoryNameByID(oNote.CategoryID)
                xNote.AppendChild(xElement)
                xElement = oXML.CreateNode(XmlNodeType.Element, "Title", "")
                xElement.InnerText = oNote.Title
                xNote.AppendChild(xElement)
                xElement = oXML.CreateNode(XmlNodeType.Element, "Text", "")
                xElement.InnerText = oNote.Text
                xNote.AppendChild(xElement)
                xElement = oXML.CreateNode(XmlNodeType.Element, "DateLastUpdate", "")
                ' The yyyy-MM-dd pattern keeps only the date part, zero padded: month 3, day 5
                ' gives year-03-05, and the time of day is dropped.
                xElement.InnerText = XmlConvert.ToString(oNote.DateLastUpdate, "yyyy-MM-dd")
                xNote.AppendChild(xElement)

                xNotes.AppendChild(xNote)
                lExportCounter += 1
            Next
            ' The root is attached only after all Note children are added. An empty collection
            ' still yields a document with a single empty Notes element.
            oXML.AppendChild(xNotes)        'attach the root element to the xml document
            ' Set before Save so that Save keeps the whitespace of the tree as built instead of
            ' indenting the output.
            oXML.PreserveWhitespace = True
            oXML.Save(FileName)             'save the xml file
            Return True
        Catch ex As System.Exception
            ExportNotes2XML = False
            Throw New System.Exception("CAMFIO ExportNotes2XML: " & ex.Message)
        Finally
            sStatus = "Successfully exported " & lExportCounter & " items."
            MsgBox(sStatus, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    'Export BRITEREX Alarms to a MDB
    Private Function ExportAlarms2MDB(ByRef oAlarms As IxlaVik.BRITEREXComponents.CAlarms, ByRef FileName As String) As Boolean
        ' Schema of the rebuilt Alarms table. ALA_ID is an IDENTITY auto-number, so the INSERT
        ' below leaves it out and the new table numbers rows from 1 in export order.
        Dim sCreateTable As String = "CREATE TABLE [Alarms]([ALA_ID] int IDENTITY(1,1) NOT NULL,[ALA_FolderID] int NOT NULL,[ALA_CategoryID] int NOT NULL"
        sCreateTable &= ",[ALA_NotificationID] int NOT NULL,[ALA_RecurrenceID] int NOT NULL,[ALA_AttachementID] int NOT NULL,[ALA_Text] text NOT NULL"
        sCreateTable &= ",[ALA_StartDate] datetime NOT NULL,[ALA_ReminderDate] datetime NOT NULL,[ALA_Status] number NOT NULL,[ALA_DateLastUpdate] datetime NOT NULL"
        sCreateTable &= ",[ALA_Reminder] number NOT NULL,[ALA_ColorCodingID] number NOT NULL)"
        ' The destination starts as a copy of the database named by FileSource, so any other
        ' tables it holds are carried into the export; only Alarms is dropped and rebuilt.
        Dim sSourceFileName As String = Me.FileSource
        Dim sDestinationFileName As String = FileName
        Dim oADOCommand As Command = New Command(CAMFADO.ADOMODE.OleDb)
        Dim sStatus As String = ""
        Dim oConn As IxlaVik.BRITEREXComponents.CAMFADO.Connection
        Dim sConnStringMDB As String

        'algos
        Dim lExportCounter As Integer = 0
        Dim lDeletedCounter As Integer = 0
        Try
            'delete and replace the db with an empty db same as source
            Dim swWriter As StreamWriter
            If File.Exists(sDestinationFileName) = True Then
                swWriter = New StreamWriter(sDestinationFileName)
            Else
                swWriter = File.CreateText(sDestinationFileName)
            End If
            swWriter.Close()
            ' Overwrite is True, so the copy replaces the file the previous step emptied or
            ' created. If the source file does not exist, File.Copy throws and nothing is
            ' inserted.
            File.Copy(sSourceFileName, sDestinationFileName, True)

            'build connection
            oConn = New IxlaVik.BRITEREXComponents.CAMFADO.Connection(IxlaVik.BRITEREXComponents.CAMFADO.ADOMODE.OleDb, False)
            sConnStringMDB = ""
            ' The path is wrapped in double quotes (Chr(34)) so a Data Source containing spaces or
            ' semicolons stays one value in the connection string.
            sConnStringMDB = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Chr(34) & sDestinationFileName & Chr(34)

            oConn.InnerConnection.ConnectionString = sConnStringMDB
            oConn.InnerConnection.Open()

            ' The copied database may already hold an Alarms table, so it is dropped first. Any
            ' error here, such as the table not existing, is swallowed and the export carries on
            ' to the CREATE.
            Try
                oADOCommand.CommandText = "Drop table Alarms"
                oADOCommand.Connection = oConn.InnerConnection
                oADOCommand.ExecuteNonQuery()
            Catch ex As Exception
                'table not found
            End Try

            'run the sql statement to build the empty table
            oADOCommand.CommandText = sCreateTable
            ' Connection is set again so the CREATE does not depend on the drop block having
            ' reached its own assignment.
            oADOCommand.Connection = oConn.InnerConnection
            oADOCommand.ExecuteNonQuery()

            'loop thru the file and do the inserts one by one
            Dim oAlarm As IxlaVik.BRITEREXComponents.CAlarm
            For Each oAlarm In oAlarms
                ' OLE DB placeholders are positional, so the twelve Parameters.Add calls must
                ' follow this column list exactly. ALA_Reminder comes before ALA_DateLastUpdate
                ' here, unlike in the CREATE TABLE, and the Add calls follow this INSERT order.
                oADOCommand.CommandText = "INSERT INTO Alarms (ALA_FolderID,ALA_CategoryID,ALA_NotificationID,ALA_RecurrenceID,ALA_AttachementID,ALA_Text,ALA_StartDate,ALA_ReminderDate,ALA_Status,ALA_Reminder,ALA_DateLastUpdate,ALA_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
                ' The same command object is reused for every alarm, so its parameters are cleared
                ' each pass; otherwise twelve more would be added per row.
                oADOCommand.Parameters.Clear()
                oADOCommand.Parameters.Add("FolderID", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.FolderID
                oADOCommand.Parameters.Add("CategoryID", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.CategoryID
                oADOCommand.Parameters.Add("NotificationID", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.NotificationID
                oADOCommand.Parameters.Add("RecurrenceID", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.RecurrenceID
                oADOCommand.Parameters.Add("AttachementID", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.AttachementID
                oADOCommand.Parameters.Add("Text", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oAlarm.Text
                oADOCommand.Parameters.Add("StartDate", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oAlarm.StartDate
                oADOCommand.Parameters.Add("ReminderDate", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oAlarm.ReminderDate
                oADOCommand.Parameters.Add("Status", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexSmallInt)).Value = oAlarm.Status
                oADOCommand.Parameters.Add("Reminder", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.Reminder
                oADOCommand.Parameters.Add("DateLastUpdate", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oAlarm.DateLastUpdate
                oADOCommand.Parameters.Add("ColorCodingID", oADOCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oAlarm.ColorCodingID
                oADOCommand.ExecuteNonQuery()
                lExportCounter += 1
            Next oAlarm

            Return True
        Catch ex As Exception
            ExportAlarms2MDB = False
            Throw New System.Exception("CAMFIO ExportAlarms2MDB: " & ex.Message)
        Finally
            oADOCommand = Nothing
            ' oConn is still Nothing if the failure came before the connection object was built,
            ' so the connection is closed only when it is set.
            If Not oConn Is Nothing Then oConn.InnerConnection.Close()
            sStatus = "Successfully exported " & lExportCounter & " items."
            MsgBox(sStatus, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    ''' <summary>
    ''' Writes alarms as comma-separated values with a header row, using VB file-number I/O rather
    ''' than a StreamWriter. Returns True or throws.
    ''' </summary>
    Private Function ExportAlarms2CSV(ByRef oAlarms As IxlaVik.BRITEREXComponents.CAlarms, ByRef FileName As String) As Boolean
        'algos
        Dim sStatus As String = ""
        Dim lExportCounter As Integer = 0
        Dim lDeletedCounter As Integer = 0

        Try
            'create a new csv file
            Dim oAlarm As IxlaVik.BRITEREXComponents.CAlarm
            Dim swWriter As StreamWriter

            ' Ensures the file exists and is empty before FileOpen takes it over; OpenMode.Output
            ' also overwrites it.
            If File.Exists(FileName) = True Then
                swWriter = New StreamWriter(FileName)
            Else
                swWriter = File.CreateText(FileName)
            End If
            swWriter.Close()

            ' FreeFile returns the next unused VB file number, which ties FileOpen, WriteLine and
            ' FileClose to this file.
            Dim iCsvFile As Short = FreeFile()
            FileOpen(iCsvFile, FileName, OpenMode.Output)
            'output the header
            WriteLine(iCsvFile, "Category", "Text", "StartDate", "Reminder", "DateLastUpdate")

            Dim sStartDate As String
            Dim sDateLastUpdate As String
            For Each oAlarm In oAlarms
                ' Dates are built from Year, Month and Day without zero padding, so month 3, day 5
                ' gives year-3-5, unlike the padded XML form. A zero OLE date is not special-cased
                ' here, unlike in the text export.
                sStartDate = oAlarm.StartDate.Year & "-" & oAlarm.StartDate.Month & "-" & oAlarm.StartDate.Day
                sDateLastUpdate = oAlarm.DateLastUpdate.Year & "-" & oAlarm.DateLastUpdate.Month & "-" & oAlarm.DateLastUpdate.Day
                ' VB WriteLine separates its arguments with commas and wraps string values in
                ' double quotes, and Reminder is passed through CStr as a string, so every field
                ' lands quoted on one line.
                WriteLine(iCsvFile, GetCategoryNameByID(oAlarm.CategoryID), oAlarm.Text, sStartDate, CStr(oAlarm.Reminder), sDateLastUpdate)
                lExportCounter += 1
            Next oAlarm
            FileClose(iCsvFile)
            Return True
        Catch ex As Exception
            ExportAlarms2CSV = False
            Throw New System.Exception("CAMFIO ExportAlarms2CSV: " & ex.Message)
        Finally
            sStatus = "Successfully exported " & lExportCounter & " items."
            MsgBox(sStatus, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    'Export Alarms in BRITEREX 3 to an HTML file
    Private Function ExportAlarms2HTML(ByRef oAlarms As IxlaVik.BRITEREXComponents.CAlarms, ByRef FileName As String) As Boolean
        ' Writes a minimal HTML page with one table row per alarm. The writer stays open across
        ' the loop and is closed in Finally, which also flushes it.
        Dim swWriter As StreamWriter
        Dim sStatus As String = ""
        Dim lExportCounter As Integer = 0
        Dim lDeletedCounter As Integer = 0
        Try
            'create-open the file
            Dim oAlarm As IxlaVik.BRITEREXComponents.CAlarm
            ' Either branch yields a writer on an empty file, because the StreamWriter constructor
            ' overwrites an existing file.
            If File.Exists(FileName) = True Then
                swWriter = New StreamWriter(FileName)
            Else
                swWriter = File.CreateText(FileName)
            End If

            swWriter.WriteLine("<html>")
            swWriter.WriteLine("<head><title>Alarms</title></head>")
            swWriter.WriteLine("<body>Alarms")
            swWriter.WriteLine("<table width=100% border=1>")
            'write the export header
            swWriter.Write("<tr><td>Category</td>")
            swWriter.Write("<td>Text</td>")
            swWriter.Write("<td>Start Date</td>")
            swWriter.Write("<td>Reminder</td>")
            swWriter.Write("<td>Date Last Update</td>")
            swWriter.WriteLine("</tr>")
            For Each oAlarm In oAlarms
                'start row
                swWriter.WriteLine("<tr>")
                'write a row
                With oAlarm
                    ' Category and Text pass through HtmlEncode so characters such as < and & in
                    ' them do not break the table markup.
                    swWriter.Write("<td>" & Net.WebUtility.HtmlEncode(GetCategoryNameByID(.CategoryID)) & "</td>")
                    swWriter.Write("<td>" & Net.WebUtility.HtmlEncode(.Text) & "</td>")
                    ' A date equal to Date.FromOADate(0), the OLE zero date, is treated as unset
                    ' and shown as an empty cell. Any other value is formatted with the VB General
                    ' Date pattern, which follows the current culture.
                    swWriter.Write("<td>" & IIf(.StartDate <> Date.FromOADate(0), Format(.StartDate, "General Date"), "") & "</td>")
                    ' Reminder is written in its default string form, without encoding.
                    swWriter.Write("<td>" & .Reminder & "</td>")
                    swWriter.Write("<td>" & IIf(.DateLastUpdate <> Date.FromOADate(0), Format(.DateLastUpdate, "General Date"), "") & "</td>")
                End With
                swWriter.WriteLine("</tr>")
                lExportCounter += 1
            Next oAlarm
            swWriter.WriteLine("</table>")
            swWriter.WriteLine("</body>")
            swWriter.Write("</html>")
            Return True
        Catch ex As System.Exception
            ExportAlarms2HTML = False
            Throw New System.Exception("CAMFIO ExportAlarms2HTML: " & ex.Message)
        Finally
            ' swWriter is Nothing only if opening the file failed. Otherwise closing here flushes
            ' the buffered HTML, on error too, so the rows written before a failure are saved.
            If Not swWriter Is Nothing Then swWriter.Close()
            sStatus = "Successfully exported " & lExportCounter & " items."
            MsgBox(sStatus, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
        End Try
    End Function

    'Export Alarms in BRITEREX 3 to an text file
    Private Function ExportAlarms2Text(ByRef oAlarms As IxlaVik.BRITEREXComponents.CAlarms, ByRef FileName As String) As Boolean
        ' Writes a tab-separated file: a header line, then one line per alarm with the same five
        ' fields as the CSV and HTML exports.
        Dim swWriter As StreamWriter
        Dim sStatus As String = ""
        Dim lExportCounter As Integer = 0
        Dim lDeletedCounter As Integer = 0
        Try
            'create-open the file
            Dim oAlarm As IxlaVik.BRITEREXComponents.CAlarm
            If File.Exists(FileName) = True Then
                swWriter = New StreamWriter(FileName)
            Else
                swWriter = File.CreateText(FileName)
            End If
            swWriter.WriteLine("Category" & Chr(9) & "Text" & Chr(9) & "StartDate" & Chr(9) & "Reminder" & Chr(9) & "DateLastUpdate")
            Dim sStartDate As String
            Dim sDateLastUpdate As String

            For Each oAlarm In oAlarms
                ' The OLE zero date stands for no date and is written as the placeholder
                ' 0000-00-00. Real dates are unpadded, as in the CSV export.
                If oAlarm.StartDate <> Date.FromOADate(0) Then
                    sStartDate = oAlarm.StartDate.Year & "-" & oAlarm.StartDate.Month & "-" & oAlarm.StartDate.Day
                Else
                    sStartDate = "0000-00-00"
                End If
                If oAlarm.DateLastUpdate <> Date.FromOADate(0) Then
                    sDateLastUpdate = oAlarm.DateLastUpdate.Year & "-" & oAlarm.DateLastUpdate.Month & "-" & oAlarm.DateLastUpdate.Day
                Else
                    sDateLastUpdate = "0000-00-00"
                End If
                With oAlarm
                    ' Fields are joined with Chr(9), and Reminder is concatenated through its
                    ' default string conversion.
                    swWriter.WriteLine(GetCategoryNameByID(.CategoryID) & Chr(9) & .Text & Chr(9) & sStartDate & Chr(9) & _
                                       .Reminder & Chr(9) & sDateLastUpdate)
                End With
                lExportCounter += 1
            Next oAlarm
            Return True
        Catch ex As System.Exception
            ExportAlarms2Text = False
            Throw New System.Exception("CAMFIO ExportAlarms2Text: " & ex.Message)
        Finally
            ' Closing in Finally flushes the lines already written, even if the loop fails part
            ' way.
            If Not swWriter Is Nothing Then swWriter.Close()
            sStatus = "Successfully exported " & lExportCounter & " items."
            MsgBox(sStatus, CType(MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, MsgBoxStyle), "BRITEREX Daily Planner and PIM")
        End Try
    End Function

End Class
