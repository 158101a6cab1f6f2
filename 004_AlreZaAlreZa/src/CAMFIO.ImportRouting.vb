' Writes an alarm collection to an XML file, turns category, contact and task-status ids into
' display text, and sends an import request to the importer that matches the folder's item type
' and the file format. ExportAlarms2XML builds one Alarm element per alarm and uses
' GetCategoryNameByID to fill in the category name. ImportFile2Folder picks the importer in two
' steps: first by folder type, then by format. Every method here catches a failure and throws a
' new Exception that keeps only the message, prefixed with the class and method name. Option
' Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports IxlaVik.BRITEREXComponents

Partial Public Class CAMFIO

#Region "Private Members"

#End Region

#Region "Private Methods"

#Region "Export"

    ''' <summary>
    ''' Returns True once the document is saved; a failure reaches the caller as an exception, not
    ''' as a False result.
    ''' </summary>
    Private Function ExportAlarms2XML(ByRef oAlarms As CAlarms, ByRef FileName As String) As Boolean
        Dim bRetVal As Boolean
        Dim sMsg As String = ""
        Dim ItemsExported As Integer = 0
        Dim i As Integer = 0
        Dim fileW As StreamWriter
        Dim writer As Xml.XmlTextWriter = Nothing

        Try
            ' Opening a StreamWriter on an existing file empties it, and CreateText creates a new
            ' one. The writer is closed at once, so a bad or unwritable path fails here, before
            ' any XML is built.
            If System.IO.File.Exists(FileName) Then
                fileW = New StreamWriter(FileName)
            Else
                fileW = File.CreateText(FileName)
            End If
            fileW.Close()

            Dim xmlD As New XmlDocument
            ' The root element has no namespace and is attached to the document only after every
            ' alarm has been added.
            Dim xRoot As XmlNode = xmlD.CreateNode(XmlNodeType.Element, "Alarms", "")
            ' Each alarm becomes one Alarm element with six children, always in this order: ID,
            ' Category, Text, StartDate, Reminder, DateLastUpdate. ItemsExported counts the
            ' finished elements.
            For Each oAlarm As CAlarm In oAlarms
                Dim xAlarm As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "Alarm", ""), XmlElement)

                Dim xID As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "ID", ""), XmlElement)
                xID.InnerText = CStr(oAlarm.ID)
                xAlarm.AppendChild(xID)
                xID = Nothing

                Dim xCateg As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "Category", ""), XmlElement)
                ' A negative CategoryID gives an empty Category element, because the lookup
                ' returns "" for it.
                xCateg.InnerText = GetCategoryNameByID(oAlarm.CategoryID)
                xAlarm.AppendChild(xCateg)
                xCateg = Nothing

                Dim xText As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "Text", ""), XmlElement)
                xText.InnerText = oAlarm.Text
                xAlarm.AppendChild(xText)
                xText = Nothing

                Dim xStartDate As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "StartDate", ""), XmlElement)
                ' The "yyyy-MM-dd" format writes only the date, so any time of day on StartDate is
                ' not saved.
                xStartDate.InnerText = XmlConvert.ToString(oAlarm.StartDate, "yyyy-MM-dd")
                xAlarm.AppendChild(xStartDate)
                xStartDate = Nothing

                Dim xReminder As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "Reminder", ""), XmlElement)
                xReminder.InnerText = CStr(oAlarm.Reminder)
                xAlarm.AppendChild(xReminder)
                xReminder = Nothing

                Dim xDateLastUpd As XmlElement = CType(xmlD.CreateNode(XmlNodeType.Element, "DateLastUpdate", ""), XmlElement)
                xDateLastUpd.InnerText = XmlConvert.ToString(oAlarm.DateLastUpdate, "yyyy-MM-dd")
                xAlarm.AppendChild(xDateLastUpd)
                xDateLastUpd = Nothing

                xRoot.AppendChild(xAlarm)

                xAlarm = Nothing
                ItemsExported += 1
            Next

            xmlD.AppendChild(xRoot)
            ' Setting PreserveWhitespace to True makes Save write the document without added
            ' indentation, and the document was built without whitespace nodes, so the file holds
            ' the elements with no line breaks between them.
            xmlD.PreserveWhitespace = True
            xmlD.Save(FileName)
            xRoot = Nothing
            xmlD = Nothing

            bRetVal = True
        Catch ex As Exception
            bRetVal = False
            Throw New Exception("CAMFIO ExportAlarms2XML: " & ex.Message)
        Finally
            ' Finally runs on both success and failure, so this message always appears. If the
            ' third alarm throws, it reports 2 items and the wrapped exception still propagates.
            sMsg = "Successfully exported " & ItemsExported & " items."
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try
        Return bRetVal
    End Function

#End Region

