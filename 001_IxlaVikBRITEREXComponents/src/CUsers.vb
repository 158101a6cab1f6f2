Option Explicit On 
Imports IxlaVik.CAMFADO
'---------------------------------------------------------------------------------------
' Module    : CUsers
' DateTime  : 2000/10/31 03:44
' Purpose   : Users management (Collection of Users)
'---------------------------------------------------------------------------------------

Public Class CUsers
    Inherits CAMFCollection

    '---------------------------------------------------------------------------------------
    ' DateTime  : 2000/11/09 03:35
    ' Purpose   : The owner (parent) session for the actual collection of object
    '---------------------------------------------------------------------------------------
    '
    Private m_Session As CSession

    '---------------------------------------------------------------------------------------
    ' Procedure : New
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:48
    ' Purpose   : Initializes CUsers class  - please use New with parameters
    '             The user must be authenticated before coming to this step
    '---------------------------------------------------------------------------------------
    '
    Public Sub New()

        Throw New Exception("CUsers New: Invalid constructor call - use Session object ")

    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : New
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:48
    ' Purpose   : Initializes CUsers class
    '---------------------------------------------------------------------------------------
    '
    Public Sub New(ByRef oSession As CSession)
        '
        Try
            ' Save parent Session
            m_Session = oSession

            If Not m_Session.IsUserConnected Then
                Throw New Exception("CUsers New: User is not connected")
            End If
        Catch Ex As Exception
            Throw New Exception("CUsers New: " & Ex.Message)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : Load
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:48
    ' Purpose   : Select one user from Users table - you access it with the index
    '---------------------------------------------------------------------------------------
    '
    Public Function Load(ByVal UserID As Long) As CUser

        ' ADO object data access
        Dim cmd As New Command(m_Session.AdoMode)
        Dim objRS As Object
        Dim oUser As CUser
        Try
            ' Initializes the output value
            oUser = Nothing
            With cmd
                .Connection = m_Session.Connect2Database
                .CommandText = "SELECT * FROM Users WHERE USR_ID=?"

                ' Assign parameter values and types
                .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = UserID

                ' Execute and initialize results
                objRS = .ExecuteReader

                ' Verify if any record was found
                If objRS.Read Then
                    oUser = New CUser
                    oUser.GetValuesFromRS(objRS)
                End If
                objRS.Close()
            End With

        Catch Ex As Exception
            oUser = Nothing
            Throw New Exception("CUsers GetUser: " & Ex.Message)
        Finally
            cmd = Nothing
            objRS = Nothing
        End Try
        Load = oUser
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Add
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:51
    ' Purpose   : Insert the user in the table Users
    '---------------------------------------------------------------------------------------
    '
    Public Function Add(ByRef oUser As CUser) As Long

        ' ADO object data access
        Dim cmd As New Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                ' Notify user that there is no permissions to insert/edit this data
                MsgBox("You don't have rights to insert/edit data", vbApplicationModal + vbExclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' Assign the current connection
            cmd.Connection = m_Session.Connect2Database

            ' Setup SQL statements with the corresponding ADO data formats for each parameter
            cmd.CommandText = "INSERT INTO Users(USR_Name, USR_Password, USR_FullName, USR_Rights, USR_Email, USR_DateLastUpdated, USR_CreationDate) VALUES(?, ? , ?, ?, ?, ?, ?)"
            cmd.Parameters.Add("Name", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.Name
            cmd.Parameters.Add("Password", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.Password
            cmd.Parameters.Add("FullName", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.FullName
            cmd.Parameters.Add("Rights", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = oUser.Rights
            cmd.Parameters.Add("Email", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.Email
            cmd.Parameters.Add("LastUpdate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = Now()
            cmd.Parameters.Add("CreationDate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = oUser.CreationDate

            cmd.ExecuteNonQuery()

            ' Return the ID generated for this user
            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT @@IDENTITY"
            Add = CInt(cmd.ExecuteScalar)
            oUser.ID = Add

            ' Reset all flags and pointers
            oUser.ResetFlags()

        Catch Ex As Exception
            Add = 0
            Throw New Exception("CUsers Add: " & Ex.Message)
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Update
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:51
    ' Purpose   : Update one user into the Users table
    '---------------------------------------------------------------------------------------
    '
    Public Function Update(ByRef oUser As CUser) As Long

        Dim cmd As New Command(m_Session.AdoMode)

        Try
            If m_Session.IsDataViewer Then
                ' Notify user that there is no permissions to insert/edit this data
                MsgBox("You don't have rights to insert/edit data", vbApplicationModal + vbExclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            ' Assign the current connection
            cmd.Connection = m_Session.Connect2Database

            ' Setup SQL statements with the corresponding ADO data formats for each parameter
            cmd.CommandText = "UPDATE Users SET USR_Name=?, USR_Password=?, USR_FullName=?, USR_Rights=?, USR_Email=?, USR_DateLastUpdated=? WHERE USR_ID=?"
            ' Assign parameters for our SQL statement
            cmd.Parameters.Add("Name", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.Name
            cmd.Parameters.Add("Password", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.Password
            cmd.Parameters.Add("FullName", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.FullName
            cmd.Parameters.Add("Rights", cmd.GetAdoType(AMFADOType.briterexInteger)).Value = oUser.Rights
            cmd.Parameters.Add("Email", cmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oUser.Email
            cmd.Parameters.Add("LastUpdate", cmd.GetAdoType(AMFADOType.briterexDate)).Value = Now()
            cmd.Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oUser.ID

            ' Execute
            cmd.ExecuteNonQuery()

            ' Reset object and control flags
            oUser.ResetFlags()

        Catch Ex As Exception
            Throw New Exception("CUsers Edit: " & Ex.Message)
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Delete
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:51
    ' Purpose   : Delete one user from the table Users
    '---------------------------------------------------------------------------------------
    '
    Public Function Delete(ByVal lngUserID As Long)
        ' ADO object data access
        Dim cmd As New Command(m_Session.AdoMode)
        Try
            If m_Session.IsDataViewer Then
                ' Notify user that there is no permissions to insert/edit this data
                MsgBox("You don't have rights to insert/edit data", vbApplicationModal + vbExclamation, "BRITEREX Daily Planner and PIM")
                Exit Function
            End If

            With cmd
                ' Assign the current connection
                .Connection = m_Session.Connect2Database
                .CommandText = "DELETE FROM Users WHERE USR_ID=?"
                .Parameters.Add("ID", cmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngUserID
                .ExecuteNonQuery()

            End With

        Catch Ex As Exception
            Throw New Exception("CUsers DeleteUser: " & Ex.Message)
        Finally
            cmd = Nothing
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : LoadUsersWithCriteria
    ' Access    : Public
    ' DateTime  : 2000/10/31 03:53
    ' Purpose   : Select all Users with this criteria
    '             strCriteria is the SQL clause.
    '---------------------------------------------------------------------------------------
    '
    Public Function LoadUsersWithCriteria(ByRef strCriteria As String) As Boolean

        ' ADO object data access
        Dim cmd As New Command(m_Session.AdoMode)
        Dim objRS As Object
        Dim strSQL As String
        Dim oUser As CUser
        Try
            With cmd
                ' Assign the current connection and build the query
                .Connection = m_Session.Connect2Database
                strSQL = "SELECT * FROM Users"
                If strCriteria <> "" Then
                    strSQL = strSQL & " WHERE " & strCriteria
                End If
                .CommandText = strSQL

                ' Execute and initialize results
                objRS = .ExecuteReader

                ' Delete current collection items
                Me.Clear()

                ' Read all users
                With objRS
                    Do While .Read
                        oUser = New CUser
                        oUser.GetValuesFromRS(objRS)
                        Me.AddToCollection(oUser)
                    Loop
                End With
                objRS.Close()

            End With

            LoadUsersWithCriteria = True

        Catch Ex As Exception
            LoadUsersWithCriteria = False
            Throw New Exception("CUsers LoadUsersWithCriteria: " & Ex.Message)
        Finally
            cmd = Nothing
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : GetUserID4Name
    ' Access    : Public
    ' DateTime  : 2000/11/09 04:42
    ' Purpose   : Retrieves one user's ID  based on one login/connect name
    '---------------------------------------------------------------------------------------
    '
    Public Function GetUserID4Name(ByRef strConnectName As String) As Long

        ' ADO object data access
        Dim cmd As New Command(m_Session.AdoMode)
        Dim objRS As Object

        Try
            ' Initializes the output value
            GetUserID4Name = 0
            With cmd
                .Connection = m_Session.Connect2Database
                .CommandText = "SELECT * FROM Users WHERE USR_Name=?"

                ' Assign parameter values and types
                .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexVarChar)).Value = strConnectName

                ' Execute and initialize results
                objRS = .ExecuteReader

                ' Verify if any record was found
                If objRS.Read Then
                    GetUserID4Name = NVL(objRS.Item("USR_ID"), 0)
                End If
                objRS.Close()
            End With

        Catch Ex As Exception
            GetUserID4Name = 0
            Throw New Exception("CUsers GetUserID4Name: " & Ex.Message)
        Finally
            cmd = Nothing
            objRS = Nothing
        End Try

    End Function

End Class
