' Keeps rows of the ContactItemMap table, each tying a contact ID to an item given by type, item
' ID and filename. Each write method gets a connection from the session, starts a transaction,
' binds positional parameters in the order the "?" placeholders appear, runs its statement and
' commits. Any error is rethrown as a new exception whose message carries the class and method
' name. Rows can be written under contact ID 0, later reassigned with commit_links, and rows still
' holding a zero contact or item are removed by drop_bad_links.
Imports System.Windows.Forms

Public Class CContactLinks

    Private m_Session As CSession

    ''' <summary>
    ''' Always throws, so an instance can only be built from a session.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CContactLinks New: Invalid constructor call - use Session object ")
    End Sub


    ''' <summary>
    ''' Fails unless the session reports a connected user. The inner throw is caught by the Catch
    ''' below, so its message ends up with the "CContactLinks New: " prefix twice.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If m_Session.IsUserConnected = False Then
                Throw New Exception("CContactLinks New: User is not connected")
            End If

        Catch ex As Exception
            Throw New Exception("CContactLinks New: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Gives every row whose CNT_ID is 0 the contact cntId in one statement. For example, with
    ''' cntId 42, all zero-contact rows now carry 42, and rows already owned by another contact are
    ''' untouched.
    ''' </summary>
    Public Sub commit_links(ByVal cntId As Integer)
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Try
            Dim Sql As String

            Dim oConnection As Object = m_Session.Connect2Database
            Dim oTransaction As Object = oConnection.BeginTransaction
            oCommand.InnerCommand = oConnection.CreateCommand
            oCommand.Connection = oConnection
            oCommand.Transaction = oTransaction

            Sql = "update ContactItemMap set CNT_ID=? where CNT_ID=0"
            ' The only placeholder is the new CNT_ID. The literal 0 in the WHERE clause picks the
            ' rows.
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = cntId

            oCommand.CommandText = Sql

            oCommand.ExecuteNonQuery()

            ' Commit is reached only if the update ran without an exception.
            oTransaction.Commit()
        Catch ex As Exception
            Throw New Exception("CContactLinks commit_links: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Sub
    Public Sub drop_bad_links()
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Try
            Dim Sql As String

            Dim oConnection As Object = m_Session.Connect2Database
            Dim oTransaction As Object = oConnection.BeginTransaction
            oCommand.InnerCommand = oConnection.CreateCommand
            oCommand.Connection = oConnection
            oCommand.Transaction = oTransaction

            ' Removes rows lacking a contact or an item, including any zero-contact rows that
            ' commit_links has not yet reassigned.
            Sql = "delete from  ContactItemMap where CNT_ID=0 or ItemId=0"
            oCommand.CommandText = Sql

            oCommand.ExecuteNonQuery()

            oTransaction.Commit()
        Catch ex As Exception
            Throw New Exception("CContactLinks drop_bad_links: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every row matching all four values, then inserts one. Repeated calls therefore leave
    ''' one such row rather than duplicates. filename defaults to a single space, so calls without a
    ''' filename match rows stored with that space.
    ''' </summary>
    Public Sub LinkContact(ByVal ContactId As Integer, ByVal itemType As Integer, ByVal ItemId As Integer, Optional ByVal filename As String = " ")
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)

        Try
            Dim Sql As String

            Dim oConnection As Object = m_Session.Connect2Database
            Dim oTransaction As Object = oConnection.BeginTransaction
            oCommand.InnerCommand = oConnection.CreateCommand
            oCommand.Connection = oConnection
            oCommand.Transaction = oTransaction

            Sql = "delete from  ContactItemMap where CNT_ID=?" _
            & " and ItemType=? and ItemId= ? and filename=?"
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = ContactId
            oCommand.Parameters.Add("ItemType", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = itemType
            oCommand.Parameters.Add("ItemId", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = ItemId
            ' Parameters are added in placeholder order: contact, type, item, filename.
            oCommand.Parameters.Add("filename", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = filename
            oCommand.CommandText = Sql
            oCommand.ExecuteNonQuery()

            ' The insert reuses the same four bound parameters, so it depends on the table's
            ' column order being contact, type, item, filename. When ItemId is 0 or negative, the
            ' call only deletes.
            If ItemId > 0 Then
                Sql = "insert into ContactItemMap values(?, ?, ?, ?)"
                oCommand.CommandText = Sql
                oCommand.ExecuteNonQuery()

            End If
            oTransaction.Commit()
        Catch ex As Exception
            Throw New Exception("CContactLinks LinkContact: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Matches on filename only when itemType is -1. For any other type, every row with that
    ''' contact, type and item ID is removed whatever its filename. For example, DeleteLink(5, 2, 9,
    ''' "a.doc") removes all type-2 links to item 9 for contact 5.
    ''' </summary>
    Public Sub DeleteLink(ByVal ContactId As Integer, ByVal itemType As Integer, ByVal ItemId As Integer, Optional ByVal filename As String = " ")
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Try
            Dim oConnection As Object = m_Session.Connect2Database
            Dim oTransaction As Object = oConnection.BeginTransaction
            oCommand.InnerCommand = oConnection.CreateCommand
            oCommand.Connection = oConnection
            oCommand.Transaction = oTransaction
            Dim Sql As String = "delete from  ContactItemMap where CNT_ID=?" _
                & " and ItemType=? and ItemId= ?"

            If itemType = -1 Then
                Sql = Sql & " and filename= ?"
            End If
            oCommand.Parameters.Add("ID", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = ContactId
            oCommand.Parameters.Add("ItemType", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = itemType
            oCommand.Parameters.Add("ItemId", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = ItemId
            ' The filename parameter is bound only when its placeholder was appended, which keeps
            ' the parameter count equal to the placeholder count.
            If itemType = -1 Then
                oCommand.Parameters.Add("filename", oCommand.GetAdoType(AMFADOType.briterexVarChar)).Value = filename
            End If
            oCommand.CommandText = Sql
            oCommand.ExecuteNonQuery()
            oTransaction.Commit()

        Catch ex As Exception
            Throw New Exception("CContactLinks DeleteLink: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads without a transaction. For each matching CNT_ID it loads the contact through a new
    ''' CContacts and appends its FullName. Three rows give "A, B, C", and no rows give an empty
    ''' string.
    ''' </summary>
    Public Function Load_Linked_Contacts(ByVal ItemId As Integer, ByVal itemType As Integer) As String
        Dim oCommand As CAMFADO.Command = New CAMFADO.Command(m_Session.AdoMode)
        Dim ContactsList As String = ""
        Try
            Dim Contacts As CContacts
            Dim Contact As CContact
            Dim Listitem As ListViewItem
            Dim Index As Integer = 0

            Dim oConnection As Object = m_Session.Connect2Database
            oCommand.InnerCommand = oConnection.CreateCommand
            oCommand.Connection = oConnection
            ' load the contact list

            Dim Sql As String = "SELECT CNT_ID from ContactItemMap where ItemType=? and ItemId=?"
            oCommand.Parameters.Add("ItemType", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = itemType
            oCommand.Parameters.Add("ItemId", oCommand.GetAdoType(AMFADOType.briterexBigInt)).Value = ItemId
            oCommand.CommandText = Sql


            Dim oDR As Object = oCommand.ExecuteReader

            With oDR

                While .Read

                    Contacts = New CContacts(m_Session)

                    Contact = New CContact
                    Contact = Contacts.Load(oDR("CNT_ID"))

                    Listitem = New ListViewItem

                    ' Index counts the names already added, so the separator goes only between
                    ' names and never leads.
                    If (Index > 0) Then
                        ContactsList = ContactsList & ", "
                    End If
                    ContactsList = ContactsList & Contact.FullName
                    Index = Index + 1

                End While
            End With
            oDR.Close()

            Return ContactsList
        Catch ex As Exception
            Throw New Exception("CContactLinks DeleteLink: " & ex.Message)
        Finally
            oCommand = Nothing
        End Try
    End Function
End Class
