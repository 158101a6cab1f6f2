''' <summary>
''' One contact invited to an event: a row of the ScheduleUsers table, whose ID comes from CAMFItem.
''' </summary>
Public Class CScheduleContact

    Inherits CAMFItem

    Private m_EventID As Long
    Private m_ContactID As Long
    Private m_Status As Long
    Private m_Comments As String
    Private m_ReplyDate As Date

    Public Sub New()
        m_EventID = 0
        m_ContactID = 0
        m_Status = 0
        m_Comments = ""
        ' ReplyDate starts as the construction time, not an empty date, so an item never loaded
        ' from a row still reports a reply date.
        m_ReplyDate = Now
    End Sub

    '/// <summary>Property  : EventID</summary> 
    Public Property EventID() As Long
        Get
            Return m_EventID
        End Get
        Set(ByVal Value As Long)
            m_EventID = Value
        End Set
    End Property

    '/// <summary>Property  : ContactID</summary> 
    Public Property ContactID() As Long
        Get
            Return m_ContactID
        End Get
        Set(ByVal Value As Long)
            m_ContactID = Value
        End Set
    End Property

    '/// <summary>Property  : Status</summary> 
    Public Property Status() As Long
        Get
            Return m_Status
        End Get
        Set(ByVal Value As Long)
            m_Status = Value
        End Set
    End Property

    '/// <summary>Property  : Comments</summary> 
    Public Property Comments() As String
        Get
            Return m_Comments
        End Get
        Set(ByVal Value As String)
            m_Comments = Value
        End Set
    End Property

    '/// <summary>Property  : ReplyDate</summary> 
    Public Property ReplyDate() As Date
        Get
            Return m_ReplyDate
        End Get
        Set(ByVal Value As Date)
            m_ReplyDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies one row of a late-bound record into this item, reading each column by name. Every
    ''' column has its own Try, so a missing column or a value that cannot convert, such as a null,
    ''' leaves that field at its current value (the constructor default or an earlier load), and the
    ''' remaining columns still load.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef Rs As Object)

        Try
            With Rs
                Try
                    ' ID is the inherited CAMFItem property, so a row without SCH_ID keeps the
                    ' existing ID.
                    ID = .Item("SCH_ID")
                Catch ex As Exception
                    'doesn't matter: no new item
                End Try
                Try
                    m_EventID = .Item("SCH_EventID")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    m_ContactID = .Item("SCH_ContactID")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    m_Status = .Item("SCH_Status")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    ' A null SCH_Comments cannot convert to String, so the earlier text, empty by
                    ' default, is kept.
                    m_Comments = .Item("SCH_Comments")
                Catch ex As Exception
                    'doesn't matter
                End Try
                Try
                    ' Likewise a null reply date keeps the current value, which defaults to the
                    ' construction time.
                    m_ReplyDate = .Item("SCH_ReplyDate")
                Catch ex As Exception
                    'doesn't matter
                End Try
            End With

        Catch ex As Exception
            Throw (New Exception("CScheduleContact GetValuesFromRS: " & ex.Message))
        End Try

    End Sub
End Class
