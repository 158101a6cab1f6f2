Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Math
Imports IxlaVik.CAMFADO
Imports IxlaVik.CAMFADO.ADOMODE

Partial Public Class CContacts
    Inherits CAMFCollection

    ''' <summary>
    ''' Inserts one EventDates row in its own transaction; a failure rolls it back and is rethrown
    ''' with a "CContacts saveEventDate: " prefix.
    ''' </summary>
    Private Sub saveEventDate(ByVal EventId As Integer, ByVal dat As Date)
        ' Connection and transaction variables
        Dim oConnection, oTransaction As Object
        Try
            ' command objects for updates and inserts
            Dim oCommand As New CAMFADO.Command(Me.m_Session.AdoMode)

            ' Firstly insert the new EventDates record
            oConnection = m_Session.Connect2Database()
            oTransaction = oConnection.BeginTransaction()
            oCommand.InnerCommand() = oConnection.CreateCommand
            oCommand.Connection() = oConnection
            oCommand.Transaction() = oTransaction
            ' No column list is given, so the table's columns must be the event number then the
            ' date.
            oCommand.CommandText = "INSERT INTO EventDates values(" & CStr(EventId) & ",?)"
            oCommand.Parameters.Clear()
            ' The ? placeholder binds by position, so only parameter order counts.
            oCommand.Parameters.Add("FolderName", oCommand.GetAdoType(AMFADOType.briterexDate)).Value = dat
            oCommand.ExecuteNonQuery()
            oTransaction.Commit()
        Catch ex As Exception
            If Not oTransaction Is Nothing Then oTransaction.Rollback()
            Throw New Exception("CContacts saveEventDate: " & ex.Message)
        End Try
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()
    End Sub


End Class
