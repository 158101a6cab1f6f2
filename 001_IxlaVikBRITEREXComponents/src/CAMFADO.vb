' Wraps ADO.NET commands and connections so callers can reach an OLE DB source or SQL Server
' through one set of members, with the provider chosen by an ADOMODE value at construction.
' Command holds an OleDbCommand or SqlCommand in an Object field and forwards its properties to
' it. Each Execute method first runs PrepareSQLQuery, which in SqlDb mode rewrites OLE DB style
' SQL (positional ? markers, quoted DateDiff intervals, Now()) into SQL Server syntax. GetAdoType
' turns AMFADOType codes into the matching SqlDbType or OleDbType. In OleDb mode with caching on,
' Connection claims a slot in the shared used_commands and COMMANDS arrays and takes the
' connection stored there, and its finalizer frees the slot. Option Compare Text makes the string
' comparisons and Replace calls below case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On 
Imports System.Data.OleDb
Imports System.Data.SqlClient
Public Class CAMFADO
    Public Enum ADOMODE
        SqlDb
        OleDb
    End Enum
    ''' <summary>
    ''' The values are the ADO DataTypeEnum codes; GetAdoType takes them as a Byte, which can hold
    ''' every one of them because the largest is 205.
    ''' </summary>
    Public Enum AMFADOType
        briterexBigInt = 20
        briterexBinary = 128
        briterexBoolean = 11
        briterexBSTR = 8
        briterexChar = 129
        briterexCurrency = 6
        briterexDate = 7
        briterexDBDate = 133
        briterexDBTime = 134
        briterexDBTimeStamp = 135
        briterexDecimal = 14
        briterexDouble = 5
        briterexEmpty = 0
        briterexError = 10
        briterexFiletime = 64
        briterexGuid = 72
        briterexIDispatch = 9
        briterexInteger = 3
        briterexIUnknown = 13
        briterexLongVarBinary = 205
        briterexLongVarChar = 201
        briterexLongVarWChar = 203
        briterexNumeric = 131
        briterexPropVariant = 138
        briterexSingle = 4
        briterexSmallInt = 2
        briterexTinyInt = 16
        briterexUnsignedBigInt = 21
        briterexUnsignedInt = 19
        briterexUnsignedSmallInt = 18
        briterexUnsignedTinyInt = 17
        briterexVarBinary = 204
        briterexVarChar = 200
        briterexVariant = 12
        briterexVarNumeric = 139
        briterexVarWChar = 202
        briterexWChar = 130
    End Enum
    Private m_Command As Object
    Public Class Command
        Private m_Mode As ADOMODE
        ''' <summary>
        ''' Holds the OleDbCommand or SqlCommand that matches m_Mode; every property and Execute
        ''' method below reaches it through late binding.
        ''' </summary>
        Private m_Command As Object
        Private ConnectionID As Integer
        ''' <summary>
        ''' The parameterless constructor always throws, so every Command is built with a mode and
        ''' always has an inner command.
        ''' </summary>
        Public Sub New()
            Throw New Exception("CAMFADO New: Invalid constructor call - use MODE parameter ")
        End Sub
        Public Sub New(ByRef oMode As CAMFADO.ADOMODE)
            Try
                m_Mode = oMode
                ' Any mode other than OleDb gets a SqlCommand, which with this two-value enum
                ' means SqlDb.
                If m_Mode = ADOMODE.OleDb Then
                    m_Command = New System.Data.OleDb.OleDbCommand
                Else
                    m_Command = New System.Data.SqlClient.SqlCommand
                End If
            Catch ex As Exception
                Throw New Exception("CAMFADO New: " & ex.Message)
            End Try

        End Sub
        ''' <summary>
        ''' Setting this swaps the inner command without changing m_Mode, so the caller must keep
        ''' the two matched; PrepareSQLQuery and GetAdoType decide by m_Mode alone.
        ''' </summary>
        Public Property InnerCommand() As Object
            Get
                Return Me.m_Command
            End Get
            Set(ByVal value As Object)
                Me.m_Command = value
            End Set
        End Property
        Public Property Mode() As CAMFADO.ADOMODE
            Get
                Return Me.m_Mode
            End Get
            Set(ByVal value As CAMFADO.ADOMODE)
                Me.m_Mode = value
            End Set
        End Property
        Public Property CommandText() As String
            Get
                Return m_Command.CommandText
            End Get
            Set(ByVal Value As String)
                m_Command.CommandText = Value
            End Set
        End Property

        Public Property CommandTimeout() As Integer
            Get
                Return m_Command.CommandTimeout
            End Get
            Set(ByVal Value As Integer)

                m_Command.CommandTimeout = Value
            End Set
        End Property

        Public Property CommandType() As CommandType
            Get
                Return m_Command.CommandType
            End Get
            Set(ByVal Value As CommandType)
                m_Command.CommandType = Value
            End Set
        End Property

        Public Property Connection() As Object

            Get
                Return m_Command.Connection
            End Get
            Set(ByVal Value As Object)
                m_Command.Connection = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the provider's own parameter collection, so its items are OleDbParameter or
        ''' SqlParameter objects; under SqlDb their names gain @ and take the place of the ? markers
        ''' at execute time.
        ''' </summary>
        Public ReadOnly Property Parameters() As Object

            Get
                Return m_Command.Parameters()
            End Get
        End Property

        Public Property Transaction() As Object

            Get
                Return m_Command.Transaction()
            End Get
            Set(ByVal Value As Object)
                m_Command.Transaction = Value
            End Set
        End Property
        ''' <summary>
        ''' ExecuteReader and ExecuteScalar work the same way: the text is rewritten first and then
        ''' the inner command runs, and any failure, in the rewrite or in the provider, surfaces as
        ''' a plain Exception whose message starts with the method name.
        ''' </summary>
        Public Function ExecuteNonQuery() As Integer
            Try
                PrepareSQLQuery()
                Return m_Command.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("CAMFADO Command ExecuteNonQuery" & ex.Message)
            End Try
        End Function
        Public Function ExecuteReader() As Object
            Try
                PrepareSQLQuery()
                Return m_Command.ExecuteReader()
            Catch ex As Exception
                Throw New Exception("CAMFADO Command ExecuteReader" & ex.Message)
            End Try
        End Function
        Public Function ExecuteScalar() As Object
            Try
                PrepareSQLQuery()
                Return m_Command.ExecuteScalar()
            Catch ex As Exception
                Throw New Exception("CAMFADO Command ExecuteScalar" & ex.Message)
            End Try
        End Function

        '' Prepare SQLCommand from OLEDB
        Private Function PrepareSQLQuery()

            Dim myparam As Integer
            Try
                ' The rewritten text is stored back into CommandText, so a second execute finds no
                ' ? left and every name already prefixed, and the text stays the same; OleDb mode
                ' sends the text unchanged.
                If m_Mode = ADOMODE.SqlDb Then
                    ' Parameters are walked in collection order and each one takes the first
                    ' remaining ?, so the order in which parameters were added must match the
                    ' order of the markers. Example: SELECT * FROM T WHERE A = ? AND B = ? with
                    ' parameters id and @name becomes SELECT * FROM T WHERE A = @id AND B = @name.
                    ' With no parameters the loop does not run, and any ? beyond the parameter
                    ' count stays in the text.
                    For myparam = 0 To m_Command.Parameters.Count - 1
                        If Left(m_Command.Parameters.Item(myparam).ParameterName, 1) <> "@" Then m_Command.Parameters.Item(myparam).ParameterName = "@" & m_Command.Parameters.Item(myparam).ParameterName
                        ' Start 1 and count 1 make Replace change only the first ? still present,
                        ' which is the next unmatched marker because the markers before it were
                        ' replaced on earlier passes.
                        m_Command.CommandText = Replace(m_Command.CommandText, "?", m_Command.Parameters.Item(myparam).ParameterName, 1, 1)
                    Next
                    ' The Access-style form gives the interval as a quoted letter, while SQL
                    ' Server's DATEDIFF takes a bare datepart keyword, so DateDiff('d', a, b)
                    ' becomes DateDiff(d, a, b); under Option Compare Text, datediff('D' also
                    ' matches.
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('n'", "DateDiff(n")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('h'", "DateDiff(h")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('d'", "DateDiff(d")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('d'", "DateDiff(d")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('m'", "DateDiff(m")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('m'", "DateDiff(m")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('q'", "DateDiff(q")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('s'", "DateDiff(s")
                    m_Command.CommandText = Replace(m_Command.CommandText, "DateDiff('w'", "DateDiff(w")
                    ' Every Now() in the text becomes GetDate().
                    m_Command.CommandText = Replace(m_Command.CommandText, "Now()", "GetDate()")
                End If
            Catch e As Exception
                Throw New Exception("CAMFADO Command PrepareSQLQuery" & e.Message)
            End Try
        End Function
        ''' <summary>
        ''' Returns an Object that holds a SqlDbType under SqlDb and an OleDbType otherwise.
        ''' Example: 200 (briterexVarChar) gives NVarChar under SqlDb and VarChar under OleDb. Codes
        ''' missing from the Select, such as 5 (briterexDouble), fall through it and the function
        ''' returns Nothing.
        ''' </summary>
        Public Function GetAdoType(ByVal OleDbType As Byte)
            Try
                If m_Mode = ADOMODE.SqlDb Then
                    Select Case OleDbType
                        Case AMFADOType.briterexDate
                            ' Both briterexDate and briterexDBDate map to DateTime on SQL Server.
                            Return SqlDbType.DateTime
                        Case AMFADOType.briterexLongVarBinary
                            Return SqlDbType.Image
                        Case AMFADOType.briterexBigInt
                            Return SqlDbType.BigInt
                        Case AMFADOType.briterexInteger
                            Return SqlDbType.Int
                        Case AMFADOType.briterexBinary
                            Return SqlDbType.Binary
                        Case AMFADOType.briterexDBDate
                            Return SqlDbType.DateTime
                        Case AMFADOType.briterexBoolean
                            Return SqlDbType.Bit
                        Case AMFADOType.briterexNumeric
                            Return SqlDbType.Decimal
                        Case AMFADOType.briterexSmallInt
                            Return SqlDbType.SmallInt
                        Case AMFADOType.briterexLongVarChar
                            Return SqlDbType.NText
                        Case AMFADOType.briterexVarChar
                            Return SqlDbType.NVarChar
                    End Select
                Else
                    Select Case OleDbType
                        Case AMFADOType.briterexDate
                            Return OleDb.OleDbType.Date
                        Case AMFADOType.briterexLongVarBinary
                            Return OleDb.OleDbType.LongVarBinary
                        Case AMFADOType.briterexBigInt
                            Return OleDb.OleDbType.BigInt
                        Case AMFADOType.briterexInteger
                            Return OleDb.OleDbType.Integer
                        Case AMFADOType.briterexBinary
                            Return OleDb.OleDbType.Binary
                        Case AMFADOType.briterexDBDate
                            Return OleDb.OleDbType.DBDate
                        Case AMFADOType.briterexBoolean
                            Return OleDb.OleDbType.Boolean
                        Case AMFADOType.briterexNumeric
                            Return OleDb.OleDbType.Numeric
                        Case AMFADOType.briterexSmallInt
                            Return OleDb.OleDbType.SmallInt
                        Case AMFADOType.briterexLongVarChar
                            Return OleDb.OleDbType.LongVarChar
                        Case AMFADOType.briterexVarChar
                            Return OleDb.OleDbType.VarChar
                    End Select

                End If
            Catch e As Exception
                Throw New Exception("CAMFADO Command GetAdoType" & e.Message)
            End Try
        End Function

    End Class

    Public Class Connection
        Private m_Mode As ADOMODE
        ''' <summary>
        ''' Defaults to True, so the one-argument constructor uses the shared slots in OleDb mode.
        ''' </summary>
        Private m_CacheMode As Boolean = True
        Private m_Connection As Object
        ''' <summary>
        ''' Index of the slot taken in used_commands and COMMANDS. It stays 0 when no slot is
        ''' sought, and Finalize then clears slot 0, which the scan in process_new never claims
        ''' because it starts at 1.
        ''' </summary>
        Private ConnectionID As Integer

        Public Sub New()
            Throw New Exception("CAMFADO New: Invalid constructor call - use MODE parameter ")

        End Sub
        ''' <summary>
        ''' The cache flag is set before process_new because process_new reads it to choose between
        ''' a new connection and a cached slot.
        ''' </summary>
        Public Sub New(ByRef oMode As CAMFADO.ADOMODE, ByVal oCacheMode As Boolean)
            m_CacheMode = oCacheMode
            process_new(oMode)
        End Sub
        Public Sub New(ByRef oMode As CAMFADO.ADOMODE)
            process_new(oMode)
        End Sub
        ''' <summary>
        ''' SqlDb always gets a new SqlConnection, and OleDb with caching off gets a new
        ''' OleDbConnection; only OleDb with caching scans for the lowest free slot from 1 and takes
        ''' the connection in COMMANDS at that index. Example: with slots 1 and 2 marked used and
        ''' slot 3 free, ConnectionID ends at 3, slot 3 is marked used and COMMANDS(3) becomes the
        ''' inner connection.
        ''' </summary>
        Public Sub process_new(ByRef oMode As CAMFADO.ADOMODE)
            Try
                m_Mode = oMode
                If m_Mode = ADOMODE.OleDb Then
                    If m_CacheMode = False Then
                        m_Connection = New System.Data.OleDb.OleDbConnection
                    Else
                        ' If the scan indexes past the end of either array, the error is caught
                        ' here and a new OleDbConnection that belongs to no slot is used instead.
                        Try
                            ConnectionID = 1
                            Dim collected As Boolean
                            While used_commands(ConnectionID)
                                ConnectionID = ConnectionID + 1
                                ' At the slot without a connection, collect once so that the finalizers of
                                ' dropped wrappers give their slots back, and scan again.
                                If COMMANDS(ConnectionID) Is Nothing And Not collected Then collected = True : GC.Collect() : GC.WaitForPendingFinalizers() : ConnectionID = 1
                            End While
                            ' The slot is marked only after the scan succeeds, so a scan that
                            ' fails marks no slot as used.
                            used_commands(ConnectionID) = True
                            m_Connection = COMMANDS(ConnectionID)
                        Catch ex As Exception
                            m_Connection = New System.Data.OleDb.OleDbConnection
                        End Try
                    End If
                Else
                    m_Connection = New System.Data.SqlClient.SqlConnection
                End If
            Catch ex As Exception
                Throw New Exception("CAMFADO New: " & ex.Message)
            End Try

        End Sub
        ' Gives the slot taken in process_new back once the wrapper is collected (callers run
        ' GC.Collect); the ID past the last slot, left when all were taken, has none to give.
        Protected Overrides Sub Finalize()
            If ConnectionID <= UBound(used_commands) Then used_commands(ConnectionID) = False
            MyBase.Finalize()
        End Sub

        ''' <summary>
        ''' Replacing the inner connection does not give back the claimed slot; only Finalize does
        ''' that.
        ''' </summary>
        Public Property InnerConnection() As Object
            Get
                Return m_Connection
            End Get
            Set(ByVal value As Object)
                m_Connection = value
            End Set
        End Property
        Public Property Mode() As CAMFADO.ADOMODE
            Get
                Return Me.m_Mode
            End Get
            Set(ByVal value As CAMFADO.ADOMODE)
                Me.m_Mode = value
            End Set
        End Property



    End Class


End Class
