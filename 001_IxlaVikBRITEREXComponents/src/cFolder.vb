''' <summary>
''' Holds one folder's record: name, description, parent ID, options, item type, last-update date
''' and protected flag, plus flags for new and modified. GetValuesFromRS fills the fields from a
''' record set row and then clears both flags. After that, each property setter marks the folder
''' modified only when the new value differs from the current one. The backing fields are public, so
''' writing them directly skips this tracking. ResetFlags clears both flags without reloading any
''' data.
''' </summary>
Public Class CFolder
    Inherits CAMFItem

    Private oUsers As CUsers

    Public mvarudtSession As CSession
    ''' <summary>
    ''' Set to True by any setter that changes its value. Cleared by GetValuesFromRS and ResetFlags.
    ''' </summary>
    Public mvarblnModified As Boolean
    ''' <summary>
    ''' Starts as False. The only writers here are GetValuesFromRS and ResetFlags, and both set it
    ''' to False.
    ''' </summary>
    Public mvarblnNew As Boolean

    Public mvarstrName As String
    Public mvarstrDescription As String
    Public mvarlngParentID As Integer
    Public mvarlngOptions As Integer
    Public mvarenmType As FolderType
    Public mvardtmDateLastUpdate As Date
    Public mvarblnProtected As Boolean

    Public Property Session() As CSession
        Get
            Session = mvarudtSession
        End Get
        Set(ByVal Value As CSession)
            mvarudtSession = Value
        End Set
    End Property
    Public Property ParentID() As Integer
        Get
            ParentID = mvarlngParentID
        End Get
        Set(ByVal Value As Integer)
            ' The comparison means assigning the same parent again leaves the modified flag
            ' unchanged.
            If Value <> mvarlngParentID Then
                mvarlngParentID = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Property _Protected() As Boolean
        Get
            _Protected = mvarblnProtected
        End Get
        Set(ByVal Value As Boolean)
            If Value <> mvarblnProtected Then
                mvarblnProtected = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Property Options() As Integer
        Get
            Options = mvarlngOptions
        End Get
        Set(ByVal Value As Integer)
            If Value <> mvarlngOptions Then
                mvarlngOptions = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mvarstrName
        End Get
        Set(ByVal Value As String)
            If Value <> mvarstrName Then
                mvarstrName = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = mvarstrDescription
        End Get
        Set(ByVal Value As String)
            If Value <> mvarstrDescription Then
                mvarstrDescription = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Property ItemsType() As FolderType
        Get
            ItemsType = mvarenmType
        End Get
        Set(ByVal Value As FolderType)
            If Value <> mvarenmType Then
                mvarenmType = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Property DateLastUpdate() As Date
        Get
            DateLastUpdate = mvardtmDateLastUpdate
        End Get
        Set(ByVal Value As Date)
            ' Date.Compare returns 0 when both dates have equal ticks, so only a real change marks
            ' the folder modified.
            If Date.Compare(Value, mvardtmDateLastUpdate) <> 0 Then
                mvardtmDateLastUpdate = Value
                mvarblnModified = True
            End If
        End Set
    End Property
    Public Function IsNew() As Boolean
        IsNew = mvarblnNew
    End Function
    Public Function IsModified() As Boolean
        IsModified = mvarblnModified
    End Function
    Public Sub GetValuesFromRS(ByRef Rs As Object)
        ' Starts at 0. If reading the column fails, it stays 0 and the folder loads as
        ' unprotected.
        Dim blnProtected As Byte

        Try
            With Rs
                ' Each column has its own Try. A missing or unconvertible column leaves that field
                ' at its previous value, and loading goes on with the next column.
                Try
                    Me.ID = CLng(.Item("FLD_ID"))
                Catch ex As Exception
                End Try
                Try
                    mvarlngParentID = CInt(NVL(.Item("FLD_ParentID"), 0))
                Catch ex As Exception
                End Try
                Try
                    mvarlngOptions = CInt(NVL(.Item("FLD_Options"), 0))
                Catch ex As Exception
                End Try
                Try
                    mvarstrName = CStr(NVL(.Item("FLD_Name"), ""))
                Catch ex As Exception
                End Try
                Try
                    mvarstrDescription = CStr(NVL(.Item("FLD_Description"), ""))
                Catch ex As Exception
                End Try
                Try
                    ' A null type becomes 0, which is FT_MAIN_FOLDER. A number with no matching
                    ' member, such as 5, is still stored, because CType does not check enum
                    ' ranges.
                    mvarenmType = CType(CInt(NVL(.Item("FLD_Type"), 0)), FolderType)
                Catch ex As Exception
                End Try
                Try
                    ' A null date falls back to Date.FromOADate(0), the OLE Automation base date
                    ' of 30 December 1899.
                    mvardtmDateLastUpdate = CDate(NVL(.Item("FLD_DateLastUpdate"), Date.FromOADate(0)))
                Catch ex As Exception
                End Try
                Try
                    blnProtected = CByte(NVL(.Item("FLD_Protected"), 0))
                Catch ex As Exception
                End Try
                Try
                    ' Only exactly 1 counts as protected. For example, a stored 2 reads back as
                    ' False.
                    mvarblnProtected = (blnProtected = 1)
                Catch ex As Exception
                End Try
            End With

            ' The fields now match the source row, so the object is treated as neither new nor
            ' modified.
            mvarblnNew = False
            mvarblnModified = False
        Catch ex As Exception
            ' Only the message text is carried into the new exception, prefixed with the class and
            ' method name.
            Throw New System.Exception("CFolder GetValuesFromRS: " & ex.Message)
        End Try
    End Sub
    Public Sub ResetFlags()
        mvarblnModified = False
        mvarblnNew = False
    End Sub

    ''' <summary>
    ''' Members are matched to FLD_Type by number, and the value 5 has no member.
    ''' </summary>
    Public Enum FolderType
        FT_MAIN_FOLDER = 0
        FT_CONTACTS = 1
        FT_TASKS = 2
        FT_NOTES = 3
        FT_EVENTS = 4
        FT_ALARMS = 6
        FT_MAIL = 7
        FT_JOURNAL = 8
        FT_EXPENSES = 9
    End Enum
End Class
