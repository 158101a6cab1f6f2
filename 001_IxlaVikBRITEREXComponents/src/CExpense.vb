''' <summary>
''' Holds one expense record in memory and tracks whether its values have been edited since they
''' were loaded or last reset. GetValuesFromRS fills the fields straight from a data reader row
''' without touching the change flag. The public setters raise the flag only when a value actually
''' differs. Callers can read IsModified to decide whether to save, then call ResetFlags afterwards.
''' Whether the record counts as new depends only on the inherited ID being zero.
''' </summary>
Public Class CExpense
	Inherits CAMFItem

    ''' <summary>
    ''' Set by the setters on a real change; cleared only by ResetFlags or the IsModified setter.
    ''' </summary>
    Private m_Modified As Boolean = False
    Private m_New As Boolean = False

    Private m_FolderID As Long = 0
    ''' <summary>
    ''' Both date fields default to the moment the object is constructed, which is why their setters
    ''' treat today's date on a new record as no change.
    ''' </summary>
    Private m_ExpDate As Date = Now
    Private m_ExpTime As Date = Now
    Private m_Duration As String = ""
    Private m_Cost As Decimal = 0
    Private m_PaymentMethod As Long = 1
    Private m_Vendor As String = ""
    Private m_Title As String = ""
    Private m_Description As String = ""
    Private m_Notes As String = ""
    Private m_CategoryID As Long = 1
    Private m_EType As Long = 1
    Private m_Reimbursed As Boolean = False
    Private m_Curr As String = ""

#Region " Properties "

    Public Property ExpDate() As Date
        Get
            Return Me.m_ExpDate
        End Get
        Set(ByVal Value As Date)
            If Value <> Me.m_ExpDate Then
                ' Example: on a new record (ID 0), assigning a later time today leaves the flag
                ' clear because the short date strings match, while assigning yesterday's date
                ' sets it. On a record with an ID, any different value sets it. The value is
                ' stored in every case.
                If Not (Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0) Then
                    Me.m_Modified = True
                End If
            End If
            Me.m_ExpDate = Value
        End Set
    End Property

    Public Property ExpTime() As Date
        Get
            Return Me.m_ExpTime
        End Get
        Set(ByVal Value As Date)
            If Value <> Me.m_ExpTime Then
                ' Same rule as ExpDate, so only the date part matters here: a new record given any
                ' time today stays unmodified.
                If Not (Value.ToShortDateString = Now.ToShortDateString And Me.ID = 0) Then
                    Me.m_Modified = True
                End If
            End If
            Me.m_ExpTime = Value
        End Set
    End Property

    Public Property FolderID() As Integer
        Get
            ' CInt raises an overflow error if the stored Long falls outside the Integer range.
            Return CInt(Me.m_FolderID)
        End Get
        Set(ByVal Value As Integer)
            ' Unlike the other setters, changing the folder never marks the record as modified.
            Me.m_FolderID = Value
        End Set
    End Property

    Public Property Duration() As String
        Get
            Return Me.m_Duration
        End Get
        Set(ByVal Value As String)
            ' VB string equality treats Nothing and "" as equal, so assigning one over the other
            ' counts as no change here and in the other string setters.
            If Value <> Me.m_Duration Then
                Me.m_Duration = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property CategoryID() As Long
        Get
            Return Me.m_CategoryID
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_CategoryID Then
                Me.m_CategoryID = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Cost() As Decimal
        Get
            Return Me.m_Cost
        End Get
        Set(ByVal Value As Decimal)
            If Value <> Me.m_Cost Then
                Me.m_Cost = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property PaymentMethod() As Long
        Get
            Return Me.m_PaymentMethod
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_PaymentMethod Then
                Me.m_PaymentMethod = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Vendor() As String
        Get
            Return Me.m_Vendor
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_Vendor Then
                Me.m_Vendor = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Title() As String
        Get
            Return Me.m_Title
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_Title Then
                Me.m_Title = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.m_Description
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_Description Then
                Me.m_Description = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return Me.m_Notes
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_Notes Then
                Me.m_Notes = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Curr() As String
        Get
            Return Me.m_Curr
        End Get
        Set(ByVal Value As String)
            If Value <> Me.m_Curr Then
                Me.m_Curr = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property EType() As Long
        Get
            Return Me.m_EType
        End Get
        Set(ByVal Value As Long)
            If Value <> Me.m_EType Then
                Me.m_EType = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property Reimbursed() As Boolean
        Get
            Return Me.m_Reimbursed
        End Get
        Set(ByVal Value As Boolean)
            If Value <> Me.m_Reimbursed Then
                Me.m_Reimbursed = Value
                Me.m_Modified = True
            End If
        End Set
    End Property

    Public Property IsModified() As Boolean
        Get
            Return Me.m_Modified
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Modified = Value
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            ' Derived from the base class ID alone; m_New plays no part in this answer.
            If Me.ID = 0 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Public Sub ResetFlags()
        ' Call after saving or loading so that later edits are judged against the stored state.
        Me.m_Modified = False
        Me.m_New = False
    End Sub

#End Region

    ''' <summary>
    ''' Because the parameter is typed Object, member access is late bound, and any object with an
    ''' Item indexer that takes column names will work.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef oReader As Object)

        Try

            With oReader
                ' Fields are assigned directly rather than through the setters, so loading a row
                ' leaves IsModified as it was.
                Me.ID = .Item("EXP_ID")
                Me.m_FolderID = .Item("EXP_FolderID")
                Me.m_CategoryID = .Item("EXP_CategoryID")
                Me.m_ExpDate = .Item("EXP_Date")
                Me.m_ExpTime = .Item("EXP_Time")
                Me.m_Duration = .Item("EXP_Duration")
                Me.m_Cost = .Item("EXP_Cost")
                Me.m_PaymentMethod = .Item("EXP_PaymentMethod")
                Me.m_Vendor = .Item("EXP_Vendor")
                Me.m_Title = .Item("EXP_Title")
                Me.m_Description = .Item("EXP_Description")
                Me.m_Notes = .Item("EXP_Notes")
                Me.m_EType = .Item("EXP_Type")
                Me.m_Reimbursed = .Item("EXP_Reimbursed")
                ' Each assignment converts implicitly, so a database null or an incompatible type
                ' in a column makes that conversion fail.
                Me.m_Curr = .Item("EXP_Curr")
            End With

        Catch ex As Exception
            ' Any failure, including a missing column, is rethrown with a class-and-method prefix
            ' on its message; the original exception is not attached as an inner exception.
            Throw New Exception("CExpense GetValuesFromRS: " & ex.Message)
        End Try

    End Sub

End Class
