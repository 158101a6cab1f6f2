' Exports planner data in three ways: events into the default calendar folder of the Outlook MAPI
' namespace, events into an XML file, and tasks into a Jet database built from a copy of the file
' in FileSource. Each routine walks its collection once and counts what it handles. On any error
' it throws a new exception whose message is prefixed with the class and routine name. Each
' Finally block shows the count in a message box, so the box appears whether the export finished
' or stopped part-way. Option Compare Text makes the subject matching below case-insensitive.
Option Compare Text

Imports IxlaVik.BRITEREXComponents
Imports System.Xml

Partial Public Class CAMFIO

#Region "Private Management Functions"

    ''' <summary>
    ''' Writes each event into the default calendar, with Mode deciding how existing appointments
    ''' are treated; returns True when every event was processed and otherwise throws.
    ''' </summary>
    Private Function ExportEvents2Outlook(ByRef oEvents As IxlaVik.BRITEREXComponents.CEvents, ByVal Mode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        Dim IsFound As Boolean
        Dim oOutlookApp As Outlook.Application
        Dim oOutlookNameSpace As Outlook.NameSpace
        Dim oOutlookDefaultFolder As Outlook.MAPIFolder
        Dim olAppointment As Outlook.AppointmentItem
        Dim olAppointmentItems As Outlook.Items
        Dim oEvent As IxlaVik.BRITEREXComponents.CEvent

        Dim x As Long
        Dim y As Long

        Dim ExportMessage As String = ""
        Dim ExportCount As Integer = 0
        Dim DoneFlag As Integer = 0

        Try
            ' The Finally block only drops these automation references by setting them to Nothing;
            ' it does not quit Outlook.
            oOutlookApp = New Outlook.ApplicationClass
            oOutlookNameSpace = oOutlookApp.GetNamespace("MAPI")
            oOutlookDefaultFolder = oOutlookNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
            ' The calendar's Items collection is fetched once and reused for every event's subject
            ' search.
            olAppointmentItems = oOutlookDefaultFolder.Items
            For Each oEvent In oEvents
                With oEvent
                    Select Case Mode
                        ' IEOM_ADDALL never searches, so every event becomes a new appointment and
                        ' running it twice duplicates every entry.
                        Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_ADDALL
                            olAppointment = oOutlookApp.CreateItem(Outlook.OlItemType.olAppointmentItem)
                            With oEvent
                                olAppointment.Start = IIf(.StartDate <> DateTime.FromOADate(0), .StartDate, DateTime.FromOADate(0))
                                olAppointment.End = IIf(.EndDate <> DateTime.FromOADate(0), .EndDate, DateTime.FromOADate(0))
                                ' A reminder is switched on only for a positive Reminder, which is
                                ' used as minutes; for example Reminder = 15 fires 15 minutes
                                ' before Start, while 0 or a negative value leaves the reminder
                                ' off and the minutes untouched.
                                olAppointment.ReminderSet = If(.Reminder > 0, True, False)
                                If olAppointment.ReminderSet Then
                                    olAppointment.ReminderMinutesBeforeStart = .Reminder
                                End If
                                olAppointment.Subject = .EventText
                                olAppointment.Location = .Location
                            End With
                            olAppointment.Save()

                        ' IEOM_AMFOVEROUTLOOK overwrites the fields of the first appointment whose
                        ' subject equals the event text, ignoring case; if none matches, it
                        ' creates a new one and fills it the same way.
                        Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_AMFOVEROUTLOOK
                            IsFound = False
                            ' Outlook collections are 1-based, hence 1 To Count; the scan is
                            ' linear, so the export costs about events × appointments comparisons.
                            For x = 1 To olAppointmentItems.Count
                                olAppointment = CType(olAppointmentItems.Item(x), Outlook.AppointmentItem)
                                If olAppointment.Subject = oEvent.EventText Then
                                    IsFound = True
                                    Exit For
                                End If
                            Next
                            If IsFound = False Then
                                ' When nothing matched, olAppointment still holds the last item
                                ' examined, so it must be replaced by a new item before the fields
                                ' are written.
                                olAppointment = oOutlookApp.CreateItem(Outlook.OlItemType.olAppointmentItem)
                            End If
                            With oEvent
                                olAppointment.Start = IIf(.StartDate <> DateTime.FromOADate(0), .StartDate, DateTime.FromOADate(0))
                                olAppointment.End = IIf(.EndDate <> DateTime.FromOADate(0), .EndDate, DateTime.FromOADate(0))
                                olAppointment.ReminderSet = If(.Reminder > 0, True, False)
                                If olAppointment.ReminderSet Then
                                    olAppointment.ReminderMinutesBeforeStart = .Reminder
                                End If
                                olAppointment.Subject = .EventText
                                olAppointment.Location = .Location
                            End With
                            olAppointment.Save()

                        ' Under IEOM_OUTLOOKOVERAMF an existing appointment with a matching
                        ' subject wins and keeps its fields; only events without a match are
                        ' added.
                        Case IMPORTEXPORT_OUTLOOK_MODE.IEOM_OUTLOOKOVERAMF
                            IsFound = False
                            For y = 1 To olAppointmentItems.Count
                                olAppointment = CType(olAppointmentItems.Item(y), Outlook.AppointmentItem)
                                If olAppointment.Subject = oEvent.EventText Then
                                    IsFound = True
                                    Exit For
                                End If
                            Next
                            If IsFound = False Then
                                olAppointment = oOutlookApp.CreateItem(Outlook.OlItemType.olAppointmentItem)
                                With oEvent
                                    olAppointment.Start = IIf(.StartDate <> DateTime.FromOADate(0), .StartDate, DateTime.FromOADate(0))
                                    olAppointment.End = IIf(.EndDate <> DateTime.FromOADate(0), .EndDate, DateTime.FromOADate(0))
                                    olAppointment.ReminderSet = If(.Reminder > 0, True, False)
                                    If olAppointment.ReminderSet Then
                                        olAppointment.ReminderMinutesBeforeStart = .Reminder
                                    End If
                                    olAppointment.Subject = .EventText
                                    olAppointment.Location = .Location
                                End With
                                olAppointment.Save()
                            End If

                    End Select
                End With
                olAppointment.Save()
                ' Counted once per event in every mode, including events that matched and were
                ' left unchanged.
                ExportCount += 1
            Next
            Return True
        Catch Ex As Exception
            ExportEvents2Outlook = False
            ' Only the original message survives, with the routine name prefixed; the original
            ' exception's type and stack trace are not carried over.
            Throw New Exception("CAMFIO ExportEvents2Outlook: " & Ex.Message)
        Finally
            olAppointmentItems = Nothing
            oOutlookDefaultFolder = Nothing
            oOutlookNameSpace = Nothing
            oOutlookApp = Nothing
            ' Runs on both success and failure, so after an error the count shows how many events
            ' were handled before it.
            ExportMessage = "Successfully exported " & ExportCount & " items."
            MsgBox(ExportMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

        End Try

    End Function

    ''' <summary>
    ''' Serialises each event into an Events/Event XML tree and saves it to FileName, replacing any
    ''' existing content; returns True or throws.
    ''' </summary>
    Private Function ExportEvents2XML(ByRef oEvents As IxlaVik.BRITEREXComponents.CEvents, _
                            ByRef FileName As String) As Boolean
        Dim ExportMessage As String = ""
        Dim ExportCount As Integer = 0
        Dim DoneFlag As Integer = 0
        Dim swFile As IO.StreamWriter
        Dim xmlD As XmlDocument
        Dim xmlN As XmlNode
        Dim xmlRecord As XmlElement
        Dim xmlElement As XmlElement
        Dim oEvent As IxlaVik.BRITEREXComponents.CEvent
        Dim xmlT As XmlTextWriter = Nothing

        Try
            ' Both branches create or empty the file and close it at once, so an unwritable path
            ' fails here before any XML is built; Save later overwrites the file anyway.
            If Not IO.File.Exists(FileName) Then
                swFile = New IO.StreamWriter(FileName)
            Else
                swFile = IO.File.CreateText(FileName)
            End If
            swFile.Close()
            xmlD = New XmlDocument
            ' The root is built detached and appended only after the loop, so the document has
            ' exactly one root; an empty collection saves just an empty Events element.
            xmlN = xmlD.CreateNode(XmlNodeType.Element, "Events", "")
            For Each oEvent In oEvents
                xmlRecord = xmlD.CreateNode(XmlNodeType.Element, "Event", "")

                ' Each field becomes a child element in a fixed order; values become text by
                ' implicit conversion, so dates and numbers follow the current culture's format
                ' and a reader must parse them the same way.
                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "ID", "")
                xmlElement.InnerText = oEvent.ID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "FolderID", "")
                xmlElement.InnerText = oEvent.FolderID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "FolderID", "")
                xmlElement.InnerText = oEvent.FolderID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "ContactID", "")
                xmlElement.InnerText = oEvent.ContactID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "CategoryID", "")
                xmlElement.InnerText = oEvent.CategoryID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "NotificationID", "")
                xmlElement.InnerText = oEvent.NotificationID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "RecurrenceID", "")
                xmlElement.InnerText = oEvent.RecurrenceID
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "EventText", "")
                xmlElement.InnerText = oEvent.EventText
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "Location", "")
                xmlElement.InnerText = oEvent.Location
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "StartDate", "")
                xmlElement.InnerText = oEvent.StartDate
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "EndDate", "")
                xmlElement.InnerText = oEvent.EndDate
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "Reminder", "")
                xmlElement.InnerText = oEvent.Reminder
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "DateLastUpdate", "")
                xmlElement.InnerText = oEvent.DateLastUpdate
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "EType", "")
                xmlElement.InnerText = oEvent.EType
                xmlRecord.AppendChild(xmlElement)

                xmlElement = xmlD.CreateNode(XmlNodeType.Element, "LinkID", "")
                xmlElement.InnerText = oEvent.LinkID
                xmlRecord.AppendChild(xmlElement)

                xmlN.AppendChild(xmlRecord)
                ExportCount += 1
            Next
            xmlD.AppendChild(xmlN)
            ' With PreserveWhitespace set, Save adds no indentation, so the elements are written
            ' without line breaks between them.
            xmlD.PreserveWhitespace = True
            xmlD.Save(FileName)
            Return True
        Catch Ex As Exception
            ExportEvents2XML = False
            Throw New Exception("CAMFIO ExportEvents2XML: " & Ex.Message)
        Finally
            ExportMessage = "Successfully exported " & ExportCount & " items."
            MsgBox(ExportMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
        End Try

    End Function

    ''' <summary>
    ''' Writes tasks into a fresh copy of the database named by FileSource, saved as FileName, and
    ''' replaces its Tasks table with one row per task; returns True or throws.
    ''' </summary>
    Private Function ExportTasks2MDB(ByRef oTasks As IxlaVik.BRITEREXComponents.CTasks, ByRef FileName As String) As Boolean

        ' TSK_ID is an identity column starting at 1, so exported rows get new IDs 1, 2, 3… in
        ' collection order rather than the tasks' own IDs.
        Dim cSQLCreate As String = "CREATE TABLE [Tasks]([TSK_ID] int IDENTITY(1,1) NOT NULL,[TSK_FolderID] int NOT NULL,[TSK_RecurrenceID] int NOT NULL"
        cSQLCreate &= ",[TSK_NotificationID] int NOT NULL,[TSK_CategoryID] int NOT NULL,[TSK_Priority] text NOT NULL,[TSK_StatusID] number NOT NULL"
        cSQLCreate &= ",[TSK_Name] memo NOT NULL,[TSK_Description] memo NOT NULL,[TSK_DueDate] datetime NOT NULL,[TSK_StartDate] datetime NOT NULL"
        cSQLCreate &= ",[TSK_AssignedTo] text NOT NULL,[TSK_Completed] number NOT NULL,[TSK_DateCompleted] datetime NOT NULL,[TSK_DateLastUpdate] datetime NOT NULL"
        cSQLCreate &= ",[TSK_ColorCodingID] number NOT NULL)"
        Dim cSource As String = FileSource
        Dim cDestination As String = FileName

        ' The command and the connection below both use OleDb mode, so the command can run on the
        ' connection's inner connection.
        Dim moCmd As IxlaVik.BRITEREXComponents.CAMFADO.Command = New CAMFADO.Command(CAMFADO.ADOMODE.OleDb)
        Dim oTask As IxlaVik.BRITEREXComponents.CTask
        Dim moCn As IxlaVik.BRITEREXComponents.CAMFADO.Connection
        Dim ExportedItemsSuccess As String = ""
        Dim ExportCount As Integer = 0
        Dim DoneFlag As Integer = 0
        Dim swFile As IO.StreamWriter

        Try
            ' Either branch leaves an empty destination file; File.Copy with overwrite then
            ' replaces it with the whole source database, so any earlier content at FileName is
            ' lost.
            If IO.File.Exists(cDestination) Then
                swFile = New IO.StreamWriter(cDestination)
            Else
                swFile = IO.File.CreateText(cDestination)
            End If
            swFile.Close()
            Call IO.File.Copy(cSource, cDestination, True)
            moCn = New CAMFADO.Connection(CAMFADO.ADOMODE.OleDb, False)
            Dim cConnect As String = ""
            ' The path is wrapped in double quotes so folder names containing spaces stay one
            ' value in the connection string.
            cConnect = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Chr(34) & cDestination & Chr(34)
            moCn.InnerConnection.ConnectionString = cConnect
            moCn.InnerConnection.Open()
            Try
                ' Dropping first discards any Tasks rows the copied source held; if the drop fails
                ' while the table is still present, CREATE TABLE below fails in turn.
                moCmd.CommandText = "Drop table Tasks"
                moCmd.Connection = moCn.InnerConnection
                moCmd.ExecuteNonQuery()
            Catch ex As Exception
                'Do nothing. Table doesn't exist.
            End Try
            moCmd.CommandText = cSQLCreate
            moCmd.Connection = moCn.InnerConnection
            moCmd.ExecuteNonQuery()
            For Each oTask In oTasks
                ' Under OleDb the ? placeholders are positional, so the parameters below must be
                ' added in exactly the column order of this statement; the names passed to Add do
                ' not bind them.
                moCmd.CommandText = "INSERT INTO Tasks (TSK_FolderID,TSK_RecurrenceID,TSK_NotificationID,TSK_CategoryID,TSK_Priority,TSK_StatusID,TSK_Name,TSK_Description,TSK_DueDate,TSK_StartDate,TSK_AssignedTo,TSK_Completed,TSK_DateCompleted,TSK_DateLastUpdate,TSK_ColorCodingID) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                ' Clearing on every row keeps the command at 15 parameters; without it each row
                ' would append another 15.
                moCmd.Parameters.Clear()
                moCmd.Parameters.Add("FolderID", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.FolderID
                moCmd.Parameters.Add("RecurrenceID", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.RecurrenceID
                moCmd.Parameters.Add("NotificationID", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.NotificationID
                moCmd.Parameters.Add("CategoryID", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.CategoryID
                moCmd.Parameters.Add("Priority", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value() = oTask.Priority
                moCmd.Parameters.Add("StatusID", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.StatusID
                moCmd.Parameters.Add("Name", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value() = oTask.Name
                moCmd.Parameters.Add("Description", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value() = oTask.Description
                moCmd.Parameters.Add("DueDate", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value() = oTask.DueDate
                moCmd.Parameters.Add("StartDate", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value() = oTask.StartDate
                moCmd.Parameters.Add("AssignedTo", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value() = oTask.AssignedTo
                moCmd.Parameters.Add("Completed", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.Completed
                moCmd.Parameters.Add("DateCompleted", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value() = oTask.DateCompleted
                moCmd.Parameters.Add("DateLastUpdate", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value() = oTask.DateLastUpdate
                moCmd.Parameters.Add("ColorCodingID", moCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value() = oTask.ColorCodingID
                Call moCmd.ExecuteNonQuery()
                ExportCount += 1
            Next
            Return True

        Catch ex As Exception
            ExportTasks2MDB = False
            Throw New Exception("CAMFIO ExportTasks2MDB: " & ex.Message)
        Finally
            moCmd = Nothing
            ' moCn is still Nothing if the failure came before the connection was created, hence
            ' the check.
            If Not moCn Is Nothing Then moCn.InnerConnection.Close()
            ExportedItemsSuccess = "Successfully exported " & ExportCount & " items."
            MsgBox(ExportedItemsSuccess, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")

        End Try

    End Function

#End Region

End Class
