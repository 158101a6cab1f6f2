' Adds contact-list and contact lookup operations to CContacts: renaming and deleting rows of
' lstContactLists, turning a default-phone code into a label, and loading a contact by email. Each
' database method runs parameterized SQL through a CAMFADO.Command whose positional ? markers are
' filled in the order parameters are added. Any failure is rethrown as a new Exception whose
' message is prefixed with the class and method name.
Option Strict Off
Option Explicit On 

Imports System

Partial Public Class CContacts
	Inherits CAMFCollection
	
	''' <summary>
	''' Runs on a command the caller supplies with its connection already set. Clearing Parameters
	''' first lets the same command be reused across calls without stale values.
	''' </summary>
	Private Sub UpdateContactList(ByVal ContactListID As Long, ByVal ContactListName As String, ByVal oCommand As Object)
        Dim sSQL As String
        Try

            sSQL = "Update lstContactLists SET CL_Name=? WHERE  CL_ID=?"
            oCommand.CommandText = sSQL

            oCommand.Parameters.Clear()
            ' Markers are positional, so Name must be added before ContactListID to match
            ' CL_Name=? and then CL_ID=?.
            oCommand.Parameters.Add("Name", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarChar)).Value = ContactListName
            oCommand.Parameters.Add("ContactListID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactListID

            oCommand.ExecuteNonQuery()

        Catch excp As Exception
            Throw New Exception("CContact UpdateContactList: " & excp.Message)
        End Try
    End Sub

    Public Sub DeleteContactList(ByVal ContactListID As Long)
        Dim oCommand As CAMFADO.Command

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCommand.Connection = m_Session.Connect2Database

            Dim sSQL As String
            sSQL = "DELETE FROM lstContactLists WHERE  CL_ID=?"
            oCommand.Parameters.Add("ContactListID", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexBigInt)).Value = ContactListID

            oCommand.CommandText = sSQL
            oCommand.ExecuteNonQuery()
            ' The second statement reuses the ContactListID parameter added above. The list row is
            ' removed first and then its map rows, both with the same ID.
            oCommand.CommandText = "DELETE FROM ContactListsMap WHERE  CLM_ContactListID=?"

            oCommand.ExecuteNonQuery()

        Catch excp As Exception
            Throw New Exception("CContacts DeleteContactList: " & excp.Message)
        Finally
            oCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing for any code other than the four DEFAULTPHONE values listed.
    ''' </summary>
    Public Function getDefaultPhoneNo(ByVal DefaultPhoneNo As Integer) As String
        Select Case DefaultPhoneNo
            Case CContact.DEFAULTPHONE.DP_HOME
                getDefaultPhoneNo = "Home"
            Case CContact.DEFAULTPHONE.DP_MOBILE
                getDefaultPhoneNo = "Mobile"
            Case CContact.DEFAULTPHONE.DP_WORK
                getDefaultPhoneNo = "Work"
            Case CContact.DEFAULTPHONE.DP_WORKPLUSEXT
                getDefaultPhoneNo = "Work + Extension"
        End Select
    End Function

    Public Function getContactIDByEmail(ByVal Email As String) As CContact
        Dim oCommand As CAMFADO.Command
        Dim oRS As Object
        Dim sSQL As String

        oCommand = New CAMFADO.Command(m_Session.AdoMode)
        Try
            oCommand.Connection = m_Session.Connect2Database

            getContactIDByEmail = Nothing

            sSQL = "SELECT * FROM Contacts WHERE CNT_Email= ?"
            oCommand.Parameters.Add("Email", oCommand.GetAdoType(CAMFADO.AMFADOType.briterexVarWChar)).Value = Email

            oCommand.CommandText = sSQL
            oRS = oCommand.ExecuteReader

            ' Only the first matching row is loaded; if none match, the result stays Nothing.
            If CBool(oRS.Read()) Then
                getContactIDByEmail = New CContact
                getContactIDByEmail.GetValuesFromRS(oRS)
            End If

            oRS.Close()

        Catch Excp As Exception
            getContactIDByEmail = Nothing
            Throw New Exception("CContacts Load: " & Excp.Message)
        Finally
            oCommand = Nothing
        End Try

    End Function

End Class
