''' <summary>
''' Represents a note record that extends CAMFItem with folder, category, title, text, last-update
''' date and colour coding, and tracks whether it has unsaved changes. The setters for category,
''' title, text and colour coding raise a modified flag only when the value actually changes; the
''' setter for folder never raises it. GetValuesFromRS copies values straight from a record's NOT_
''' columns into the fields, skips any column that cannot be read, and then clears the flag, so a
''' freshly loaded note counts as unmodified. IsNew treats an ID of zero as a note that has not been
''' stored yet. ResetFlags and the IsModified setter let a caller clear the flag.
''' </summary>
Public Class CNote

    Inherits CAMFItem

    ''' <summary>
    ''' Set to True by the change-checking setters, and cleared by a load, by ResetFlags or through
    ''' IsModified.
    ''' </summary>
    Private m_Modified As Boolean = False
    Private m_FolderID As Long = 0
    Private m_CategoryID As Long = 0
    Private m_Title As String = ""
    Private m_Text As String = ""
    ''' <summary>
    ''' Defaults to the moment the object is created.
    ''' </summary>
    Private m_DateLastUpdate As Date = Now
    ''' <summary>
    ''' Defaults to -1, which keeps it distinct from a loaded ID of zero.
    ''' </summary>
    Private m_ColorCodingID As Long = -1

    '/// <summary>Property  : FolderID</summary> 
    Public Property FolderID() As Long
        Get
            Return m_FolderID
        End Get
        Set(ByVal Value As Long)
            ' Changing the folder does not raise the modified flag, so moving a note on its own
            ' does not make IsModified true.
            m_FolderID = Value
        End Set
    End Property

    '/// <summary>Property  : CategoryID</summary> 
    Public Property CategoryID() As Long
        Get
            Return m_CategoryID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_CategoryID Then
                m_CategoryID = Value
                m_Modified = True
            End If
        End Set
    End Property

    '/// <summary>Property  : Title</summary> 
    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal Value As String)
            If Value <> m_Title Then
                m_Title = Value
                m_Modified = True
            End If
        End Set
    End Property

    '/// <summary>Property  : Text</summary> 
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal Value As String)
            If Value <> m_Text Then
                m_Text = Value
                m_Modified = True
            End If
        End Set
    End Property

    '/// <summary>Property  : DateLastUpdate</summary> 
    Public Property DateLastUpdate() As Date
        Get
            Return m_DateLastUpdate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_DateLastUpdate Then
                ' the m_Modified = True when the item already exists
                ' or the date is not today's date
                If Not ((Value.ToShortDateString = Now.ToShortDateString) And (ID = 0)) Then
                    m_Modified = True
                End If
            End If
            ' The assignment sits outside the change check, so the date is stored even when the
            ' flag stays unset.
            m_DateLastUpdate = Value
        End Set
    End Property

    '/// <summary>Property  : IsNew</summary> 
    Public ReadOnly Property IsNew() As Boolean
        Get
            ' ID is inherited from CAMFItem; zero means the note has no stored identity yet.
            If ID = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    '/// <summary>Property  : IsModified</summary> 
    Public Property IsModified() As Boolean
        Get
            Return m_Modified
        End Get
        Set(ByVal Value As Boolean)
            m_Modified = Value
        End Set
    End Property

    '/// <summary>Property  : ColorCodingID</summary> 
    Public Property ColorCodingID() As Long
        Get
            Return m_ColorCodingID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_ColorCodingID Then
                m_ColorCodingID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Sub ResetFlags()
        m_Modified = False
    End Sub

    ''' <summary>
    ''' Rs is late-bound, so any object with an Item indexer that takes a column name works here.
    ''' Each column has its own Try, so a column that is missing or cannot be converted leaves that
    ''' field, and ID, at its previous value.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef Rs)

        Try
            With Rs
                Try
                    ID = .Item("NOT_ID")
                Catch ex As Exception
                    'doesn't matter: no new item
                End Try
                Try
                    m_FolderID = .Item("NOT_FolderID")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    m_CategoryID = .Item("NOT_CategoryID")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    m_Text = .Item("NOT_Text")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    m_Title = .Item("NOT_Title")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    ' The value is written to the field directly, which bypasses the date rule in
                    ' the DateLastUpdate setter.
                    m_DateLastUpdate = .Item("NOT_DateLastUpdate")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    m_ColorCodingID = .Item("NOT_ColorCodingID")
                Catch ex As Exception
                    'doesn't matter
                End Try
            End With

            ' The fields were written directly rather than through the setters, and clearing the
            ' flag here also drops any earlier edits, so a reloaded note counts as unchanged.
            m_Modified = False

        Catch ex As Exception
            Throw (New Exception("CNote GetValuesFromRS: " & ex.Message))
        End Try


    End Sub
End Class
