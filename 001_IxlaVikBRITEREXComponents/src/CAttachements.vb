' Reads, inserts, updates and deletes rows of the Attachements table on behalf of a connected
' session, moving values between the table columns and CAttachement objects. Each write operation
' comes in two forms: one builds its own command on the session's connection, the other reuses a
' command object the caller passes in, so several operations can share one command and connection.
' Every write first checks the session's data-viewer flag and, if it is set, shows a message box
' and returns without touching the database. Errors are caught and rethrown with the method name
' prefixed to the message.
Imports IxlaVik.CAMFADO
Public Class CAttachements
Inherits CAMFCollection
    ''' <summary>
    ''' Set only by the constructor; supplies the ADO mode, the database connection and the rights
    ''' flags used by every method.
    ''' </summary>
    Private m_Session As CSession

    Public Sub New()
        ' Always throws, so an instance can only be created with a session.
        Throw New Exception("CAttachements New: Invalid constructor call - use Session object ")
    End Sub
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            ' The exception thrown here is caught by the Catch below and wrapped again, so the
            ' message carries the prefix twice. A Nothing session fails the same way, with a
            ' null-reference message.
            If m_Session.IsUserConnected = False Then
                Throw New Exception("CAttachements New: User is not connected")
            End If
        Catch ex As Exception
            Throw New Exception("CAttachements New: " & ex.Message)
        End Try
    End Sub
    'performs basic select on the attachements 
    Public Function Load(ByVal lngAttachementID As Long) As CAttachement
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim RS As Object
        Try
            'initialize the attachement
            Load = Nothing
            
            oCommand.Connection = m_Session.Connect2Database

            oCommand.CommandText = "SELECT * FROM Attachements WHERE ATC_ID=?"

            ' The query uses positional ? markers, so parameters must be added in the same order
            ' as the markers appear; the name given here is only a label.
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngAttachementID

            RS = oCommand.ExecuteReader

            ' Load stays Nothing when no row matches. If more than one row came back, only the
            ' first would be read.
            If RS.Read() Then
                Load = New CAttachement
                Load.GetValuesFromRS(RS)
            End If

            RS.Close()
        Catch ex As Exception
            Load = Nothing
            Throw New Exception("CAttachements Load: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function
    Public Function Add(ByVal oAttachement As CAttachement) As Long
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim lngAttachementID As Long
        Try
            ' When the session is a data viewer, the function exits with its default result of 0
            ' and raises no exception, so callers get 0 with no error.
            If m_Session.IsDataViewer Then MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM") : Exit Function

            oCommand.Connection = m_Session.Connect2Database

            oCommand.CommandText = "INSERT INTO Attachements (ATC_Name,ATC_DocType,ATC_Description,ATC_FileName,ATC_Content) VALUES (?,?,?,?,?) "
            oCommand.Parameters.Clear()

            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.Name
            oCommand.Parameters.Add("DocType", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.DocType
            oCommand.Parameters.Add("Description", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oAttachement.Description
            oCommand.Parameters.Add("FileName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.FileName
            oCommand.Parameters.Add("Content", oCommand.GetAdoType(AMFADOType.briterexBinary)).Value = oAttachement.Content

            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()
            ' @@IDENTITY returns the last identity value generated on this connection, so it must
            ' run on the same connection straight after the INSERT. Another insert on that
            ' connection in between would return the wrong ID.
            oCommand.CommandText = "SELECT @@IDENTITY"

            ' For example, if the new row received identity 57, the attachment's ID becomes 57 and
            ' its flags are reset, so the object now matches the stored row. The same 57 is
            ' returned.
            lngAttachementID = CLng(oCommand.ExecuteScalar)
            oAttachement.ID = lngAttachementID
            oAttachement.ResetFlags()
            Add = lngAttachementID
        Catch ex As Exception
            Add = 0
            Throw New Exception("CAttachement Add: " & ex.Message)
        End Try
    End Function



    Public Function Add(ByVal oAttachement As CAttachement, ByVal oCommand As Object) As Long
        Dim lngAttachementID As Long
        Try
            If m_Session.IsDataViewer Then MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM") : Exit Function

            oCommand.CommandText = "INSERT INTO Attachements (ATC_Name,ATC_DocType,ATC_Description,ATC_FileName,ATC_Content) VALUES (?,?,?,?,?) "
            ' Clearing first drops any parameters left on the shared command by an earlier call.
            ' Otherwise they would shift the positional markers.
            oCommand.Parameters.Clear()

            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.Name
            oCommand.Parameters.Add("DocType", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.DocType
            oCommand.Parameters.Add("Description", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oAttachement.Description
            oCommand.Parameters.Add("FileName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.FileName
            oCommand.Parameters.Add("Content", oCommand.GetAdoType(AMFADOType.briterexBinary)).Value = oAttachement.Content
            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()
            oCommand.CommandText = "SELECT @@IDENTITY"

            lngAttachementID = CLng(oCommand.ExecuteScalar)
            oAttachement.ID = lngAttachementID
            oAttachement.ResetFlags()
            Add = lngAttachementID
        Catch ex As Exception
            Add = 0
            Throw New Exception("CAttachement Add: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type and never assigned, so the function returns Nothing. Only
    ''' exceptions or the data-viewer message signal a failed write.
    ''' </summary>
    Public Function Update(ByVal oAttachement As CAttachement)
        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM") : Exit Function

            oCommand.Connection = m_Session.Connect2Database
            oCommand.CommandText = "UPDATE Attachements SET ATC_Name=?,ATC_DocType=?,ATC_Description=?,ATC_FileName=?,ATC_Content=? WHERE ATC_ID=?"

            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.Name
            oCommand.Parameters.Add("DocType", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.DocType
            oCommand.Parameters.Add("Description", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oAttachement.Description
            oCommand.Parameters.Add("FileName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.FileName
            ' The content is bound as long binary here, whereas Add binds it as binary.
            oCommand.Parameters.Add("Content", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = oAttachement.Content
            ' ID is added last because its marker, in the WHERE clause, comes after the five SET
            ' markers.
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oAttachement.ID
            oCommand.ExecuteNonQuery()
            ' Flags are reset only after the UPDATE runs without error. If an exception occurs,
            ' they keep their previous state.
            oAttachement.ResetFlags()
        Catch ex As Exception
            Throw New Exception("CAttachement Update: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's command the same way as the Add overload. The command's connection is
    ''' not set here, so it must already be open and assigned.
    ''' </summary>
    Public Function Update(ByVal oAttachement As CAttachement, ByVal oCommand As Object)
        Try
            If m_Session.IsDataViewer Then MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM") : Exit Function

            oCommand.CommandText = "UPDATE Attachements SET ATC_Name=?,ATC_DocType=?,ATC_Description=?,ATC_FileName=?,ATC_Content=? WHERE ATC_ID=?"

            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("Name", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.Name
            oCommand.Parameters.Add("DocType", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.DocType
            oCommand.Parameters.Add("Description", oCommand.GetAdoType(AMFADOType.briterexLongVarChar)).Value = oAttachement.Description
            oCommand.Parameters.Add("FileName", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = oAttachement.FileName
            oCommand.Parameters.Add("Content", oCommand.GetAdoType(AMFADOType.briterexLongVarBinary)).Value = oAttachement.Content
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = oAttachement.ID
            oCommand.ExecuteNonQuery()
            oAttachement.ResetFlags()
        Catch ex As Exception
            Throw New Exception("CAttachement Update: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' If no row has the given ID, the DELETE affects nothing and this method raises no error.
    ''' </summary>
    Public Sub Delete(ByVal lngAttachementID As Long)

        Dim oCommand As New CAMFADO.Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM") : Exit Sub

            oCommand.Connection = m_Session.Connect2Database

            oCommand.CommandText = "DELETE FROM Attachements WHERE ATC_ID=?"

            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngAttachementID
            oCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("CAttachements Delete: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Leaves the caller's command holding the DELETE text and the single ID parameter after it
    ''' returns.
    ''' </summary>
    Public Sub Delete(ByVal lngAttachementID As Long, ByVal oCommand As Object)

        Try
            If m_Session.IsDataViewer Then MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM") : Exit Sub

            oCommand.CommandText = "DELETE FROM Attachements WHERE ATC_ID=?"

            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = lngAttachementID
            oCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("CAttachements Delete: " & ex.Message)
        End Try

    End Sub

End Class
