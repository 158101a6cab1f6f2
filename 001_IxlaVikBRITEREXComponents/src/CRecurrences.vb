' Provides create, read, update and delete operations on the Recurrences table for a connected
' CSession, moving column values between database rows and CRecurrence objects. Each write
' operation comes in two overloads. One opens its own CAMFADO.Command on the session's connection.
' The other reuses a command passed in by the caller, together with whatever connection the caller
' has already set on it. Every write first checks the session's data-viewer flag; if it is set,
' the method shows a message box and returns without touching the database. Errors are rethrown as
' new exceptions whose message begins with the class and method name.
Imports System.XML
Imports IxlaVik.BRITEREXComponents.CAMFADO.AMFADOType

Public Class CRecurrences

    Private oSession As CSession
    ''' <summary>
    ''' Session that supplies the connection, the AdoMode and the IsUserConnected and IsDataViewer
    ''' checks; only the session-taking constructor assigns it.
    ''' </summary>
    Private m_Session As CSession

    Public Sub New()
        ' Always throws, so a CRecurrences can only be created through the overload that takes a
        ' session.
        Throw New System.Exception("CRecurrences New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' Requires a session whose user is connected. A disconnected session, or a Nothing session
    ''' (which fails on the IsUserConnected call), ends in an exception carrying the "CRecurrences
    ''' New: " prefix.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If Not m_Session.IsUserConnected Then Throw New System.Exception("CRecurrences New: User is not connected")
        Catch ex As Exception
            Throw New Exception("CRecurrences New: " & ex.Message)
        End Try
    End Sub

    ' Loads the recurrence with the given ID, or returns Nothing if there is none
    Public Function Load(ByVal RecurrenceID As Long) As CRecurrence
        ' The command is built for the session's AdoMode, and every parameter type below is
        ' obtained from this same command through GetAdoType.
        Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
        Dim RS As Object
        Try
            ' Starting from Nothing means that an ID with no matching row returns Nothing instead
            ' of raising an error.
            Load = Nothing
            oCmd.Connection = m_Session.Connect2Database
            oCmd.CommandText = "SELECT * FROM Recurrences WHERE REC_ID=?"
            oCmd.Parameters.Add("ID", oCmd.GetAdoType(briterexBigInt)).Value = RecurrenceID
            RS = oCmd.ExecuteReader
            ' Only the first returned row is used; any further rows with the same REC_ID would be
            ' ignored.
            If RS.Read Then
                Load = New CRecurrence
                ' GetValuesFromRS copies the reader's current row into the new CRecurrence, so it
                ' must run before the reader is closed below.
                Load.GetValuesFromRS(RS)
            End If
            RS.Close()
        Catch ex As Exception
            Load = Nothing
            Throw New Exception("CRecurrences Load: " & ex.Message)
        Finally
            oCmd = Nothing
            RS = Nothing
        End Try
    End Function


    ' Adds a new recurrence to the Recurrences table and returns its Recurrence ID
    Public Function Add(ByRef oRC As CRecurrence) As Long

        Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                ' Exiting here leaves the Long result at its default, so a data viewer's call
                ' returns 0 rather than a real ID.
                Exit Function
            Else
                'insert all values
                oCmd.Connection = m_Session.Connect2Database
                ' REC_ID is left out of the column list because the database assigns it; its value
                ' is read back after the insert.
                oCmd.CommandText = "INSERT INTO Recurrences(REC_Type, REC_EndDate, REC_OccurencesNo, REC_Options1, REC_Options2, REC_SubType, REC_Day, REC_WeekNumber, REC_Month) VALUES(?, ? , ?, ?, ?, ?, ?, ?, ?)"
                ' The ? placeholders are filled by position. The nine Add calls must therefore
                ' follow the column order in the INSERT: type, end date, occurrences, options 1
                ' and 2, subtype, day, week number, month.
                oCmd.Parameters.Add("RType", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.RType
                oCmd.Parameters.Add("EndDate", oCmd.GetAdoType(briterexDate)).Value = oRC.EndDate
                oCmd.Parameters.Add("OccurencesNo", oCmd.GetAdoType(briterexBigInt)).Value = oRC.OccurencesNo
                oCmd.Parameters.Add("Options1", oCmd.GetAdoType(briterexBigInt)).Value = oRC.Options1
                oCmd.Parameters.Add("Options2", oCmd.GetAdoType(briterexBigInt)).Value = oRC.Options2
                oCmd.Parameters.Add("SubType", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.SubType
                oCmd.Parameters.Add("Day", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.Day
                oCmd.Parameters.Add("WeekNumber", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.WeekNumber
                oCmd.Parameters.Add("Month", oCmd.GetAdoType(briterexSmallInt)).Value = oRC._Month
                oCmd.ExecuteNonQuery()
                ' The insert's parameters are cleared because the identity query that follows
                ' takes none and reuses the same command.
                oCmd.Parameters.Clear()
                ' @@IDENTITY returns the last identity value generated on this connection. For
                ' that reason it must run on the same command's connection directly after the
                ' insert.
                oCmd.CommandText = "SELECT @@IDENTITY"
                ' ExecuteScalar returns an Object; assigning it to the Long result converts it
                ' implicitly, for example a returned value of 42 becomes the ID 42.
                Add = oCmd.ExecuteScalar
                ' Writing the new ID back into oRC lets later Update or Delete calls on this
                ' object address the inserted row.
                oRC.ID = Add
                ' Flags are reset only after the insert and the ID read-back have both succeeded.
                oRC.ResetFlags()
            End If
        Catch ex As Exception
            Add = 0
            Throw New Exception("CRecurrences Add: " & ex.Message)
        End Try
    End Function


    ' Adds a new recurrence to the Recurrences table with the given command and returns its Recurrence ID
    Public Function Add(ByRef oRC As CRecurrence, ByVal oCommand As CAMFADO.Command) As Long

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                Exit Function
            Else
                'insert all values
                oCommand.CommandText = "INSERT INTO Recurrences(REC_Type, REC_EndDate, REC_OccurencesNo, REC_Options1, REC_Options2, REC_SubType, REC_Day, REC_WeekNumber, REC_Month) VALUES(?, ? , ?, ?, ?, ?, ?, ?, ?)"
                ' No connection is set here; the caller's command must already have one. Clearing
                ' first removes parameters left over from an earlier statement, which would
                ' otherwise shift the positional binding of the nine values added below.
                oCommand.Parameters.Clear()
                oCommand.Parameters.Add("RType", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.RType
                oCommand.Parameters.Add("EndDate", oCommand.GetAdoType(briterexDate)).Value = oRC.EndDate
                oCommand.Parameters.Add("OccurencesNo", oCommand.GetAdoType(briterexBigInt)).Value = oRC.OccurencesNo
                oCommand.Parameters.Add("Options1", oCommand.GetAdoType(briterexBigInt)).Value = oRC.Options1
                oCommand.Parameters.Add("Options2", oCommand.GetAdoType(briterexBigInt)).Value = oRC.Options2
                oCommand.Parameters.Add("SubType", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.SubType
                oCommand.Parameters.Add("Day", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.Day
                oCommand.Parameters.Add("WeekNumber", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.WeekNumber
                oCommand.Parameters.Add("Month", oCommand.GetAdoType(briterexSmallInt)).Value = oRC._Month
                oCommand.ExecuteNonQuery()
                oCommand.Parameters.Clear()
                ' The identity is read on the caller's command, so it reflects the last insert
                ' made on that command's connection.
                oCommand.CommandText = "SELECT @@IDENTITY"
                Add = oCommand.ExecuteScalar
                oRC.ID = Add
                oRC.ResetFlags()
            End If
        Catch ex As Exception
            Add = 0
            Throw New Exception("CRecurrences Add: " & ex.Message)
        End Try
    End Function


    Public Function Update(ByRef oRC As CRecurrence) As Long

        Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
        Try

            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                ' For a data viewer no statement runs and oRC's flags are left as they were.
                Exit Function
            Else
                oCmd.Connection = m_Session.Connect2Database
                oCmd.CommandText = "UPDATE Recurrences SET REC_Type=?, REC_EndDate=?, REC_OccurencesNo=?, REC_Options1=?, REC_Options2=?, REC_SubType=?, REC_Day=?, REC_WeekNumber=?, REC_Month=? WHERE REC_ID=?"
                oCmd.Parameters.Add("RType", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.RType
                oCmd.Parameters.Add("EndDate", oCmd.GetAdoType(briterexDate)).Value = oRC.EndDate
                oCmd.Parameters.Add("OccurencesNo", oCmd.GetAdoType(briterexBigInt)).Value = oRC.OccurencesNo
                oCmd.Parameters.Add("Options1", oCmd.GetAdoType(briterexBigInt)).Value = oRC.Options1
                oCmd.Parameters.Add("Options2", oCmd.GetAdoType(briterexBigInt)).Value = oRC.Options2
                oCmd.Parameters.Add("SubType", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.SubType
                oCmd.Parameters.Add("Day", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.Day
                oCmd.Parameters.Add("WeekNumber", oCmd.GetAdoType(briterexSmallInt)).Value = oRC.WeekNumber
                oCmd.Parameters.Add("Month", oCmd.GetAdoType(briterexSmallInt)).Value = oRC._Month
                ' The ID is added last because its placeholder is the last one in the statement,
                ' in the WHERE clause after the nine SET columns.
                oCmd.Parameters.Add("ID", oCmd.GetAdoType(briterexBigInt)).Value = oRC.ID
                ' If no row has this ID, the UPDATE changes nothing and no error is raised here,
                ' yet the flags are still reset.
                oCmd.ExecuteNonQuery()
                oRC.ResetFlags()
            End If
        Catch ex As Exception
            Throw New Exception("CRecurrences Update: " & ex.Message)
        End Try
    End Function


    Public Sub Update(ByRef oRC As CRecurrence, ByVal oCommand As CAMFADO.Command)

        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                Exit Sub
            Else
                oCommand.CommandText = "UPDATE Recurrences SET REC_Type=?, REC_EndDate=?, REC_OccurencesNo=?, REC_Options1=?, REC_Options2=?, REC_SubType=?, REC_Day=?, REC_WeekNumber=?, REC_Month=? WHERE REC_ID=?"
                ' The caller's command is reused with its existing connection, and its parameter
                ' list is emptied before binding the ten positional values.
                oCommand.Parameters.Clear()
                oCommand.Parameters.Add("RType", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.RType
                oCommand.Parameters.Add("EndDate", oCommand.GetAdoType(briterexDate)).Value = oRC.EndDate
                oCommand.Parameters.Add("OccurencesNo", oCommand.GetAdoType(briterexBigInt)).Value = oRC.OccurencesNo
                oCommand.Parameters.Add("Options1", oCommand.GetAdoType(briterexBigInt)).Value = oRC.Options1
                oCommand.Parameters.Add("Options2", oCommand.GetAdoType(briterexBigInt)).Value = oRC.Options2
                oCommand.Parameters.Add("SubType", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.SubType
                oCommand.Parameters.Add("Day", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.Day
                oCommand.Parameters.Add("WeekNumber", oCommand.GetAdoType(briterexSmallInt)).Value = oRC.WeekNumber
                oCommand.Parameters.Add("Month", oCommand.GetAdoType(briterexSmallInt)).Value = oRC._Month
                oCommand.Parameters.Add("ID", oCommand.GetAdoType(briterexBigInt)).Value = oRC.ID
                oCommand.ExecuteNonQuery()
                ' As in the other Update, the flags are reset once ExecuteNonQuery returns,
                ' whether or not a row matched.
                oRC.ResetFlags()
            End If
        Catch ex As Exception
            Throw New Exception("CRecurrences Update: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row with the given REC_ID using a command built on the session's connection. An
    ''' ID with no row deletes nothing without an error, and a data viewer gets the message box and
    ''' no deletion.
    ''' </summary>
    Public Function Delete(ByVal RecurrenceID As Long)
        Dim oCmd As New CAMFADO.Command(m_Session.AdoMode)
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                Exit Function
            Else

                oCmd.Connection = m_Session.Connect2Database
                oCmd.CommandText = "DELETE FROM Recurrences WHERE REC_ID=?"
                oCmd.Parameters.Add("ID", oCmd.GetAdoType(briterexBigInt)).Value = RecurrenceID
                ' Only the Recurrences row is deleted here; nothing in this method touches other
                ' tables.
                oCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw New Exception("CRecurrences Delete: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same deletion, but run on the caller's command and its existing connection instead of a new
    ''' one.
    ''' </summary>
    Public Function Delete(ByVal RecurrenceID As Long, ByVal oCommand As CAMFADO.Command)
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                Exit Function
            Else

                oCommand.CommandText = "DELETE FROM Recurrences WHERE REC_ID=?"
                ' Parameters from any earlier statement on the shared command are cleared so that
                ' the single ID value binds to the only placeholder.
                oCommand.Parameters.Clear()
                oCommand.Parameters.Add("ID", oCommand.GetAdoType(briterexBigInt)).Value = RecurrenceID
                oCommand.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw New Exception("CRecurrences Delete: " & ex.Message)
        End Try
    End Function
End Class
