''' <summary>
''' Holds one notification record (subject, message, recipient addresses, sending date, status and
''' type) and tracks whether it has unsaved edits. Values arrive either one at a time through the
''' property setters, which raise the modified flag, or all at once from a data reader row, which
''' leaves the record unmodified. Whether the record is new depends only on its inherited ID, and
''' IsEmpty judges it by its text fields alone.
''' </summary>
Public Class CNotification
    Inherits CAMFItem

    Public Enum NotificationType
        NT_EMPTY
        NT_EVENTS
        NT_TASKS
        NT_ALARMS
    End Enum

    Public Enum NotificationStatus
        NS_NOTSENT
        NS_SENTOK
        NS_ERRORS
        NS_INACTIVE
    End Enum

    Private m_Session As CSession
    ''' <summary>
    ''' Set by a setter only when the incoming value differs from the stored one, so assigning the
    ''' same value leaves it False; cleared by ResetFlags and after a successful load from a reader.
    ''' </summary>
    Private m_Modified As Boolean = False
    Private m_New As Boolean = False

    'Fields related to the entity
    Private m_Subject As String = ""
    Private m_Message As String = ""
    Private m_Email As String = ""
    Private m_CC As String = ""
    Private m_BCC As String = ""
    ''' <summary>
    ''' Defaults to the moment the object is constructed, not to an empty date.
    ''' </summary>
    Private m_SendingDate As Date = Now()
    Private m_Status As NotificationStatus
    Private m_Type As NotificationType


    Public Property Subject() As String
        Get
            Subject = m_Subject
        End Get
        Set(ByVal Value As String)
            If Value <> m_Subject Then
                m_Subject = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Message() As String
        Get
            Message = m_Message
        End Get
        Set(ByVal Value As String)
            If Value <> m_Message Then
                m_Message = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Email() As String
        Get
            Email = m_Email
        End Get
        Set(ByVal Value As String)
            If Value <> m_Email Then
                m_Email = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property CC() As String
        Get
            CC = m_CC
        End Get
        Set(ByVal Value As String)
            If Value <> m_CC Then
                m_CC = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property BCC() As String
        Get
            BCC = m_BCC
        End Get
        Set(ByVal Value As String)
            If Value <> m_BCC Then
                m_BCC = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property SendingDate() As Date
        Get
            Return m_SendingDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_SendingDate Then
                m_SendingDate = Value
                m_Modified = True
            End If
        End Set
    End Property


    Public Property Status() As NotificationStatus
        Get
            Status = m_Status
        End Get
        Set(ByVal Value As NotificationStatus)
            If Value <> m_Status Then
                m_Status = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property NType() As NotificationType
        Get
            NType = m_Type
        End Get
        Set(ByVal Value As NotificationType)
            ' Unlike the other setters, this one never raises the modified flag, so changing only
            ' the type leaves IsModified False.
            m_Type = Value
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            ' An ID of 0 counts as new; any other value, including negatives, does not.
            If Me.ID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsModified() As Boolean
        Get
            IsModified = m_Modified
        End Get
    End Property

    Public Sub ResetFlags()
        m_Modified = False
        m_New = False
    End Sub

    ''' <summary>
    ''' Reads each column by name through late-bound Item calls and writes the fields directly,
    ''' bypassing the setters, so loading never marks the record modified. A missing column or a
    ''' value that cannot convert to the field's type ends the load.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef oReader As Object)

        Try
            With oReader
                Me.ID = .Item("NTF_ID")
                m_Subject = .Item("NTF_Subject")
                m_Message = .Item("NTF_Message")
                m_Email = .Item("NTF_Email")
                m_CC = .Item("NTF_CC")
                m_BCC = .Item("NTF_BCC")
                m_Type = .Item("NTF_Type")
                m_Status = .Item("NTF_Status")
                m_SendingDate = .Item("NTF_SendingDate")
            End With

            ' Reached only after every column was read; if a read fails, the fields assigned
            ' before it keep their new values and the flags are left as they were.
            m_New = False
            m_Modified = False
        Catch e As Exception
            ' Only the original message is kept, prefixed with the class and method names.
            Throw New Exception("CNotification GetValuesFromRS: " & e.Message)
        End Try
    End Sub

    Public Function IsEmpty() As Boolean
        Try
            IsEmpty = False
            ' Date, status and type are not checked; for example, with Subject, Message, CC and
            ' BCC empty but Email set to "x", the result is False.
            If m_Subject = "" And m_Message = "" And m_Email = "" And m_CC = "" And m_BCC = "" Then
                IsEmpty = True
            End If
        Catch e As Exception
            Throw New Exception("CNotification IsEmpty: " & e.Message)
        End Try
    End Function

End Class
