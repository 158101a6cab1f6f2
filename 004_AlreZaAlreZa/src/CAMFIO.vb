' Exports the items of one BRITEREX folder to a file in a chosen format or to Outlook, using a
' session that must already be connected. The constructor stores that session and builds the
' category and tag helpers, and every item collection created later shares the same session.
' ExportFolder2File picks a collection by the folder's item type and loads its items. It then
' hands the collection to the format-specific export method of this class. A failed load only sets
' m_ErrFlag and the export still runs, while exceptions come back out rewrapped with a method-name
' prefix. Option Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports IxlaVik.BRITEREXComponents.CAMFItem
Imports IxlaVik.BRITEREXComponents


Partial Public Class CAMFIO

#Region "Constants and variables"
    ''' <summary>
    ''' Import choices cover only Access and CSV, while ExportFolder2File takes the separate
    ''' EXPORT_FILE_FORMAT enum with six formats.
    ''' </summary>
    Public Enum IMPORTEXPORT_FILE_FORMAT
        IMP_EXP_FORMAT_ACCESS
        IMP_EXP_FORMAT_CSV
    End Enum
    Public Enum IMPORTEXPORT_OUTLOOK_FOLDERS
        IMP_EXP_OUTLOOK_CONTACTS
        IMP_EXP_OUTLOOK_EVENTS
        IMP_EXP_OUTLOOK_TASKS
        IMP_EXP_OUTLOOK_NOTES
    End Enum

    ''' <summary>
    ''' Application.StartupPath has no trailing backslash, so the separator is part of the literal,
    ''' and the path is fixed when the instance is created.
    ''' </summary>
    Public FileSource As String = Application.StartupPath & "\BRITEREXExport.mdb"
    Public ImportedItemsNo As Integer
    Public ErrorsItemsNo As Integer
    Public ImportError As String
    ''' <summary>
    ''' These numbers match Outlook's default-folder identifiers for calendar, contacts, notes and
    ''' tasks, as passed to GetDefaultFolder.
    ''' </summary>
    Private Const olFolderCalendar As Short = 9
    Private Const olFolderContacts As Short = 10
    Private Const olFolderNotes As Short = 12
    Private Const olFolderTasks As Short = 13

    'CDO Message class Constants
    Private Const olAppointmentItem As Short = 1
    ''' <summary>
    ''' Item-class numbers for appointments, contacts, tasks and notes, where 4 is not given a name
    ''' here.
    ''' </summary>
    Private Const olContactItem As Short = 2
    Private Const olTaskItem As Short = 3
    Private Const olNoteItem As Short = 5

    'CDO Message priority constants
    Private Const olImportanceLow As Short = 0
    ''' <summary>
    ''' Importance levels run from 0 for low to 2 for high.
    ''' </summary>
    Private Const olImportanceNormal As Short = 1
    Private Const olImportanceHigh As Short = 2

    'Outlook Task Status Constants
    Private Const olTaskNotStarted As Short = 0
    ''' <summary>
    ''' These values follow Outlook's task-status numbering, from 0 for not started to 4 for
    ''' deferred.
    ''' </summary>
    Private Const olTaskInProgress As Short = 1
    Private Const olTaskComplete As Short = 2
    Private Const olTaskWaiting As Short = 3
    Private Const olTaskDeferred As Short = 4

    ''' <summary>
    ''' ExportFolder2File sets this flag to True when a load fails and never clears it, so after one
    ''' failure it stays set for later calls on the same instance.
    ''' </summary>
    Private m_ErrFlag As Boolean
    ''' <summary>
    ''' The session is kept from construction and handed to every collection and helper this class
    ''' creates.
    ''' </summary>
    Private m_Session As CSession

    Private oCategories As CCategories
    Private oTags As CTags

#End Region

    'Disabled the default New (required - constructor with the session object as
    'parameter must be used to initialize the component
    Public Sub New()
        ' The parameterless constructor always throws, so an instance can only come from the
        ' overload that takes a session.
        Throw New Exception("CAMFIO New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' The connection is checked before any helper is built, so no category or tag objects exist
    ''' for a disconnected user. Because the Catch adds its own prefix, a disconnected session
    ''' yields the message "CAMFIO New: CAMFIO New: User is not connected".
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Dim ErrMsg As String
        Try
            m_Session = oSession
            If Not m_Session.IsUserConnected Then Throw New Exception("CAMFIO New: User is not connected")

            'Initialize additional objects
            oCategories = New CCategories(m_Session)
            oTags = New CTags(m_Session)

        Catch ex As Exception
            ErrMsg = "CAMFIO New: " + ex.Message
            Throw New Exception(ErrMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Result starts False and is only set when an item type and format pair matches, so any
    ''' unmatched pair returns False without an error. FileName is ignored for the Outlook format,
    ''' and Mode is used only there.
    ''' </summary>
    Public Function ExportFolder2File(ByVal BRITEREXFolder As CFolder, ByRef FileName As String, _
                                      ByVal FileFormat As EXPORT_FILE_FORMAT, _
                                      ByVal Mode As IMPORTEXPORT_OUTLOOK_MODE) As Boolean
        'Exports the content of the folder into a file
        Dim oContacts As New CContacts(m_Session)
        Dim oEvents As New CEvents(m_Session)
        Dim oTasks As New CTasks(m_Session)
        Dim oNotes As New CNotes(m_Session)
        Dim oAlarms As New CAlarms(m_Session)
        Dim oFolder As CFolder
        Dim Result As Boolean
        Dim ErrMsg As String, StrMsg As String, sError As String

        Try
            ' A folder whose ItemsType matches none of the five cases skips every branch and
            ' returns False.
            Select Case BRITEREXFolder.ItemsType
                Case CFolder.FolderType.FT_CONTACTS
                    ' A load failure does not stop the export: the selected format is still
                    ' written from whatever the collection holds.
                    If Not oContacts.LoadContacts4Folder(BRITEREXFolder.ID) Then
                        m_ErrFlag = True
                    End If
                    Select Case FileFormat
                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS
                            Result = ExportContacts2MDB(oContacts, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_CSV
                            Result = ExportContacts2CSV(oContacts, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_HTML
                            Result = ExportContacts2HTML(oContacts, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_TEXT
                            Result = ExportContacts2Text(oContacts, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK
                            Result = ExportContacts2Outlook(oContacts, Mode)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_XML
                            Result = ExportContacts2XML(oContacts, FileName)

                    End Select

                Case CFolder.FolderType.FT_EVENTS
                    ' With Options equal to 1 the folder ID is not used at all, and events are
                    ' loaded with an empty criteria string instead.
                    If BRITEREXFolder.Options = 1 Then
                        'If category is selected the current events will be ignored (loaded)
                        If Not oEvents.LoadEventsWithCriteria("") Then m_ErrFlag = True
                    Else
                        If Not oEvents.LoadEvents4Folder(BRITEREXFolder.ID) Then m_ErrFlag = True
                    End If

                    Select Case FileFormat
                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS
                            Result = ExportEvents2MDB(oEvents, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_CSV
                            Result = ExportEvents2CSV(oEvents, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_HTML
                            Result = ExportEvents2HTML(oEvents, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_TEXT
                            Result = ExportEvents2Text(oEvents, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK
                            Result = ExportEvents2Outlook(oEvents, Mode)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_XML
                            Result = ExportEvents2XML(oEvents, FileName)

                    End Select

                Case CFolder.FolderType.FT_TASKS
                    ' Tasks follow the same Options rule as events, with an empty criteria string
                    ' replacing the folder ID.
                    If BRITEREXFolder.Options = 1 Then
                        'If category is selected the current tasks will be ignored (loaded)
                        If Not oTasks.LoadTasksWithCriteria1("") Then m_ErrFlag = True
                    Else
                        If Not oTasks.LoadTasks4Folder1(BRITEREXFolder.ID) Then m_ErrFlag = True
                    End If

                    Select Case FileFormat
                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS
                            Result = ExportTasks2MDB(oTasks, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_CSV
                            Result = ExportTasks2CSV(oTasks, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_HTML
                            Result = ExportTasks2HTML(oTasks, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_TEXT
                            Result = ExportTasks2Text(oTasks, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK
                            Result = ExportTasks2Outlook(oTasks, Mode)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_XML
                            Result = ExportTasks2XML(oTasks, FileName)

                    End Select

                Case CFolder.FolderType.FT_NOTES
                    ' Notes always load by folder ID, because Options is not consulted for them.
                    If Not oNotes.LoadNotes4Folder1(BRITEREXFolder.ID) Then m_ErrFlag = True
                    Select Case FileFormat
                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS
                            Result = ExportNotes2MDB(oNotes, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_CSV
                            Result = ExportNotes2CSV(oNotes, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_HTML
                            Result = ExportNotes2HTML(oNotes, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_TEXT
                            Result = ExportNotes2Text(oNotes, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK
                            Result = ExportNotes2Outlook(oNotes, Mode)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_XML
                            Result = ExportNotes2XML(oNotes, FileName)

                    End Select

                Case CFolder.FolderType.FT_ALARMS
                    ' Alarms also load by folder ID whatever Options holds.
                    If Not oAlarms.LoadAlarms4Folder(BRITEREXFolder.ID) Then m_ErrFlag = True
                    Select Case FileFormat
                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_ACCESS
                            Result = ExportAlarms2MDB(oAlarms, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_CSV
                            Result = ExportAlarms2CSV(oAlarms, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_HTML
                            Result = ExportAlarms2HTML(oAlarms, FileName)

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_TEXT
                            Result = ExportAlarms2Text(oAlarms, FileName)

                        ' There is no Outlook export for alarms, so this pair leaves Result False.
                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_OUTLOOK

                        Case EXPORT_FILE_FORMAT.EXP_FORMAT_XML
                            Result = ExportAlarms2XML(oAlarms, FileName)

                    End Select

            End Select
        Catch ex As Exception
            ' Only the message text is carried into the new exception, so the original exception
            ' type and stack trace do not reach the caller.
            ErrMsg = "CAMFIO ExportFolder2File: " + ex.Message
            Throw New Exception(ErrMsg)
        End Try
        ' True here depends only on the export method's return value, even if m_ErrFlag was set
        ' while loading.
        Return Result
    End Function

End Class
