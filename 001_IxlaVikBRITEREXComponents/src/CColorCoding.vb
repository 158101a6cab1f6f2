Option Strict Off
Option Explicit On

Partial Public Class CColorCoding
    Inherits CAMFItem

    ''' <summary>
    ''' Set by the setters only when a value actually changes and cleared by ResetFlags;
    ''' GetValuesFromRS writes the fields directly, so loading a row leaves this flag unchanged.
    ''' </summary>
    Private m_Modified As Boolean
    Private m_Color As Long
    Private m_Name As String
    Private m_DateLastUpdate As Date

    ''' <summary>
    ''' Starts unmodified with color 0, an empty name and the current time, so a new item counts as
    ''' unchanged until a setter receives a different value.
    ''' </summary>
    Public Sub New()
        m_Modified = False
        ' Initialise properties
        m_Color = 0
        m_Name = ""
        m_DateLastUpdate = Now()

    End Sub
    ' this property is read/write
    Public Property Color() As Integer
        Get
            Color = m_Color
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Color Then
                m_Color = Value
                m_Modified = True
            End If
        End Set
    End Property

    ' this property is read/write
    Public Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal Value As String)
            If Value <> m_Name Then
                m_Name = Value
                m_Modified = True
            End If
        End Set
    End Property

    ' this property is read/write
    Public Property DateLastUpdate() As Date
        Get
            DateLastUpdate = m_DateLastUpdate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_DateLastUpdate Then
                '   for default value save the date only
                If Not (Value.ToShortDateString() = Now().ToShortDateString() And ID = 0) Then
                    m_Modified = True
                End If
            End If
            m_DateLastUpdate = Value
        End Set
    End Property

    ' This property is read-only
    Public ReadOnly Property IsNew() As Boolean
        Get
            ' ID stays 0 until CColorCodings.Add writes back the identity the database produced.
            If ID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

    ' this property is read/write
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
    ''' Fills the item from the reader's current row, passing each column through NVL with a
    ''' fallback (empty name, color 0, current time). Any failure is rethrown with the class and
    ''' method prefixed.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef oReader As Object)
        Dim ex As Exception

        Try
            With oReader
                ID = .Item("COL_ID")
                m_Name = NVL(.Item("COL_Name"), "")
                m_Color = NVL(.Item("COL_Color"), 0)
                m_DateLastUpdate = NVL(.Item("COL_DateLastUpdate"), Now())
            End With
        Catch ex
            Throw New Exception("CColorCoding GetValuesFromRS: " & ex.Message)
        End Try

    End Sub

End Class