#Region "Fill Supplementary lists functions"

    ''' <summary>
    ''' A negative id returns "" without a lookup. Zero and positive ids are passed to
    ''' oCategories.Load, and a Nothing result also gives "".
    ''' </summary>
    Private Function GetCategoryNameByID(ByVal CategoryID As Integer) As String
        Dim oCategory As New CCategory
        Try
            If CategoryID < 0 Then
                Return ""
            End If
            oCategory = oCategories.Load(CategoryID)
            If Not oCategory Is Nothing Then
                Return oCategory.Name
            Else
                Return ""
            End If
        Catch ex As Exception
            GetCategoryNameByID = ""
            Throw New Exception("CAMFIO GetCategoryNameByID: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only positive ids are looked up, through a new CContacts built on m_Session for each call;
    ''' zero or a negative id returns "". The result is the loaded contact's FullName.
    ''' </summary>
    Private Function GetContactNameByID(ByVal ContactID As Integer) As String
        Dim oContacts As New CContacts(m_Session)
        Dim oContact As New CContact
        Try
            If ContactID > 0 Then
                oContact = oContacts.Load(ContactID)
                Return oContact.FullName
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw New Exception("CAMFIO GetContactNameByID: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' A status of zero or less returns "", unlike the category lookup, which still queries id 0.
    ''' Otherwise the text of the tag from CTags.GetStatusTag is returned, or "" when no tag is
    ''' found.
    ''' </summary>
    Private Function GetTaskStatusDescByID(ByVal TaskStatus As Integer) As String
        Dim oTag As New CTag
        Dim oTags As New CTags(m_Session)
        Try
            If TaskStatus <= 0 Then
                Return ""
            End If
            oTag = oTags.GetStatusTag(TaskStatus)
            If Not oTag Is Nothing Then
                Return oTag.Text
            Else
                Return ""
            End If
        Catch ex As Exception
            GetTaskStatusDescByID = ""
            Throw New Exception("CAMFIO GetTaskStatusDescByID: " & ex.Message)
        End Try
    End Function

#End Region
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' FileName is used only by the MDB, CSV and text importers, and Mode only by the Outlook
    ''' importers. For example, a contacts folder with IMP_CSV calls ImportContactsFromCSV(folder,
    ''' FileName).
    ''' </summary>
    Public Function ImportFile2Folder(ByVal BRITEREXFolder As CFolder, ByRef FileName As String, ByVal FileFormat As IMPORT_FILE_FORMAT, Optional ByVal Mode As IMPORTEXPORT_OUTLOOK_MODE = IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL) As Boolean
        Try
            ' A folder type or format that matches no Case falls through with no import, and the
            ' method still returns True.
            Select Case BRITEREXFolder.ItemsType
                Case CFolder.FolderType.FT_CONTACTS
                    Select Case FileFormat
                        Case IMPORT_FILE_FORMAT.IMP_MDB
                            ImportFile2Folder = ImportContactsFromMDB(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_CSV
                            ImportFile2Folder = ImportContactsFromCSV(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_TEXT
                            ImportFile2Folder = ImportContactsFromText(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_OUTLOOK
                            ImportFile2Folder = ImportContactsFromOutlook(BRITEREXFolder, Mode)
                    End Select

                Case CFolder.FolderType.FT_EVENTS
                    Select Case FileFormat
                        Case IMPORT_FILE_FORMAT.IMP_MDB
                            ImportFile2Folder = ImportEventsFromMDB(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_CSV
                            ImportFile2Folder = ImportEventsFromCSV(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_TEXT
                            ImportFile2Folder = ImportEventsFromText(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_OUTLOOK
                            ImportFile2Folder = ImportEventsFromOutlook(BRITEREXFolder, Mode)
                    End Select

                Case CFolder.FolderType.FT_TASKS
                    Select Case FileFormat
                        Case IMPORT_FILE_FORMAT.IMP_MDB
                            ImportFile2Folder = ImportTasksFromMDB(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_CSV
                            ImportFile2Folder = ImportTasksFromCSV(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_TEXT
                            ImportFile2Folder = ImportTasksFromText(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_OUTLOOK
                            ImportFile2Folder = ImportTasksFromOutlook(BRITEREXFolder, Mode)
                    End Select

                Case CFolder.FolderType.FT_NOTES
                    Select Case FileFormat
                        Case IMPORT_FILE_FORMAT.IMP_MDB
                            ImportFile2Folder = ImportNotesFromMDB(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_CSV
                            ImportFile2Folder = ImportNotesFromCSV(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_TEXT
                            ImportFile2Folder = ImportNotesFromText(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_OUTLOOK
                            ImportFile2Folder = ImportNotesFromOutlook(BRITEREXFolder, Mode)
                    End Select

                Case CFolder.FolderType.FT_ALARMS
                    Select Case FileFormat
                        Case IMPORT_FILE_FORMAT.IMP_MDB
                            ImportFile2Folder = ImportAlarmsFromMDB(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_CSV
                            ImportFile2Folder = ImportAlarmsFromCSV(BRITEREXFolder, FileName)
                        Case IMPORT_FILE_FORMAT.IMP_TEXT
                            ImportFile2Folder = ImportAlarmsFromText(BRITEREXFolder, FileName)
                        ' An alarms folder with the Outlook format calls no importer.
                        Case IMPORT_FILE_FORMAT.IMP_OUTLOOK
                            'Outlook doesn't have alarm/reminder objects
                    End Select

            End Select
            ' This overwrites whatever value the chosen importer assigned, so callers get True
            ' whenever no exception escapes, whatever the importer itself returned.
            ImportFile2Folder = True
        Catch ex As Exception
            ImportFile2Folder = False
            ' Only the message of the caught exception is kept; its type and stack trace are not
            ' carried into the new exception.
            Throw New Exception("CAMFIO ImportFile2Folder: " & ex.Message)
        End Try
    End Function

#End Region

End Class
