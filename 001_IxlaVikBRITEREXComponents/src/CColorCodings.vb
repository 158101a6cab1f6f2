Option Strict Off
Option Explicit On

Partial Public Class CColorCodings
    Inherits CAMFCollection

    ''' <summary>
    ''' Session given to the constructor; every method takes its ADO mode, database connection and
    ''' data-viewer check from it.
    ''' </summary>
    Dim m_Session As CSession

    ''' <summary>
    ''' Always throws, so a collection can only be built with a session.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CColorCodings New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' Accepts only a session whose user is already connected; otherwise the error is rethrown with
    ''' the constructor prefix, so a collection never exists without a connected user.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Dim ex As Exception

        Try
            m_Session = oSession
            ' Check user is already connected
            If Not m_Session.IsUserConnected Then
                Throw New Exception("CColorCodings New: User is not connected")
            End If
        Catch ex
            Throw New Exception("CColorCodings New: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has the given COL_ID, otherwise a new CColorCoding filled from
    ''' that row; errors are rethrown with the method name prefixed.
    ''' </summary>
    Public Function Load(ByVal ColorCodingID As Long) As CColorCoding
        Dim oCommand As CAMFADO.Command

        Dim oReader As Object
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCommand.Connection = m_Session.Connect2Database()

            Load = Nothing

            'Build SQL statement
            oCommand.CommandText = "SELECT * FROM ColorCodings WHERE COL_ID=?"
            'Build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = ColorCodingID

            oReader = oCommand.ExecuteReader()

            ' Only the first row read is used; the query matches a single COL_ID value.
            If oReader.Read Then
                Load = New CColorCoding
                Load.GetValuesFromRS(oReader)
            End If

            oReader.Close()
        Catch ex
            Load = Nothing
            Throw New Exception("CColorCodings Load: " & ex.Message)
        Finally
            oCommand = Nothing
            oReader = Nothing
        End Try
    End Function

    Public Function Add(ByRef oColorCoding As CColorCoding) As Long
        Dim oCommand As CAMFADO.Command
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            'CHECK DATAVIEWER
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' Only name and color are inserted; COL_ID is produced by the database and read back
            ' below.
            oCommand.Connection = m_Session.Connect2Database()
            'Build SQL statement
            oCommand.CommandText = "INSERT INTO ColorCodings (COL_Name,COL_Color) VALUES (?,?)"
            'Build parameter list
            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oColorCoding.Name
            oCommand.Parameters.Add("Color", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oColorCoding.Color

            oCommand.ExecuteNonQuery()
            ' Cleared because the identity query that follows reuses this command and takes no
            ' parameters.
            oCommand.Parameters.Clear()

            ' Get the new ID
            oCommand.CommandText = "SELECT @@IDENTITY"
            ' @@IDENTITY gives the last identity value produced on this connection, so it must run
            ' right after the insert. The ID is written back to the item and its flag cleared,
            ' which makes IsNew false.
            Add = oCommand.ExecuteScalar
            oColorCoding.ID = Add
            oColorCoding.ResetFlags()
        Catch ex
            Add = 0
            Throw New Exception("CColorCodings Add: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function

    Public Function Update(ByRef oColorCoding As CColorCoding) As Long
        Dim oCommand As CAMFADO.Command
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            'CHECK DATAVIEWER
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' All fields are written whatever IsModified says, and COL_DateLastUpdate is set to
            ' the current time in the database only; the item's own DateLastUpdate is left as it
            ' was.
            oCommand.Connection = m_Session.Connect2Database()
            'Build SQL statement
            oCommand.CommandText = "UPDATE ColorCodings SET COL_Name=?,COL_Color=?,COL_DateLastUpdate=? WHERE COL_ID=?"
            ' Build parameter list
            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oColorCoding.Name
            oCommand.Parameters.Add("Color", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oColorCoding.Color
            oCommand.Parameters.Add("DateLastUpdate", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = Now
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oColorCoding.ID

            oCommand.ExecuteNonQuery()

            ' The modified flag is cleared only after the update ran without error; on failure it
            ' stays set.
            oColorCoding.ResetFlags()
        Catch ex
            Throw New Exception("CColorCodings Update: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row and resets every reference to it to -1 in Alarms, Events, Notes, Tasks and
    ''' Contacts inside one transaction, so either all these statements take effect or none does.
    ''' </summary>
    Public Function Delete(ByVal lngColorCodingID As Long) As Boolean
        Dim oCommand As CAMFADO.Command
        Dim oConn As Object
        Dim oTrans As Object
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            'CHECK DATAVIEWER
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' Use a database connection so we can use a transaction
            oConn = m_Session.Connect2Database()
            oTrans = oConn.BeginTransaction
            ' The inner command is created from the same connection that owns the transaction, so
            ' the command and the transaction share one connection.
            oCommand.InnerCommand = oConn.CreateCommand()

            ' Assign transaction object for a pending local transaction
            oCommand.Connection = oConn
            oCommand.Transaction = oTrans

            ' DELETE COLOR CODING
            oCommand.CommandText = "DELETE FROM ColorCodings WHERE COL_ID=?"
            ' Build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngColorCodingID
            oCommand.ExecuteNonQuery()

            ' UPDATE ALARMS WITH THE DELETED COLORCODING
            oCommand.CommandText = "UPDATE Alarms SET ALA_ColorCodingID = -1 WHERE ALA_ColorCodingID=?"
            '   build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngColorCodingID
            ' Each follow-up UPDATE reuses the command, replacing its text and adding the ID
            ' parameter again. The value -1 is the same one GetColorCodingID4Name returns when no
            ' name matches.
            oCommand.ExecuteNonQuery()

            ' UPDATE EVENTS WITH THE DELETED COLORCODING
            oCommand.CommandText = "UPDATE Events SET EVE_ColorCodingID = -1 WHERE EVE_ColorCodingID=?"
            '   build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngColorCodingID
            oCommand.ExecuteNonQuery()

            ' UPDATE NOTES WITH THE DELETED COLORCODING
            oCommand.CommandText = "UPDATE Notes SET NOT_ColorCodingID = -1 WHERE NOT_ColorCodingID=?"
            '   build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngColorCodingID
            oCommand.ExecuteNonQuery()

            ' UPDATE TASKS WITH THE DELETED COLORCODING
            oCommand.CommandText = "UPDATE Tasks SET TSK_ColorCodingID = -1 WHERE TSK_ColorCodingID=?"
            '   build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngColorCodingID
            oCommand.ExecuteNonQuery()

            ' UPDATE CONTACTS WITH THE DELETED COLORCODING
            oCommand.CommandText = "UPDATE Contacts SET CNT_ColorCodingID = -1 WHERE CNT_ColorCodingID=?"
            '   build parameter list
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngColorCodingID
            oCommand.ExecuteNonQuery()

            ' Note that in this example, committing or rolling back the
            ' transaction is not equivalent to closing the connection
            oTrans.Commit()

            ' True is set only after the commit has succeeded.
            Delete = True
        Catch ex
            Try
                ' On any failure the transaction is rolled back and the inner Finally still
                ' rethrows, so callers get an exception rather than a False result.
                oTrans.Rollback()
            Finally
                Delete = False
                Throw New Exception("CColorCodings Delete: " & ex.Message)
            End Try
        Finally
            oCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the COL_ID of the first row whose name matches, or -1 when none does. The value is
    ''' also set to -1 when the query fails, just before the error is rethrown.
    ''' </summary>
    Public Function GetColorCodingID4Name(ByRef strColorCodingName As String) As Integer
        'Returns a colorcoding id for a given colorcoding name
        Dim oCommand As CAMFADO.Command

        Dim oReader As Object
        Dim strSQL As String
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCommand.Connection = m_Session.Connect2Database()

            GetColorCodingID4Name = -1

            ' SQL statement
            strSQL = "SELECT * FROM ColorCodings WHERE COL_Name=?"
            oCommand.CommandText = strSQL
            ' Build parameter list
            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = strColorCodingName

            oReader = oCommand.ExecuteReader()

            If oReader.Read Then
                GetColorCodingID4Name = oReader.Item("COL_ID")
            End If

            oReader.Close()
        Catch ex
            GetColorCodingID4Name = -1
            Throw New Exception("CColorCodings GetColorCodingID4Name: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when no row has the ID. The ID parameter is untyped and is sent as
    ''' an integer.
    ''' </summary>
    Public Function GetColorCodingName(ByVal ColorCodingID) As String
        Dim oCommand As CAMFADO.Command
        Dim oReader As Object
        Dim strSQL As String
        Dim ex As Exception

        GetColorCodingName = ""
        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCommand.Connection = m_Session.Connect2Database()

            'SQL statement
            strSQL = "SELECT COL_Name FROM ColorCodings WHERE COL_ID=?"
            oCommand.CommandText = strSQL
            'Build parameter list
            oCommand.Parameters.Add("ColorCodingID", oCommand.GetAdoType(AMFADOType.briterexInteger)).Value = ColorCodingID

            oReader = oCommand.ExecuteReader()

            If oReader.Read Then
                GetColorCodingName = oReader("COL_Name")
            End If

            oReader.Close()
        Catch ex
            Throw New Exception("CNotes GetColorCodingName: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the collection's contents with every ColorCodings row matching strCriteria, which
    ''' is appended after WHERE unchanged. Empty text loads all rows; for example "COL_Color=255"
    ''' runs SELECT * FROM ColorCodings WHERE COL_Color=255.
    ''' </summary>
    Public Function LoadColorCodingsWithCriteria(ByRef strCriteria As String) As Boolean
        Dim oCommand As CAMFADO.Command

        Dim oReader As Object
        Dim strSQL As String
        Dim oColorCoding As CColorCoding
        Dim ex As Exception

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCommand.Connection = m_Session.Connect2Database()

            'SQL statement
            strSQL = "SELECT * FROM ColorCodings"

            If strCriteria <> "" Then
                strSQL = strSQL & " WHERE " & strCriteria
            End If

            oCommand.CommandText = strSQL

            oReader = oCommand.ExecuteReader

            ' Clear runs only after the query has executed, so criteria that make the query fail
            ' leave the previously loaded items in place.
            Clear()
            Do While oReader.Read
                oColorCoding = New CColorCoding
                oColorCoding.GetValuesFromRS(oReader)

                ' Each row becomes a new item that starts unmodified, because GetValuesFromRS
                ' bypasses the setters.
                AddToCollection(oColorCoding)
            Loop

            oReader.Close()

            LoadColorCodingsWithCriteria = True
        Catch ex
            LoadColorCodingsWithCriteria = False
            Throw New Exception("CColorCodings LoadColorCodingsWithCriteria: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function

End Class
