' Reads, inserts, updates and deletes rows of the Notifications table for one connected session,
' moving values between a CNotification object and positional "?" SQL parameters. Each operation
' has two forms. One builds its own CAMFADO.Command on the session's connection. The other reuses
' a command object from the caller, so several statements can run on a connection the caller
' controls. After a successful write the notification's flags are reset, and inserts also store
' the new key on the object. Every failure is rethrown as a plain Exception whose message is
' prefixed with the class and method name.
Imports IxlaVik.AMFADO


Public Class CNotifications
    Inherits CAMFCollection

    ''' <summary>
    ''' Supplies the ADO mode, the database connection and the data-viewer check used by the
    ''' methods; it is set only by the session constructor.
    ''' </summary>
    Private m_Session As CSession

    ''' <summary>
    ''' Always throws, so no instance can exist without a session.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CNotifications New: Invalid constructor call - use Session object ")
    End Sub

    ''' <summary>
    ''' A Nothing session fails on the IsUserConnected access and is rewrapped like the
    ''' not-connected case; the inner message is already prefixed, so the text becomes
    ''' "CNotifications New: CNotifications New: User is not connected".
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If Not m_Session.IsUserConnected Then
                Throw New Exception("CNotifications New: User is not connected")
            End If
        Catch e As Exception
            Throw New Exception("CNotifications New: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has the given ID instead of throwing; only the first row read is
    ''' copied into the new CNotification.
    ''' </summary>
    Overloads Function Load(ByVal NotificationID As Long) As CNotification
        Dim rs As Object
        Dim oCmd As CAMFADO.Command
        Dim oNTF As CNotification

        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oNTF = Nothing

            oCmd.Connection = m_Session.Connect2Database
            oCmd.CommandText = "SELECT * FROM Notifications WHERE NTF_ID=?"
            ' The ID is bound as a big integer to match the Long key used by Update and Delete.
            oCmd.Parameters.Add("NTF_ID", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = NotificationID
            rs = oCmd.ExecuteReader()
            If rs.Read Then
                oNTF = New CNotification
                oNTF.GetValuesFromRS(rs)
            End If
            rs.Close()
            Load = oNTF
        Catch e As Exception
            oNTF = Nothing
            Throw New Exception("CNotifications Load: " & e.Message)
        Finally
            oCmd = Nothing
            rs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own command on the session connection; the insert and the identity query share
    ''' that command and so the same connection.
    ''' </summary>
    Public Function Add(ByRef oNTF As CNotification) As Long
        Dim oCmd As CAMFADO.Command
        Dim lngNewID As Long

        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCmd.Connection = m_Session.Connect2Database
            oCmd.CommandText = "INSERT INTO Notifications(NTF_Subject, NTF_Message," & _
                " NTF_Email, NTF_CC, NTF_BCC, NTF_Type, NTF_SendingDate, NTF_Status)" & _
                " VALUES(?, ? , ?, ?, ?, ?, ?, ?)"

            ' Placeholders are positional, so these eight Add calls must stay in the same order as
            ' the column list; the names are only labels.
            oCmd.Parameters.Add("Subject", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Subject
            oCmd.Parameters.Add("Message", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oNTF.Message
            oCmd.Parameters.Add("Email", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Email
            oCmd.Parameters.Add("CC", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.CC
            oCmd.Parameters.Add("BCC", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.BCC
            oCmd.Parameters.Add("NType", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.NType
            oCmd.Parameters.Add("SendingDate", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oNTF.SendingDate
            oCmd.Parameters.Add("Status", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.Status
            oCmd.ExecuteNonQuery()
            ' The eight insert parameters are removed so they are not sent with the identity
            ' query, which has no placeholders.
            oCmd.Parameters.Clear()

            ' @@IDENTITY is the last identity value generated on the current connection, so it
            ' must run on the same command and connection as the insert.
            oCmd.CommandText = "SELECT @@IDENTITY"
            lngNewID = CLng(oCmd.ExecuteScalar)
            oNTF.ID = lngNewID
            ' Reached only after both statements succeed, so on failure the object's ID and flags
            ' keep their earlier values.
            oNTF.ResetFlags()
            Add = lngNewID
        Catch e As Exception
            Add = 0
            Throw New Exception("CNotifications Add: " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' The caller's command must already have a connection. Its old parameters are cleared first.
    ''' On return it holds the identity query text and no parameters.
    ''' </summary>
    Public Function Add(ByRef oNTF As CNotification, ByVal oCommand As Object) As Long
        Dim lngNewID As Long

        Try
            oCommand.CommandText = "INSERT INTO Notifications(NTF_Subject, NTF_Message," & _
                " NTF_Email, NTF_CC, NTF_BCC, NTF_Type, NTF_SendingDate, NTF_Status)" & _
                " VALUES(?, ? , ?, ?, ?, ?, ?, ?)"

            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("Subject", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Subject
            oCommand.Parameters.Add("Message", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oNTF.Message
            oCommand.Parameters.Add("Email", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Email
            oCommand.Parameters.Add("CC", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.CC
            oCommand.Parameters.Add("BCC", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.BCC
            oCommand.Parameters.Add("NType", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.NType
            oCommand.Parameters.Add("SendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oNTF.SendingDate
            oCommand.Parameters.Add("Status", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.Status
            oCommand.ExecuteNonQuery()

            oCommand.Parameters.Clear()
            oCommand.CommandText = "SELECT @@IDENTITY"
            lngNewID = CLng(oCommand.ExecuteScalar)
            oNTF.ID = lngNewID
            oNTF.ResetFlags()

            Add = lngNewID
        Catch e As Exception
            Add = 0
            Throw New Exception("CNotifications Add: " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Binds the same eight values as Add plus the ID, all by position.
    ''' </summary>
    Public Function Update(ByRef oNTF As CNotification) As Long
        Dim oCmd As CAMFADO.Command

        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCmd.Connection = m_Session.Connect2Database
            oCmd.CommandText = "UPDATE Notifications SET NTF_Subject=?, NTF_Message=?," & _
                " NTF_Email=?, NTF_CC=?, NTF_BCC=?, NTF_Type=?," & _
                " NTF_SendingDate=?, NTF_Status=? WHERE NTF_ID=?"
            oCmd.Parameters.Add("Subject", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Subject
            oCmd.Parameters.Add("Message", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oNTF.Message
            oCmd.Parameters.Add("Email", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Email
            oCmd.Parameters.Add("CC", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.CC
            oCmd.Parameters.Add("BCC", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.BCC
            oCmd.Parameters.Add("NType", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.NType
            oCmd.Parameters.Add("SendingDate", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oNTF.SendingDate
            oCmd.Parameters.Add("Status", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.Status
            ' The ID goes last because the WHERE placeholder follows the eight SET placeholders.
            oCmd.Parameters.Add("ID", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oNTF.ID
            oCmd.ExecuteNonQuery()
            ' An ID that matches no row updates nothing and raises no error, yet the flags are
            ' still reset.
            oNTF.ResetFlags()
        Catch e As Exception
            Throw New Exception("CNotifications Update: " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same statement and binding order as the self-contained Update, but it runs on the caller's
    ''' command after clearing whatever parameters it carried.
    ''' </summary>
    Public Sub Update(ByRef oNTF As CNotification, ByVal oCommand As Object)
        Try
            oCommand.CommandText = "UPDATE Notifications SET NTF_Subject=?, NTF_Message=?," & _
                " NTF_Email=?, NTF_CC=?, NTF_BCC=?, NTF_Type=?," & _
                " NTF_SendingDate=?, NTF_Status=? WHERE NTF_ID=?"

            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("Subject", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Subject
            oCommand.Parameters.Add("Message", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexLongVarChar)).Value = oNTF.Message
            oCommand.Parameters.Add("Email", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.Email
            oCommand.Parameters.Add("CC", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.CC
            oCommand.Parameters.Add("BCC", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = oNTF.BCC
            oCommand.Parameters.Add("NType", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.NType
            oCommand.Parameters.Add("SendingDate", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexDate)).Value = oNTF.SendingDate
            oCommand.Parameters.Add("Status", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexInteger)).Value = oNTF.Status
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = oNTF.ID
            oCommand.ExecuteNonQuery()
            oNTF.ResetFlags()
        Catch e As Exception
            Throw New Exception("CNotifications Update: " & e.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Data-viewer sessions get a message box and leave before any connection is opened or
    ''' statement runs, returning normally without an exception.
    ''' </summary>
    Public Function Delete(ByVal NotificationID As Long)
        Dim oCmd As CAMFADO.Command

        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            oCmd.Connection = m_Session.Connect2Database
            ' Deleting an ID that does not exist affects zero rows and raises no error.
            oCmd.CommandText = "DELETE FROM Notifications WHERE NTF_ID=?"
            oCmd.Parameters.Add("ID", oCmd.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = NotificationID
            oCmd.ExecuteNonQuery()
        Catch e As Exception
            Throw New Exception("CNotifications Delete: " & e.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes the same data-viewer check as the other Delete, then runs the delete on the caller's
    ''' command.
    ''' </summary>
    Public Function Delete(ByVal NotificationID As Long, ByVal oCommand As Object) As Boolean
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If
            oCommand.CommandText = "DELETE FROM Notifications WHERE NTF_ID=?"
            ' The clear comes after the text is set. Clear touches only the parameter list, so
            ' this order has no effect, but it must come before the ID is added.
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = NotificationID
            oCommand.ExecuteNonQuery()
        Catch e As Exception
            Throw New Exception("CNotifications Delete: " & e.Message)
        End Try
    End Function

End Class
