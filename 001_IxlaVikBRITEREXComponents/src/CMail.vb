' Holds one mail message as a set of change-tracked fields, filled from a database row whose
' columns are named MSG_*. Each property setter writes its backing field and raises m_Modified
' only when the new value differs from the stored one. GetValuesFromRS writes the fields directly,
' bypassing the setters, and then clears the flags, so a freshly loaded object reports IsModified
' = False. IsNew depends only on the inherited ID, and the HTML body is exposed two ways: Message
' adds a target attribute to links, and GetPlainText strips tags.
Imports System.Text.RegularExpressions
Imports System.Text
Public Class CMail
	Inherits CAMFItem

    ''' <summary>
    ''' Change flag shared by every tracked setter. It is cleared by ResetFlags and GetValuesFromRS,
    ''' and callers can read or assign it through IsModified.
    ''' </summary>
    Private m_Modified As Boolean
    ''' <summary>
    ''' Cleared together with m_Modified in ResetFlags and GetValuesFromRS; IsNew does not read it.
    ''' </summary>
    Private m_New As Boolean

    Private m_FolderID As Long = 0
    Private m_Subject As String = ""
    ''' <summary>
    ''' Starts as a single space, unlike the other string fields, which start empty.
    ''' </summary>
    Private m_Message As String = " "
    Private m_PlainText As String = ""
    Private m_EmailFrom As String = ""
    Private m_EmailTo As String = ""
    Private m_CC As String = ""
    Private m_BCC As String = ""
    Private m_ReplyTo As String = ""
    Private m_DeliveredTo As String = ""
    ''' <summary>
    ''' Like m_ReceiveDate, this is set to the local time when the object is constructed, until a
    ''' row or a setter replaces it.
    ''' </summary>
    Private m_SendingDate As System.DateTime = Now()
    Private m_MessageID As String = ""
    Private m_Content_Type As String = ""
    Private m_Content_TransferEncoding As String = ""
    Private m_Content_Charset As String = ""
    Private m_Boundary As String = ""
    Private m_ReceiveDate As System.DateTime = Now()
    Private m_ScheduleStatus As Integer = 0
    Private m_ScheduleSubject As String = ""
    Private m_ScheduleRequired As String = ""
    Private m_ScheduleWhen As String = ""
    Private m_ScheduleLocation As String = ""
    Private m_ScheduleMode As Integer = 0
    Private m_Priority As String = ""
    Private m_Other As String = ""

    ''' <summary>
    ''' Plain public fields with no change tracking; GetValuesFromRS does not fill them.
    ''' </summary>
    Public OtherID As Long = 0
    Public OtherSettings As String = ""

    ''' <summary>
    ''' Every tracked property follows this pattern: assigning the value already held leaves
    ''' IsModified untouched. For strings, VB's &lt;&gt; treats Nothing and "" as equal, so
    ''' assigning Nothing over "" is not a change.
    ''' </summary>
    Public Property FolderID() As Long
        Get
            Return m_FolderID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_FolderID Then
                m_FolderID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return m_Subject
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
            ' Detection uppercases the text, but the two Replace calls are case-sensitive, so only
            ' exactly "<A " and "<a " gain the attribute. For example, "<p><a href='x'>" finds "<A
            ' " at index 3, which is greater than 0, and returns "<p><a target='_blank'
            ' href='x'>". The stored m_Message is not altered.
            If m_Message.ToUpper.LastIndexOf("<A ") > 0 Then
                Return Replace(Replace(m_Message, "<A ", "<A target='_blank' "), "<a ", "<a target='_blank' ")
            Else
                Return m_Message
            End If
        End Get
        Set(ByVal Value As String)
            ' The comparison is against the raw stored text, so writing back a value read from the
            ' getter, with its added targets, counts as a change and stores those targets.
            If Value <> m_Message Then
                m_Message = Value
                m_Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and tracked independently of Message; setting one never updates the other.
    ''' </summary>
    Public Property PlainText() As String
        Get
            Return m_PlainText
        End Get
        Set(ByVal Value As String)
            If Value <> m_PlainText Then
                m_PlainText = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property EmailFrom() As String
        Get
            Return m_EmailFrom
        End Get
        Set(ByVal Value As String)
            If Value <> m_EmailFrom Then
                m_EmailFrom = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property EmailTo() As String
        Get
            Return m_EmailTo
        End Get
        Set(ByVal Value As String)
            If Value <> m_EmailTo Then
                m_EmailTo = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property CC() As String
        Get
            Return m_CC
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
            Return m_BCC
        End Get
        Set(ByVal Value As String)
            If Value <> m_BCC Then
                m_BCC = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ReplyTo() As String
        Get
            Return m_ReplyTo
        End Get
        Set(ByVal Value As String)
            If Value <> m_ReplyTo Then
                m_ReplyTo = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property DeliveredTo() As String
        Get
            Return m_DeliveredTo
        End Get
        Set(ByVal Value As String)
            If Value <> m_DeliveredTo Then
                m_DeliveredTo = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property SendingDate() As System.DateTime
        Get
            Return m_SendingDate
        End Get
        Set(ByVal Value As System.DateTime)
            ' DateTime <> compares the full tick value, so any difference, even sub-second, marks
            ' the object modified.
            If Value <> m_SendingDate Then
                m_SendingDate = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property MessageID() As String
        Get
            Return m_MessageID
        End Get
        Set(ByVal Value As String)
            If Value <> m_MessageID Then
                m_MessageID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Content_Type() As String
        Get
            Return m_Content_Type
        End Get
        Set(ByVal Value As String)
            If Value <> m_Content_Type Then
                m_Content_Type = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Content_TransferEncoding() As String
        Get
            Return m_Content_TransferEncoding
        End Get
        Set(ByVal Value As String)
            If Value <> m_Content_TransferEncoding Then
                m_Content_TransferEncoding = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Content_Charset() As String
        Get
            Return m_Content_Charset
        End Get
        Set(ByVal Value As String)
            If Value <> m_Content_Charset Then
                m_Content_Charset = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Boundary() As String
        Get
            Return m_Boundary
        End Get
        Set(ByVal Value As String)
            If Value <> m_Boundary Then
                m_Boundary = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ReceiveDate() As System.DateTime
        Get
            Return m_ReceiveDate
        End Get
        Set(ByVal Value As System.DateTime)
            If Value <> m_ReceiveDate Then
                m_ReceiveDate = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleStatus() As Integer
        Get
            Return m_ScheduleStatus
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_ScheduleStatus Then
                m_ScheduleStatus = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleSubject() As String
        Get
            Return m_ScheduleSubject
        End Get
        Set(ByVal Value As String)
            If Value <> m_ScheduleSubject Then
                m_ScheduleSubject = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleRequired() As String
        Get
            Return m_ScheduleRequired
        End Get
        Set(ByVal Value As String)
            If Value <> m_ScheduleRequired Then
                m_ScheduleRequired = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleWhen() As String
        Get
            Return m_ScheduleWhen
        End Get
        Set(ByVal Value As String)
            If Value <> m_ScheduleWhen Then
                m_ScheduleWhen = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleLocation() As String
        Get
            Return m_ScheduleLocation
        End Get
        Set(ByVal Value As String)
            If Value <> m_ScheduleLocation Then
                m_ScheduleLocation = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property ScheduleMode() As Integer
        Get
            Return m_ScheduleMode
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_ScheduleMode Then
                m_ScheduleMode = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            ' True whenever the inherited ID is 0, which is the case before GetValuesFromRS
            ' assigns MSG_ID.
            If ID = 0 Then Return True Else Return False
        End Get
    End Property

    Public Property IsModified() As Boolean
        Get
            Return m_Modified
        End Get
        Set(ByVal Value As Boolean)
            ' Assigned as given with no comparison, so callers can force the flag on or off.
            m_Modified = Value
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return m_Priority
        End Get
        Set(ByVal Value As String)
            If Value <> m_Priority Then
                m_Priority = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Other() As String
        Get
            Return m_Other
        End Get
        Set(ByVal Value As String)
            If Value <> m_Other Then
                m_Other = Value
                m_Modified = True
            End If
        End Set
    End Property

    'Reset all internal flags
    Public Sub ResetFlags()
        ' Only the flags change; field values stay as they are.
        m_Modified = False
        m_New = False
    End Sub

    'Get values from passed recordset row
    Public Sub GetValuesFromRS(ByRef oReader As Object)
		Dim utfEncode As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
		Try

            With oReader
                ' MSG_ID, MSG_FolderID, MSG_Message and MSG_SendingDate are read without an NVL
                ' default, so a null in any of them makes the conversion throw, and the Catch
                ' below rewraps the error.
                Me.ID = CLng(.Item("MSG_ID"))
                m_FolderID = CLng(.Item("MSG_FolderID"))
                m_Subject = NVL(.Item("MSG_Subject"), "")
                ' The column must yield a byte array, which is decoded as UTF-8. Unlike the other
                ' text columns, the body is therefore stored in binary form.
                m_Message = utfEncode.GetString(.Item("MSG_Message"))
                m_PlainText = NVL(.Item("MSG_PlainText"), "")
                m_EmailFrom = NVL(.Item("MSG_From"), "")
                m_EmailTo = NVL(.Item("MSG_To"), "")
                m_CC = NVL(.Item("MSG_CC"), "")
                m_BCC = NVL(.Item("MSG_BCC"), "")
                m_ReplyTo = NVL(.Item("MSG_ReplyTo"), "")
                m_DeliveredTo = NVL(.Item("MSG_DeliveredTo"), "")
                m_SendingDate = CDate(.Item("MSG_SendingDate"))
                m_MessageID = NVL(.Item("MSG_MessageID"), "")
                m_Content_Type = NVL(.Item("MSG_Content_Type"), "")
                m_Content_TransferEncoding = NVL(.Item("MSG_Content_TransferEncoding"), "")
                m_Content_Charset = NVL(.Item("MSG_Content_Charset"), "")
                m_Boundary = NVL(.Item("MSG_Boundary"), "")
                ' A null receive date is given Now as its NVL default before CDate converts it.
                m_ReceiveDate = CDate(NVL(.Item("MSG_ReceiveDate"), Now))
                m_ScheduleStatus = CInt(NVL(.Item("MSG_ScheduleStatus"), 0))
                m_ScheduleSubject = NVL(.Item("MSG_ScheduleSubject"), "")
                m_ScheduleRequired = NVL(.Item("MSG_ScheduleRequired"), "")
                m_ScheduleWhen = NVL(.Item("MSG_ScheduleWhen"), "")
                m_ScheduleLocation = NVL(.Item("MSG_ScheduleLocation"), "")
                m_ScheduleMode = CInt(NVL(.Item("MSG_ScheduleMode"), 0))
                ' These two string fields are given the number 0 as their NVL default rather than
                ' "".
                m_Priority = NVL(.Item("MSG_Priority"), 0)
                m_Other = NVL(.Item("MSG_Other"), 0)
            End With
            ' Clearing the flags after the field writes makes the loaded state count as
            ' unmodified. If an exception occurs earlier, the fields already written keep their
            ' new values and the flags are left as they were.
            m_New = False
            m_Modified = False
        Catch ex As System.Exception
            ' Only the original message text is carried into the new exception, prefixed with the
            ' class and method name; the original exception is not attached as its inner
            ' exception.
            Throw New System.Exception("CMail GetValuesFromRS: " & ex.Message)
        End Try
    End Sub

    Public Function GetPlainText() As String
        Try
            ' Removes everything from "<" up to the next ">", including closing tags and "<!"
            ' comments or declarations. For example, "<p>Hi <b>there</b></p>" gives "Hi there".
            ' Entities such as "&amp;" are left as they are, and adjacent words separated only by
            ' a tag are joined. It reads m_Message, so the target insertion in Message has no
            ' effect, and m_PlainText is not updated.
            Return Regex.Replace(m_Message, "<[\/\!]*?[^<>]*?>", "", RegexOptions.IgnoreCase)
        Catch ex As System.Exception
            Throw New System.Exception("CJournal GetPlainText: " & ex.Message)
        End Try
    End Function


End Class
