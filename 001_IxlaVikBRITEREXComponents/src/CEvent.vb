''' <summary>
''' Holds one calendar event read from a database row whose columns are prefixed EVE_, and tracks
''' whether it has been edited since it was loaded or reset. GetValuesFromRS writes the private
''' fields directly, so loading does not raise the modified flag. Most property setters set
''' m_Modified only when the new value differs from the stored one. ResetFlags clears that flag here
''' and in the owned CRecurrence and CNotification, and IsNew is derived from ID alone.
''' </summary>
Public Class CEvent
    Inherits CAMFItem

    ''' <summary>
    ''' Set by most setters when a value actually changes, and cleared only through IsModified or
    ''' ResetFlags.
    ''' </summary>
    Private m_Modified As Boolean = False
    Private m_New As Boolean = False

    'Local Variables
    Private m_FolderID As Long = 0
    Private m_ContactID As Long = 0
    Private m_CategoryID As Long = 0
    Private m_RecurrenceID As Long = 0
    Private m_NotificationID As Long = 0
    Private m_EventText As String = ""
    Private m_Location As String = ""
    ''' <summary>
    ''' The three dates start at the moment of construction, so a fresh event begins dated today,
    ''' which is what the date setters compare against.
    ''' </summary>
    Private m_StartDate As Date = Now
    Private m_EndDate As Date = Now
    ''' <summary>
    ''' Starts at -1, whereas loading a null EVE_Reminder gives 0.
    ''' </summary>
    Private m_Reminder As Integer = -1
    Private m_DateLastUpdate As Date = Now
    Private m_EType As String = ""
    Private m_LinkID As Integer = 0
    ''' <summary>
    ''' Each event owns its own notification and recurrence objects, and ResetFlags resets them too.
    ''' </summary>
    Private m_Notification As New CNotification
    Private m_Recurrence As New CRecurrence
    Private m_ColorCodingID As Long = -1
    Private m_ScheduleSendingDate As String = ""
    Private m_ScheduleStatus As Integer = 0
    
    ''' <summary>
    ''' Public layout slots with no logic in this class; nothing here reads or writes them.
    ''' </summary>
    Public DisplayCol As Integer
    Public DisplayRow1 As Integer
    Public DisplayRow2 As Integer

    Public Property Recurrence() As CRecurrence
        Get
            Recurrence = m_Recurrence
        End Get
        Set(ByVal Value As CRecurrence)
            m_Recurrence = Value
        End Set
    End Property


    Public Property Notification() As CNotification
        Get
            Notification = m_Notification
        End Get
        Set(ByVal Value As CNotification)
            m_Notification = Value
        End Set
    End Property

    Public Property FolderID() As Integer
        Get
            FolderID = m_FolderID
        End Get
        Set(ByVal Value As Integer)
            m_FolderID = Value
        End Set
    End Property

    Public Property ContactID() As Integer
        Get
            ContactID = m_ContactID
        End Get
        Set(ByVal Value As Integer)
            ' Setters of this form write and flag only on a real change, so assigning the current
            ' value again leaves IsModified as it was.
            If Value <> m_ContactID Then
                m_ContactID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property CategoryID() As Integer
        Get
            CategoryID = m_CategoryID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_CategoryID Then
                m_CategoryID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property NotificationID() As Integer
        Get
            NotificationID = m_NotificationID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_NotificationID Then
                m_NotificationID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property RecurrenceID() As Integer
        Get
            RecurrenceID = m_RecurrenceID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_RecurrenceID Then
                m_RecurrenceID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property EventText() As String
        Get
            EventText = m_EventText
        End Get
        Set(ByVal Value As String)
            If Value <> m_EventText Then
                m_EventText = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Location() As String
        Get
            Location = m_Location
        End Get
        Set(ByVal Value As String)
            If Value <> m_Location Then
                m_Location = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            StartDate = m_StartDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_StartDate Then
                ' A changed value marks the event modified unless the event is unsaved (ID 0) and
                ' the new value falls on today's date; the value is stored either way. For
                ' example, on a new event created today, setting 09:00 today leaves IsModified
                ' False, while setting 09:00 tomorrow sets it. Dates are compared as
                ' culture-formatted short date strings.
                If Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0 Then
                    'Don't set modified if startdate does not contain date portion
                Else
                    m_Modified = True
                End If
            End If
            m_StartDate = Value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            EndDate = m_EndDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_EndDate Then
                ' Same rule as StartDate: an unsaved event given another time on today's date
                ' stays unmodified.
                If Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0 Then
                    'Don't set modified if startdate does not contain date portion
                Else
                    m_Modified = True
                End If
            End If
            m_EndDate = Value
        End Set
    End Property

    Public Property Reminder() As Integer
        Get
            Reminder = m_Reminder
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Reminder Then
                m_Reminder = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property DateLastUpdate() As Date
        Get
            DateLastUpdate = m_DateLastUpdate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_DateLastUpdate Then
                ' Follows the StartDate rule, so stamping an unsaved event with any time today
                ' does not mark it modified.
                If Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0 Then
                    'Don't set modified if startdate does not contain date portion
                Else
                    m_Modified = True
                End If
            End If
            m_DateLastUpdate = Value
        End Set
    End Property

    Public Property EType() As String
        Get
            EType = m_EType
        End Get
        Set(ByVal Value As String)
            If Value <> m_EType Then
                m_EType = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property LinkID() As Integer
        Get
            LinkID = m_LinkID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_LinkID Then
                m_LinkID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ColorCodingID() As Long
        Get
            ColorCodingID = m_ColorCodingID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_ColorCodingID Then
                m_ColorCodingID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleSendingDate() As String
        Get
            ScheduleSendingDate = m_ScheduleSendingDate
        End Get
        Set(ByVal Value As String)
            If Value <> m_ScheduleSendingDate Then
                m_ScheduleSendingDate = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleStatus() As Long
        Get
            ScheduleStatus = m_ScheduleStatus
        End Get
        Set(ByVal Value As Long)
            If Value <> m_ScheduleStatus Then
                m_ScheduleStatus = Value
                m_Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writable so callers can clear or force the flag without touching any field.
    ''' </summary>
    Public Property IsModified() As Boolean
        Get
            IsModified = m_Modified
        End Get
        Set(ByVal Value As Boolean)
            m_Modified = Value
        End Set
    End Property

    ''' <summary>
    ''' Depends only on ID being 0, not on the m_New field.
    ''' </summary>
    Public ReadOnly Property IsNew() As Boolean
        Get
            If Me.ID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clears the change flags here and cascades to the owned recurrence and notification, so later
    ''' edits to any of them start from a clean state.
    ''' </summary>
    Public Sub ResetFlags()
        m_Modified = False
        m_New = False
        m_Recurrence.ResetFlags()
        m_Notification.ResetFlags()
    End Sub

    ''' <summary>
    ''' EVE_ID is read outside the inner handlers, so a missing or unreadable ID aborts the load
    ''' with a wrapped exception. Every other column has its own Try, so one missing or
    ''' unconvertible column leaves that field at its previous value and the rest still load.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef oReader As Object)
        Try
            With oReader
                Me.ID = .Item("EVE_ID")
                Try
                    ' The second NVL argument is the fallback for a null column; the ID columns
                    ' fall back to 0.
                    Me.m_FolderID = NVL(.Item("EVE_FolderID"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_CategoryID = NVL(.Item("EVE_CategoryID"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_NotificationID = NVL(.Item("EVE_NotificationID"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_RecurrenceID = NVL(.Item("EVE_RecurrenceID"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_ContactID = NVL(.Item("EVE_ContactID"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_EventText = NVL(.Item("EVE_Text"), "")
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_Location = NVL(.Item("EVE_Location"), "")
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    ' A null date falls back to Date.FromOADate(0), which is 30 December 1899,
                    ' rather than the constructor's Now.
                    Me.m_StartDate = NVL(.Item("EVE_StartDate"), Date.FromOADate(0))
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_EndDate = NVL(.Item("EVE_EndDate"), Date.FromOADate(0))
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_Reminder = NVL(.Item("EVE_Reminder"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    Me.m_DateLastUpdate = NVL(.Item("EVE_DateLastUpdate"), Date.FromOADate(0))
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    ' A null type falls back to "E", which IsAllDayEvent does not treat as
                    ' all-day.
                    Me.m_EType = NVL(.Item("EVE_Type"), "E")
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    ' A null link falls back to -1, not the field's initial 0.
                    Me.m_LinkID = NVL(.Item("EVE_LinkID"), -1)
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    ' No NVL here: a null value fails the conversion to Long, and the Catch keeps
                    ' the prior value, -1 unless it was set earlier.
                    Me.m_ColorCodingID = .Item("EVE_ColorCodingID")
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    m_ScheduleSendingDate = NVL(.Item("EVE_ScheduleSendingDate"), "")
                Catch excp As Exception
                    'Not a vital field
                End Try
                Try
                    m_ScheduleStatus = NVL(.Item("EVE_ScheduleStatus"), 0)
                Catch excp As Exception
                    'Not a vital field
                End Try
            End With
        Catch excp As Exception
            Throw New Exception("CEvent GetValuesFromRS: " & excp.Message)
        End Try

    End Sub


    Public Function IsAllDayEvent() As Boolean
        Try
            ' True when start and end fall on different calendar days or the type code is A, B or
            ' H; times of day are ignored. For example, 10:00 to 11:00 on one day with type "E"
            ' gives False, while 23:00 to 01:00 the next day gives True.
            If StartDate.Date <> EndDate.Date Or EType = "A" Or EType = "B" Or EType = "H" Then
                IsAllDayEvent = True
            Else
                IsAllDayEvent = False
            End If
        Catch excp As Exception
            Throw New Exception("CEvent IsAllDayEvent: " & excp.Message)
        End Try
    End Function

End Class
