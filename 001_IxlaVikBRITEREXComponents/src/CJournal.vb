' Holds one journal entry's fields on top of the inherited ID, and records whether any field
' changed so callers can tell if the entry needs saving. GetValuesFromRS fills the fields from a
' record and clears the modified flag. After that, the property setters raise the flag only on
' meaningful changes, and ResetFlags or IsModified clear or set it directly. IsNew and the date
' rule both read the inherited ID, where zero means the entry is not yet stored.
Option Strict Off
Option Explicit On 
Imports IxlaVik
Imports System.Text.RegularExpressions

Public Class CJournal
    Inherits CAMFItem
    Private m_Modified As Boolean = False

    ' Global variable to hold journal values
    Private m_FolderID As Long = 0
    Private m_CategoryID As Long = 0
    Private m_Text As String = vbCr & vbCr & "&nbsp;"
    Private m_JournalDate As Date = Now
    Private m_FolderID2 As Long = 0
    Private m_Name As String = ""

    ' Initialize some values so that properties can
    ' be checked even when no Value has been set.


    Public Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal Value As String)
            ' The comparison ignores leading and trailing spaces, so setting " Notes " over
            ' "Notes" leaves both the stored name and the flag unchanged.
            If Trim(m_Name) <> Trim(Value) Then
                m_Name = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property FolderID2() As String
        Get
            FolderID2 = CStr(m_FolderID2)
        End Get
        Set(ByVal Value As String)
            ' CLng throws on non-numeric text, and changes here never set the modified flag, as
            ' with FolderID.
            m_FolderID2 = CLng(Value)
        End Set
    End Property

    Public Property Text() As String
        Get
            Text = m_Text
        End Get
        Set(ByVal Value As String)
            ' Text counts as changed only if its content differs once tags, line breaks and outer
            ' spaces are removed. For example, replacing "<p>Hi</p>" with "<b>Hi</b>" & vbCrLf
            ' compares "Hi" to "Hi", so the old markup is kept and the flag stays clear.
            Dim saveCurrent As String = Trim(Regex.Replace(Value, "<[\/\!]*?[^<>]*?>", "", RegexOptions.IgnoreCase))
            Dim saveOld As String = Trim(Regex.Replace(m_Text, "<[\/\!]*?[^<>]*?>", "", RegexOptions.IgnoreCase))

            saveCurrent = Replace(saveCurrent, Chr(13), "")
            saveCurrent = Replace(saveCurrent, Chr(10), "")
            saveOld = Replace(saveOld, Chr(13), "")
            saveOld = Replace(saveOld, Chr(10), "")

            If Trim(saveCurrent) <> Trim(saveOld) Then
                m_Text = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property JournalDate() As Date
        Get
            JournalDate = m_JournalDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_JournalDate Then
                ' Setting today's date on an unsaved entry (ID 0) is not treated as an edit. The
                ' value is still stored below in every case.
                If Not (Value.ToShortDateString = Now.ToShortDateString And
                        Me.ID = 0) Then
                    m_Modified = True
                End If
            End If
            m_JournalDate = Value
        End Set
    End Property
    Public Property FolderID() As Long
        Get
            FolderID = m_FolderID
        End Get
        Set(ByVal Value As Long)
            m_FolderID = Value
        End Set
    End Property
    Public Property CategoryID() As Long
        Get
            CategoryID = m_CategoryID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_CategoryID Then
                m_CategoryID = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            If Me.ID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

    Public Property IsModified() As Boolean
        Get
            IsModified = m_Modified
        End Get
        Set(ByVal Value As Boolean)
            m_Modified = Value
        End Set
    End Property

    Public Sub ResetFlags()
        m_Modified = False
    End Sub

    ''' <summary>
    ''' Rs must expose Item by column name. Each JOR_ column is assigned directly, so a failing
    ''' column throws after earlier fields have already been overwritten.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef Rs As Object)
        With Rs
            Me.ID = .Item("JOR_ID")
            m_Text = .Item("JOR_Text")
            m_JournalDate = .Item("JOR_Date")
            m_FolderID = .Item("JOR_FolderID")
            m_CategoryID = .Item("JOR_CategoryID")
            m_FolderID2 = .Item("JOR_FolderID2")
            m_Name = .Item("JOR_Name")
        End With
        ' Loaded values bypass the setters and are the saved state, so the flag is cleared here.
        m_Modified = False
    End Sub

    Public Function GetPlainText() As String
        Try
            ' Only tags are removed; entities such as "&nbsp;" remain in the result.
            GetPlainText = Regex.Replace(m_Text, "<[\/\!]*?[^<>]*?>", "", RegexOptions.IgnoreCase)
        Catch ex As Exception
            ' Wraps any failure with the class and method name, and the caught exception is not
            ' attached as the inner exception.
            Throw New Exception("CJournal GetPlainText: " & ex.Message)
        End Try
    End Function
End Class
