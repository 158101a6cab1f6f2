''' <summary>
''' Holds one stored attachment (name, type, description, file name, byte content and a local cache
''' file name) with new and modified flags that show whether it differs from what was loaded. Each
''' setter marks the item modified only when the value actually changes. GetValuesFromRS fills the
''' fields straight from a reader's ATC_ columns and then clears both flags, and ResetFlags clears
''' them the same way.
''' </summary>
Public Class CAttachement
    Inherits CAMFItem
    Private m_Modified As Boolean = False
    ''' <summary>
    ''' Starts True for items built in code; GetValuesFromRS and ResetFlags set it to False.
    ''' </summary>
    Private m_New As Boolean = True

    Private m_Name As String = ""
    Public Property Name() As String
        Get
            Return Me.m_Name
        End Get
        Set(ByVal value As String)
            ' Comparing with the current value keeps an assignment of the same name from flagging
            ' the item.
            If value <> m_Name Then
                Me.m_Name = value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Private m_DocType As String = ""
    Public Property DocType() As String
        Get
            Return Me.m_DocType
        End Get
        Set(ByVal value As String)
            If value <> m_DocType Then
                Me.m_DocType = value
                Me.m_Modified = True
            End If
        End Set
    End Property
    Private m_Description As String = ""
    Public Property Description() As String
        Get
            Return Me.m_Description
        End Get
        Set(ByVal value As String)
            If value <> m_Description Then
                Me.m_Description = value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Private m_FileName As String = ""
    Public Property FileName() As String
        Get
            Return Me.m_FileName
        End Get
        Set(ByVal value As String)
            If value <> m_FileName Then
                Me.m_FileName = value
                Me.m_Modified = True
            End If
        End Set
    End Property
    Private m_CacheFileName As String = ""
    Public Property CacheFileName() As String
        Get
            Return Me.m_CacheFileName
        End Get
        Set(ByVal value As String)
            If value <> m_CacheFileName Then
                Me.m_CacheFileName = value
                Me.m_Modified = True
            End If
        End Set
    End Property
    Private m_Cached As Boolean = False
    Public Property Cached() As Boolean
        Get
            Return Me.m_Cached
        End Get
        Set(ByVal value As Boolean)
            If m_Cached <> value Then
                Me.m_Cached = value
                Me.m_Modified = True
            End If
        End Set
    End Property
    Private m_Content() As Byte
    Public Property Content() As Byte()
        Get

            Return Me.m_Content

        End Get
        Set(ByVal value As Byte())
            ' Compares array references, not bytes: a new array with identical content still marks
            ' the item modified, while changing bytes inside the returned array does not.
            If value IsNot m_Content Then
                Me.m_Content = value
                Me.m_Modified = True
            End If
        End Set
    End Property
    Public Function IsNew() As Boolean
        Return Me.m_New

    End Function
    Public Function IsModified() As Boolean
        Return Me.m_Modified
    End Function

    Public Sub ResetFlags()
        m_Modified = False
        m_New = False

    End Sub
    ''' <summary>
    ''' Writes the fields directly instead of through the setters so that loading leaves m_Modified
    ''' unset, and resets the cache state because the row holds none. Each ATC_ column must hold a
    ''' value, because a database NULL arrives as DBNull and cannot convert to String or Byte().
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef oReader)
        With oReader
            Me.ID = .Item("ATC_ID")
            Me.m_Name = .Item("ATC_Name")
            Me.m_DocType = .Item("ATC_DocType")
            Me.m_Description = .Item("ATC_Description")
            Me.m_FileName = .Item("ATC_FileName")
            Me.m_Content = .Item("ATC_Content")
            m_Cached = False
            m_CacheFileName = ""

        End With

        m_New = False
        m_Modified = False
    End Sub
    ''' <summary>
    ''' Only the file name decides this, so an item that has content but no file name counts as
    ''' empty.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Dim myresult As Boolean = False
        If m_FileName = "" Then myresult = True
        Return myresult
    End Function

End Class
