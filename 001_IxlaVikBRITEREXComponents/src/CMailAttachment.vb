''' <summary>
''' Holds one mail attachment, filled from a row of MATC_* columns and linked to its message through
''' MSG_ID, using the same compare-then-flag change tracking as the message class. The file body is
''' kept as a byte array in Content. FilePath and Saved are never read from the row; of the two,
''' only Saved raises the modified flag.
''' </summary>
Public Class CMailAttachment
	Inherits CAMFItem


    Private m_Modified As Boolean
    Private m_New As Boolean

    Private m_MSG_ID As Long = 0
    Private m_FileName As String = ""
    Private m_Content_Type As String = ""
    ''' <summary>
    ''' Nothing until GetValuesFromRS or the Content setter assigns it.
    ''' </summary>
    Private m_Content() As Byte
    Private m_FilePath As String = ""
    Private m_Saved As Integer = 0

    Public Property MSG_ID() As Long
        Get
            Return m_MSG_ID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_MSG_ID Then
                m_MSG_ID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            If Value <> m_FileName Then
                m_FileName = Value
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

    Public Property Content() As Byte()
        Get
            Return m_Content
        End Get
        Set(ByVal Value As Byte())
            ' This compares references, not bytes. A different array with identical contents still
            ' marks the object modified, and editing the returned array in place does not.
            If Value Is m_Content Then Exit Property
            m_Content = Value
            m_Modified = True
        End Set
    End Property

    Public Property FilePath() As String
        Get
            Return m_FilePath
        End Get
        Set(ByVal Value As String)
            ' This setter does not touch m_Modified, so changing the path leaves IsModified as it
            ' was.
            If Value <> m_FilePath Then
                m_FilePath = Value
            End If
        End Set
    End Property

    Public Property Saved() As Integer
        Get
            Return m_Saved
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Saved Then
                m_Saved = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            If ID = 0 Then Return True Else Return False
        End Get
    End Property

    Public Property IsModified() As Boolean
        Get
            Return m_Modified
        End Get
        Set(ByVal Value As Boolean)
            m_Modified = Value
        End Set
    End Property

    'Reset all internal flags
    Public Sub ResetFlags()
        m_Modified = False
        m_New = False
    End Sub

    'Get values from passed recordset row
    Public Sub GetValuesFromRS(ByRef oReader As Object)
        Try

            With oReader
                Me.ID = CLng(.Item("MATC_ID"))
                ' Unlike the message loader, the parent link has an NVL default of 0. A null
                ' MATC_ID still throws.
                m_MSG_ID = CLng(NVL(.Item("MSG_ID"), 0))
                m_FileName = NVL(.Item("MATC_FileName"), "")
                m_Content_Type = NVL(.Item("MATC_Content_Type"), "")
                ' A null content column is given an empty byte array as its NVL default.
                m_Content = NVL(.Item("MATC_Content"), New Byte() {})
            End With
            ' The flags are cleared only after every read succeeds; m_FilePath and m_Saved keep
            ' whatever values they held before.
            m_New = False
            m_Modified = False
        Catch ex As System.Exception
            Throw New System.Exception("CMailAttachment GetValuesFromRS: " & ex.Message)
        End Try
    End Sub


End Class
