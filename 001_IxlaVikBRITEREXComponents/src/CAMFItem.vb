''' <summary>
''' Base item that carries the numeric ID that CAMFCollection uses as its key.
''' </summary>
Public Class CAMFItem

    Private m_ID As Long = 0
    Public Property ID() As Long
        Get
            Return Me.m_ID
        End Get
        Set(ByVal value As Long)
            Me.m_ID = value
        End Set
    End Property
    Private m_StartDate As Date
End Class
