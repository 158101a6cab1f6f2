''' <summary>
''' Holds one phone-call log entry for a contact: its inherited ID, dates, subject, notes, number
''' and call direction. Each setter raises the modified flag only when the new value differs, so
''' IsModified reports real changes. GetValuesFromRS fills the fields from a reader's PL_ columns
''' and then clears the flags, so a freshly loaded entry reads as unmodified. IsNew is derived from
''' ID, and the rights properties test bits of m_Rights.
''' </summary>
Public Class CPhoneLog
    Inherits BRITEREXComponents.CAMFItem


    Private m_Modified As Boolean = False
    Private m_New As Boolean = False
    ''' <summary>
    ''' Bit mask read by IsAdministrator, IsDataEditor and IsDataViewer.
    ''' </summary>
    Private m_Rights As Integer = 4


    Private m_ContactID As Integer
    ''' <summary>
    ''' Both dates start at construction time until they are set or loaded.
    ''' </summary>
    Private m_RecordDate As DateTime = Now
    Private m_Subject As String = ""
    Private m_Notes As String = ""
    Private m_PhoneNumber As String = ""
    Private m_DateLastUpdate As DateTime = Now
    Private m_Direction As CallDirection = CallDirection.DIR_INCOMING

    ' identifies the Incoming/Outgoing direction of the call
    Public Enum CallDirection
        DIR_INCOMING = 0
        DIR_OUTGOING
    End Enum


    Public Property ContactID() As Integer
        Get
            Return m_ContactID
        End Get
        Set(ByVal Value As Integer)
            ' Assigning the current value again leaves m_Modified untouched.
            If Value <> m_ContactID Then
                m_ContactID = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property RecordDate() As Date
        Get
            Return m_RecordDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_RecordDate Then
                m_RecordDate = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property Subject() As String
        Get
            Return m_Subject
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing as equal to "", so assigning Nothing over ""
            ' counts as no change and the field keeps "".
            If Value <> m_Subject Then
                m_Subject = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property Notes() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal Value As String)
            If Value <> m_Notes Then
                m_Notes = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property PhoneNumber() As String
        Get
            Return m_PhoneNumber
        End Get
        Set(ByVal Value As String)
            If Value <> m_PhoneNumber Then
                m_PhoneNumber = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property DateLastUpdate() As Date
        Get
            Return m_DateLastUpdate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_DateLastUpdate Then
                m_DateLastUpdate = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property Direction() As CallDirection
        Get
            Return m_Direction
        End Get
        Set(ByVal Value As CallDirection)
            If Value <> m_Direction Then
                m_Direction = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public ReadOnly Property IsNew() As Boolean
        Get
            ' A zero ID counts as new; m_New plays no part here.
            Return (ID = 0)
        End Get
    End Property


    Public ReadOnly Property IsModified() As Boolean
        Get
            Return m_Modified
        End Get
    End Property


    Public ReadOnly Property IsAdministrator() As Boolean
        Get
            ' True when the administrator bit is set, whatever the other bits hold.
            Return (m_Rights And USR_RIGHTS_ADMINISTRATOR) <> 0
        End Get
    End Property


    Public ReadOnly Property IsDataEditor() As Boolean
        Get
            Return (m_Rights And USR_RIGHTS_DATAEDIT) <> 0
        End Get
    End Property


    Public ReadOnly Property IsDataViewer() As Boolean
        Get
            Return (m_Rights And USR_RIGHTS_DATAVIEW) <> 0
        End Get
    End Property


    Public Sub ResetFlags()
        m_Modified = False
        m_New = False
    End Sub


    Public Sub GetValuesFromRS(ByRef oReader As Object)
        Try

            With oReader

                ' Fields are written directly rather than through the properties, so loading never
                ' raises m_Modified. A DBNull column makes its conversion throw, which ends up in
                ' the Catch.
                ID = CLng(.Item("PL_ID"))
                m_ContactID = CInt(.Item("PL_ContactID"))
                m_DateLastUpdate = CDate(.Item("PL_DateLastUpdate"))
                m_Subject = CStr(.Item("PL_Subject"))
                m_PhoneNumber = CStr(.Item("PL_PhoneNumber"))
                m_Notes = CStr(.Item("PL_Notes"))
                m_RecordDate = CDate(.Item("PL_RecordDate"))
                ' Converted implicitly to CallDirection, so 0 gives DIR_INCOMING and 1 gives
                ' DIR_OUTGOING.
                m_Direction = .Item("PL_Direction")

            End With

            ' Reached only when every column loaded. On failure the flags keep their earlier
            ' values, while fields already read stay overwritten.
            m_New = False
            m_Modified = False

        Catch ex As Exception
            ' The new exception carries the original message prefixed with the class and method,
            ' but not the original exception type.
            Throw New Exception("CPhoneLog GetValuesFromRS: " & ex.Message)
        End Try
    End Sub


End Class
