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
        Dim m_Connection, m_Transaction As Object
        Try
            ' command objects for updates and inserts
            Dim m_Command As New CAMFADO.Command(Me.m_Session.AdoMode)

            ' Firstly insert the new EventDates record
            m_Connection = m_Session.Connect2Database()
            m_Transaction = m_Connection.BeginTransaction()
            m_Command.InnerCommand() = m_Connection.CreateCommand
            m_Command.Connection() = m_Connection
            m_Command.Transaction() = m_Transaction
            ' No column list is given, so the table's columns must be the event number then the
            ' date.
            m_Command.CommandText = "INSERT INTO EventDates values(" & CStr(EventId) & ",?)"
            m_Command.Parameters.Clear()
            ' The ? placeholder binds by position, so only parameter order counts.
            m_Command.Parameters.Add("FolderName", m_Command.GetAdoType(AMFADOType.briterexDate)).Value = dat
            m_Command.ExecuteNonQuery()
            m_Transaction.Commit()
        Catch ex As Exception
            If Not m_Transaction Is Nothing Then m_Transaction.Rollback()
            Throw New Exception("CContacts saveEventDate: " & ex.Message)
        End Try
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()
    End Sub


End Class
