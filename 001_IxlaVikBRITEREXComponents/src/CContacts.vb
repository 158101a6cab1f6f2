' Loads one contact record by ID through a session's database connection. Construction needs a
' session whose user is connected, and the parameterless constructor always throws. Load opens a
' connection from the session, runs a parameterized query and fills a new CContact from the first
' row. Failures are rethrown with a method-name prefix.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports IxlaVik.CAMFADO

Partial Public Class CContacts
	Inherits CAMFCollection

    Private m_Session As CSession

    ''' <summary>
    ''' Rejects construction without a session so every usable instance holds one.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Throw New System.Exception("CContacts New: Invalid constructor call - use Session object ")
    End Sub

    Public Sub New(ByRef oSession As CSession)
        MyBase.New()
        Try
            m_Session = oSession

            ' Connection state is checked only here, not again in Load.
            If (Not m_Session.IsUserConnected) Then
                Throw New System.Exception("CContacts New: User is not connected")
            End If

        Catch ex As System.Exception
            Throw New System.Exception("CContacts New: " & ex.Message)
        End Try

    End Sub

    Public Function Load(ByVal ContactID As Long) As CContact
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Dim rs As Object
        Dim mSQL As String
        Dim oCont As CContact

        With oCommand
            Try

                .Connection = m_Session.Connect2Database()

                mSQL = "SELECT * FROM Contacts WHERE CNT_ID= ?"
                ' The value binds to the positional "?" placeholder as a big integer.
                .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = ContactID
                .CommandText = mSQL

                rs = .ExecuteReader

                ' Only the first matching row is read; with no match oCont stays Nothing, which
                ' Load returns.
                If rs.Read Then
                    oCont = New CContact
                    oCont.GetValuesFromRS(rs)
                End If

                rs.Close()

            Catch ex As System.Exception
                oCont = Nothing
                Throw New System.Exception("CContacts Load: " & ex.Message)
            Finally
                oCommand = Nothing
            End Try
        End With

        Return oCont

    End Function


End Class
