' Handles contact records for the collection: deleting a contact together with its list mappings,
' phone logs and linked birthday and anniversary events; filling the collection (or a separate tag
' collection) from the Contacts table by folder, free SQL criteria or contact list; stepping to
' the first, last, next or previous contact of a folder in a chosen sort order; and writing one
' contact to a text file. The database methods open a connection through
' m_Session.Connect2Database, close it in Finally, and rethrow any failure as a new Exception
' whose message is prefixed with the method's title. The load methods clear the target collection
' before filling it. The navigation methods work from the current contact's FolderID and ID plus
' an OrderBy column name, and ask the user before discarding unsaved changes.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.IO
Partial Public Class CContacts
    Inherits CAMFCollection

    ' table and column names used in the SQL below
    Private Const DB_TABLE_CONTACTS As String = "Contacts"
    Private Const DB_TABLE_CATEGORIES As String = "Categories"
    Private Const DB_TABLE_PHONELOGS As String = "PhoneLogs"
    Private Const DB_TABLE_CONTACTS_2_CONTACTLISTS As String = "ContactListsMap"
    ''' <summary>
    ''' Contact columns. CNT_ID is also the tie-breaker in every navigation ORDER BY, so contacts
    ''' with equal sort values still come out in a fixed order.
    ''' </summary>
    Private Const db_Contact_ID As String = "CNT_ID"
    Private Const db_Contact_FolderID As String = "CNT_FolderID"
    Private Const db_Contact_CategoryID As String = "CNT_CategoryID"
    Private Const db_Contact_LastName As String = "CNT_LastName"
    Private Const db_Contact_FirstName As String = "CNT_FirstName"
    Private Const db_Contact_MI As String = "CNT_MI"
    Private Const db_Category_ID As String = "CAT_ID"
    Private Const db_Category_Name As String = "CAT_Name"
    Private Const db_Contact2List_ContactID As String = "CLM_ContactID"
    Private Const db_Contact2List_ContactListID As String = "CLM_ContactListID"
    Private Const db_PhoneLog_ContactID As String = "PL_ContactID"
    ''' <summary>
    ''' Event and folder column names are only used to build the criteria strings that Delete hands
    ''' to CEvents.LoadEventsWithCriteria and CFolders.GetFolderIDByCriteria.
    ''' </summary>
    Private Const db_Event_Type As String = "EVE_Type"
    Private Const db_Event_LinkID As String = "EVE_LinkID"
    Private Const db_Event_FolderID As String = "EVE_FolderID"
    Private Const db_Folder_Protected As String = "FLD_Protected"
    Private Const db_Folder_Name As String = "FLD_Name"

	' holds a reference to the CSession object

    Public Sub Delete(ByVal ContactID As Long)
        ' purpose: delete a contact from the contacts list
        'for this, i will use database transactions incase a section fails.
        Dim oConnection As Object
        Dim oTrans As Object

        ' One command object is reused for all three DELETE statements. The ID parameter is added
        ' once and is still bound for the later statements, because only CommandText changes
        ' between them.
        Dim cmddelete As New CAMFADO.Command(m_Session.AdoMode)

        Dim oRecurrences As New CRecurrences(m_Session)
        Dim oNotifications As New CNotifications(m_Session)
        Dim oAttachements As New CAttachements(m_Session)

        Const CommandTitle As String = "CContacts Delete"
        Try
            ' The transaction is opened on this connection and attached to the command. The three
            ' DELETE statements therefore commit or roll back as a unit, so a contact row is never
            ' removed while its map rows or phone logs survive a failed step.
            oConnection = m_Session.Connect2Database
            oTrans = oConnection.BeginTransaction
            cmddelete.InnerCommand = oConnection.CreateCommand
            cmddelete.Connection = oConnection
            cmddelete.Transaction = oTrans
            ' The rights check runs after the transaction has begun but before any statement
            ' executes. Exit Sub still passes through Finally, which closes the connection without
            ' a commit, so nothing is changed.
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
                Exit Sub
            End If
            ' The "?" is a positional placeholder, filled by the single parameter added next.
            ' ContactID is bound as a big integer rather than concatenated into the text.
            cmddelete.CommandText = "DELETE FROM " & DB_TABLE_CONTACTS & " WHERE " & db_Contact_ID & "=?"
            cmddelete.Parameters.Clear()
            cmddelete.Parameters.Add("ID", cmddelete.GetAdoType(AMFADOType.briterexBigInt)).Value = ContactID
            cmddelete.ExecuteNonQuery()

            ' Removes every membership of the contact in contact lists. The parameter list is not
            ' cleared, so the same ContactID value applies.
            cmddelete.CommandText = "DELETE FROM " & DB_TABLE_CONTACTS_2_CONTACTLISTS & " WHERE " & "  " & db_Contact2List_ContactID & "=?"
            cmddelete.ExecuteNonQuery()

            'delete phone logs
            cmddelete.CommandText = "DELETE FROM " & DB_TABLE_PHONELOGS & " WHERE " & "  " & db_PhoneLog_ContactID & "=?"
            ' Removes the contact's phone log rows, again with the ID parameter bound above.
            cmddelete.ExecuteNonQuery()

            'birthdays
            Dim oFolders As New CFolders(m_Session)
            Dim oEvents As New CEvents(m_Session)
            Dim udtEvent As New CEvent

            ' Finds events of type 'B' whose link ID is this contact, limited to the protected
            ' folder named 'Birthdays'. That folder's ID is looked up first and spliced into the
            ' criteria. ContactID is a Long, so concatenating it yields plain digits. Each match
            ' is then deleted one by one through CEvents.DeleteEvent.
            oEvents.LoadEventsWithCriteria(db_Event_Type & "='B' and " & db_Event_LinkID & "=" & ContactID & " AND " & db_Event_FolderID & "=" & oFolders.GetFolderIDByCriteria(db_Folder_Protected & "=1 and " & db_Folder_Name & "='Birthdays'"))
            For Each udtEvent In oEvents
                oEvents.DeleteEvent(udtEvent.ID)
            Next
            'anniversaries
            oEvents.LoadEventsWithCriteria(db_Event_Type & "='A' and " & db_Event_LinkID & "=" & ContactID & " AND " & db_Event_FolderID & "=" & oFolders.GetFolderIDByCriteria(db_Folder_Protected & "=1 and " & db_Folder_Name & "='Anniversaries'"))
            For Each udtEvent In oEvents
                oEvents.DeleteEvent(udtEvent.ID)
            Next

            ' Commit only after all deletes and both event loops have finished without an
            ' exception.
            oTrans.Commit()
        Catch ex As Exception
            ' Undo the transaction, then throw a new Exception that carries only the title and the
            ' original message, not the original exception object.
            oTrans.Rollback()
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            ' Runs on success, failure and the early Exit Sub alike, so the connection opened
            ' above is always released.
            oConnection.Close()
        End Try

    End Sub
	
	''' <summary>
	''' The ORDER BY clause is folded into the criteria text, because LoadContactsWithCriteria
	''' appends the criteria right after WHERE. For folder 5 the final SQL is "SELECT * FROM
	''' Contacts WHERE CNT_FolderID=5 ORDER BY CNT_LastName, CNT_FirstName, CNT_MI ASC". The result
	''' is the collection sorted by last name, then first name, then middle initial.
	''' </summary>
	Public Function LoadContacts4Folder(ByVal lngFolderID As Integer) As Boolean
        'purpose: retrieve all contacts from the database table

		LoadContacts4Folder = LoadContactsWithCriteria(db_Contact_FolderID & "=" & lngFolderID & " ORDER BY " & db_Contact_LastName & ", " & db_Contact_FirstName & ", " & db_Contact_MI & " ASC")
	End Function
	
    ''' <summary>
    ''' strCriteria is raw SQL placed after WHERE and may carry its own ORDER BY. An empty string
    ''' loads every row of the table. On success the collection holds one CContact per row and True
    ''' is returned. On failure the exception is rethrown, so callers see the exception rather than
    ''' a False result.
    ''' </summary>
    Public Function LoadContactsWithCriteria(ByRef strCriteria As String) As Boolean
        'purpose: retrieve all contacts from the database table using the criteria passed
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim oRS As Object
        Dim oContact As CContact
        Dim strSQL As String

        Const CommandTitle As String = "CContacts LoadContactsWithCriteria"

        Try
            cmCommand.Connection = m_Session.Connect2Database
            With cmCommand
                strSQL = "SELECT * FROM " & DB_TABLE_CONTACTS
                ' Only a non-empty criteria adds the WHERE keyword, so an empty value does not
                ' produce a dangling "WHERE".
                If strCriteria <> "" Then
                    strSQL = strSQL & " WHERE " & strCriteria
                End If
                .CommandText = strSQL

                oRS = .ExecuteReader

                ' The collection is emptied only after ExecuteReader succeeded. A failing query
                ' leaves the previous contents in place, but an error while reading rows can leave
                ' it partly filled.
                Me.Clear()

                With oRS
                    Do While .Read
                        ' A new CContact is made for each row, so every collection entry is a
                        ' separate object filled from its own row.
                        oContact = New CContact

                        oContact.GetValuesFromRS(oRS)

                        Me.AddToCollection(oContact) 'add contact item to contacts collection

                    Loop
                    .Close()

                    LoadContactsWithCriteria = True
                End With

            End With
        Catch ex As Exception
            LoadContactsWithCriteria = False
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            ' The Connection may still be Nothing if Connect2Database threw, hence the check
            ' before closing.
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing
        End Try

    End Function

	''' <summary>
	''' Loads only contacts that have a row in ContactListsMap for the given list ID. Because of the
	''' inner join, a contact with several map rows for that list appears once per row. SELECT *
	''' returns the map columns as well, next to the contact columns that GetValuesFromRS reads.
	''' </summary>
	Public Function LoadContactsWithContactList(ByRef ContactListID As Integer) As Boolean
		'purpose: load the contacts that exist in the contact list passed
		
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
		Dim oRS As Object
		Dim udtContact As CContact
        Dim strSQL As String
		
        Const CommandTitle As String = "CContacts LoadContactsWithContactList"
        Try
            cmCommand.Connection = m_Session.Connect2Database
            With cmCommand
                'note we are selecting only contact that are mapped in the list passed
                strSQL = "SELECT * From " & DB_TABLE_CONTACTS & " inner join " & DB_TABLE_CONTACTS_2_CONTACTLISTS & " on " & DB_TABLE_CONTACTS_2_CONTACTLISTS & "." & db_Contact2List_ContactID & "=" & DB_TABLE_CONTACTS & "." & db_Contact_ID & " WHERE " & DB_TABLE_CONTACTS_2_CONTACTLISTS & "." & db_Contact2List_ContactListID & "=?"
                ' The list ID is bound to the single "?" placeholder as an integer.
                .Parameters.Add("ContactListID", .GetAdoType(AMFADOType.briterexInteger)).Value = ContactListID
                .CommandText = strSQL

                oRS = .ExecuteReader

                ' Same ordering as the criteria loader: clear after the reader opens, then add one
                ' new CContact per row.
                Me.Clear()

                With oRS
                    Do While .Read
                        udtContact = New CContact

                        udtContact.GetValuesFromRS(oRS)

                        Me.AddToCollection(udtContact) 'add contact item to collection

                    Loop
                    .Close()

                    LoadContactsWithContactList = True
                End With

            End With
        Catch ex As Exception
            LoadContactsWithContactList = False
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing
        End Try
		
	End Function
	
	''' <summary>
	''' Fills the caller's CTags collection instead of this one. Each row becomes a tag whose ID is
	''' the contact's ID and whose text is the contact's FullName. strCriteria follows the same
	''' rules as in LoadContactsWithCriteria.
	''' </summary>
	Public Function LoadContactTagsWithCriteria(ByRef udtContactTags As CTags, ByRef strCriteria As String) As Boolean
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim oRS As Object
        Dim strSQL As String
        Dim udtContact As CContact
        Dim udtTag As CTag
		
		'purpose: load contact 
        Const CommandTitle As String = "CContacts LoadContactTagsWithCriteria"

        Try
            cmCommand.Connection = m_Session.Connect2Database
            ' A single CContact is reused as a scratch buffer for every row. This works because
            ' each row's ID and FullName are copied into a fresh CTag before the next row
            ' overwrites the buffer.
            udtContact = New CContact
            With cmCommand
                strSQL = "SELECT * FROM " & DB_TABLE_CONTACTS
                If strCriteria <> "" Then
                    strSQL = strSQL & " WHERE " & strCriteria
                End If
                .CommandText = strSQL

                oRS = .ExecuteReader

                ' The tag collection is cleared only once the reader is open, mirroring the
                ' contact loaders.
                udtContactTags.Clear()

                With oRS
                    Do While .Read
                        udtContact.GetValuesFromRS(oRS)

                        udtTag = New CTag
                        udtTag.ID = udtContact.ID
                        udtTag.Text = udtContact.FullName

                        udtContactTags.AddToCollection(udtTag) 'add tag to tags collection

                    Loop

                    .Close()

                    LoadContactTagsWithCriteria = True
                End With

            End With
        Catch ex As Exception
            LoadContactTagsWithCriteria = False
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing
        End Try
        Exit Function
	End Function
	
	'****************************************************************************************************
	'NAME     : GotoFirst
	'PURPOSE  : engine for the db navigation
	'ARGUMENTS: udtContact = current CContact object
	'RETURN   : new CContact object
	'****************************************************************************************************
	Public Function GotoFirst(ByVal udtContact As CContact, ByVal OrderBy As String) As CContact
		'is this contact modified (dirty)
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
		Dim oRS As Object
		Dim udtReturnContact As CContact
        Dim strSQL As String
		
        Const CommandTitle As String = "CContacts GotoFirst"

        Try
            cmCommand.Connection = m_Session.Connect2Database
            ' If the current contact is new or has unsaved edits, the user must confirm. Answering
            ' No leaves the function with its default Nothing result, and Finally still closes the
            ' connection.
            If udtContact.IsModified = True Or udtContact.IsNew = True Then
                If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM") = MsgBoxResult.No Then
                    Exit Function
                End If
            End If

            ' Sorting by category ID is turned into sorting by category name through a LEFT JOIN,
            ' so contacts with no matching category are kept, with a null name. Any other OrderBy
            ' value is inserted into the SQL as text and must be a valid column of Contacts.
            If OrderBy = db_Contact_CategoryID Then
                ' Ascending order plus TOP 1 gives the first contact of the folder. CNT_ID ASC
                ' decides among equal names.
                strSQL = "SELECT Top 1 * FROM " & DB_TABLE_CONTACTS & " LEFT JOIN " & DB_TABLE_CATEGORIES & " ON " & DB_TABLE_CATEGORIES & "." & db_Category_ID & " =" & DB_TABLE_CONTACTS & "." & db_Contact_CategoryID & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & db_Category_Name & "  ASC," & db_Contact_ID & " ASC"

            Else
                strSQL = "SELECT Top 1 * FROM " & DB_TABLE_CONTACTS & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & OrderBy & "  ASC," & db_Contact_ID & " ASC"

            End If

            'open recordset
            With cmCommand
                .CommandText = strSQL
                ' The folder comes from the current contact, so navigation never leaves that
                ' contact's folder.
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtContact.FolderID
                oRS = .ExecuteReader
            End With


            ' An empty folder returns Nothing. Otherwise a new CContact is built from the single
            ' row.
            If oRS.Read Then
                udtReturnContact = New CContact
                udtReturnContact.GetValuesFromRS(oRS)

                oRS.Close()
                GotoFirst = udtReturnContact

            Else
                GotoFirst = Nothing

            End If

            oRS.Close() 'close recordset
            ' Forces a full garbage collection and waits for pending finalizers before returning.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoFirst = Nothing
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing 'set oRSommand = nothing for earlier GCs
        End Try

	End Function
	
	'****************************************************************************************************
	'NAME     : GotoLast
	'PURPOSE  : engine for the db navigation
	'ARGUMENTS: udtContact = current CContact object
	'RETURN   : new CContact object
	'****************************************************************************************************
	Public Function GotoLast(ByVal udtContact As CContact, ByVal OrderBy As String) As CContact
		'is this contact modified (dirty)
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
		Dim oRS As Object
		Dim udtReturnContact As CContact
		Dim strSQL As String
		
        Const CommandTitle As String = "CContacts GotoLast"

        Try
            cmCommand.Connection = m_Session.Connect2Database

            If udtContact.IsModified = True Or udtContact.IsNew = True Then
                If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM") = MsgBoxResult.No Then
                    Exit Function
                End If
            End If


            If OrderBy = db_Contact_CategoryID Then
                ' Same query as GotoFirst with every sort key reversed to DESC, so TOP 1 yields
                ' the last contact in the chosen order, including the CNT_ID tie-breaker.
                strSQL = "SELECT Top 1 * FROM " & DB_TABLE_CONTACTS & " LEFT JOIN " & DB_TABLE_CATEGORIES & " ON " & DB_TABLE_CATEGORIES & "." & db_Category_ID & " =" & DB_TABLE_CONTACTS & "." & db_Contact_CategoryID & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & db_Category_Name & "  DESC," & db_Contact_ID & " DESC"
            Else
                strSQL = "SELECT Top 1 * FROM " & DB_TABLE_CONTACTS & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & OrderBy & " DESC," & db_Contact_ID & " DESC"

            End If

            'open recordset
            With cmCommand
                .CommandText = strSQL
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtContact.FolderID
                oRS = .ExecuteReader
            End With
            With oRS
                ' No row means the folder is empty and Nothing is returned.
                If .Read Then
                    udtReturnContact = New CContact
                    udtReturnContact.GetValuesFromRS(oRS)

                    .Close()
                    GotoLast = udtReturnContact

                Else
                    GotoLast = Nothing

                End If

                .Close() 'close recordset
            End With
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoLast = Nothing
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing 'set oRSommand = nothing for earlier GCs

        End Try
	End Function
	
	'****************************************************************************************************
	'NAME     : GotoNext
	'PURPOSE  : engine for the db navigation
	'ARGUMENTS: udtContact = current CContact object
	'RETURN   : new CContact object
	'****************************************************************************************************
	Public Function GotoNext(ByVal udtContact As CContact, ByVal OrderBy As String) As CContact
		'is this contact modified (dirty)
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
		Dim oRS As Object
		Dim udtReturnContact As CContact
		
		Dim strSQL As String
		Dim bCurrentFound As Boolean
		
		'Navigating to next record can be tricky when order by is used
		'ex. order by category1
		'this will not work because interna,all ID and category both increase
		'if the order by was changed ONLY then keep the ID ascending and
		'start ID comparison from then on
		
        Const CommandTitle As String = "CContacts GotoNext"

        Try
            cmCommand.Connection = m_Session.Connect2Database

            If udtContact.IsModified = True Or udtContact.IsNew = True Then
                If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM") = MsgBoxResult.No Then
                    Exit Function
                End If
            End If

            If OrderBy = db_Contact_CategoryID Then
                ' Unlike GotoFirst, every contact of the folder is read in full ascending order
                ' (sort column, then CNT_ID), because the next contact can only be found by
                ' position, not by comparing IDs.
                strSQL = "SELECT * FROM " & DB_TABLE_CONTACTS & " LEFT JOIN " & DB_TABLE_CATEGORIES & " ON " & DB_TABLE_CATEGORIES & "." & db_Category_ID & " =" & DB_TABLE_CONTACTS & "." & db_Contact_CategoryID & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & db_Category_Name & "  ASC," & db_Contact_ID & " ASC"
            Else
                strSQL = "SELECT * FROM " & DB_TABLE_CONTACTS & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & OrderBy & "  ASC," & db_Contact_ID & " ASC"

            End If

            'open recordset
            With cmCommand
                .CommandText = strSQL
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtContact.FolderID
                oRS = .ExecuteReader
            End With
            ' The scan returns the row right after the one whose CNT_ID equals the current
            ' contact's ID. Example: the ordered IDs are 7, 3, 9 and the current ID is 3. Row 7 is
            ' skipped, row 3 sets the flag, and row 9 is returned.
            bCurrentFound = False
            With oRS
                Do While .Read
                    ' The flag is checked before the ID comparison, so the row after the match is
                    ' taken regardless of its ID.
                    If bCurrentFound = True Then
                        udtReturnContact = New CContact
                        udtReturnContact.GetValuesFromRS(oRS)
                        GotoNext = udtReturnContact
                        Exit Do

                    ' If the current contact is the last row, or its ID is not in the folder, the
                    ' loop runs out and the function returns Nothing.
                    ElseIf .Item("CNT_ID") = udtContact.ID Then
                        'we are already at the record id now we care only for one more iteration
                        'to set the retun contact to this value
                        bCurrentFound = True 'the current contact has been reached
                    End If
                Loop

                .Close()
            End With
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoNext = Nothing
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing 'set oRSommand = nothing for earlier GCs
        End Try
		
	End Function
	
	'****************************************************************************************************
	'NAME     : GotoPrevious
	'PURPOSE  : engine for the db navigation
	'ARGUMENTS: udtContact = current CContact object
	'RETURN   : new CContact object
	'****************************************************************************************************
	Public Function GotoPrevious(ByVal udtContact As CContact, ByVal OrderBy As String) As CContact
		'is this contact modified (dirty)
        Dim cmCommand As New CAMFADO.Command(m_Session.AdoMode)
		Dim oRS As Object
		Dim udtReturnContact As CContact
		
		Dim bCurrentFound As Boolean

        Const CommandTitle As String = "CContacts GotoPrevious"

        Try
            cmCommand.Connection = m_Session.Connect2Database
            If udtContact.IsModified = True Or udtContact.IsNew = True Then
                If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM") = MsgBoxResult.No Then
                    Exit Function
                End If
            End If

            Dim strSQL As String
            If OrderBy = db_Contact_CategoryID Then
                ' The same scan as GotoNext, but over the order reversed to DESC on both keys. The
                ' row after the current one in this reversed list is the previous one in the
                ' normal order. Example: ascending IDs 7, 3, 9 are read as 9, 3, 7, so for current
                ' ID 3 the result is 7.
                strSQL = "SELECT * FROM " & DB_TABLE_CONTACTS & " LEFT JOIN " & DB_TABLE_CATEGORIES & " ON " & DB_TABLE_CATEGORIES & "." & db_Category_ID & " =" & DB_TABLE_CONTACTS & "." & db_Contact_CategoryID & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & db_Category_Name & " DESC," & db_Contact_ID & " DESC"
            Else
                strSQL = "SELECT * FROM " & DB_TABLE_CONTACTS & " WHERE " & db_Contact_FolderID & "=? ORDER BY " & OrderBy & " DESC," & db_Contact_ID & " DESC"
            End If

            'open recordset
            With cmCommand
                .CommandText = strSQL
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtContact.FolderID
                oRS = .ExecuteReader
            End With

            ' A current contact that is first in ascending order is last in this scan, so no row
            ' follows it and Nothing is returned.
            bCurrentFound = False
            With oRS
                Do While .Read
                    If bCurrentFound = True Then
                        udtReturnContact = New CContact
                        udtReturnContact.GetValuesFromRS(oRS)
                        GotoPrevious = udtReturnContact
                        Exit Do

                    ' The match uses the CNT_ID column of the joined row, which still identifies
                    ' the contact when categories are joined in.
                    ElseIf .Item("CNT_ID") = udtContact.ID Then
                        'we are already at the record id now we care only for one more iteration
                        'to set the retun contact to this value
                        bCurrentFound = True 'the current contact has been reached
                    End If
                Loop

                .Close()
            End With
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
            GotoPrevious = Nothing
            Throw New Exception(CommandTitle & ": " & ex.Message)
        Finally
            If Not cmCommand.Connection Is Nothing Then cmCommand.Connection.Close()
            cmCommand = Nothing 'set oRSommand = nothing for earlier GCs

        End Try
	End Function
	
	'****************************************************************************************************
	'NAME     : Save2File
	'PURPOSE  : outputs the contact to a text file
	'ARGUMENTS: udtContact = CContact object reference, strFile = path string
	'RETURN   : void
	'****************************************************************************************************
	Public Function Save2File(ByRef oContact As CContact, ByRef strFile As String) As Boolean
		' CNotes is used here only to turn the folder and category IDs into names for the output.
		Dim objNotes As New CNotes(m_Session)
		
        Const CommandTitle As String = "CContacts Save2File"

        Try
            Dim txFile As StreamWriter
            ' Both branches yield a writer that starts from an empty file. The StreamWriter path
            ' constructor overwrites an existing file instead of appending, and File.CreateText
            ' creates a new one.
            If File.Exists(strFile) Then
                txFile = New StreamWriter(strFile)
            Else
                txFile = File.CreateText(strFile)
            End If
            ' Each field is written as a label, three spaces, then the value, one field per line,
            ' in a fixed order.
            txFile.WriteLine("First name:   " & oContact.FirstName)
            txFile.WriteLine("Last name:   " & oContact.LastName)
            txFile.WriteLine("Middle:   " & oContact.MI)
            txFile.WriteLine("Suffix:   " & oContact.Suffix)
            txFile.WriteLine("Dear:   " & oContact.Dear)

            txFile.WriteLine("Address:   " & oContact.Address)
            txFile.WriteLine("City:   " & oContact.City)
            txFile.WriteLine("Country:   " & oContact.Country)
            txFile.WriteLine("State:   " & oContact.State)
            txFile.WriteLine("Postal code:   " & oContact.PostalCode)
            txFile.WriteLine("Region:   " & oContact.Region)

            txFile.WriteLine("Phone:   " & oContact.Phone)
            txFile.WriteLine("Mobile phone:   " & oContact.MobilePhone)
            txFile.WriteLine("Email:   " & oContact.Email)
            txFile.WriteLine("URL:   " & oContact.URL)
            txFile.WriteLine("Company:   " & oContact.Company)


            txFile.WriteLine("Work address:   " & oContact.WorkAddress)
            txFile.WriteLine("Work city:   " & oContact.WorkCity)
            txFile.WriteLine("Work country:   " & oContact.WorkCountry)
            txFile.WriteLine("Work state:   " & oContact.WorkState)
            txFile.WriteLine("Work postal code:   " & oContact.WorkPostalCode)
            txFile.WriteLine("Work region:   " & oContact.WorkRegion)

            txFile.WriteLine("Work phone:   " & oContact.WorkPhone)
            txFile.WriteLine("Work extension:   " & oContact.WorkExtension)
            txFile.WriteLine("Work fax:   " & oContact.WorkFax)
            txFile.WriteLine("Work email:   " & oContact.WorkEmail)
            txFile.WriteLine("Work URL:   " & oContact.WorkURL)
            txFile.WriteLine("Work department:   " & oContact.WorkDepartment)
            txFile.WriteLine("Work office:   " & oContact.WorkOffice)

            txFile.WriteLine("Profession:   " & oContact.Profession)
            txFile.WriteLine("Job title:   " & oContact.JobTitle)
            txFile.WriteLine("Assistant name:   " & oContact.AssistantName)
            txFile.WriteLine("Referred by:   " & oContact.ReferredBy)
            txFile.WriteLine("Notes:   " & oContact.Notes)


            txFile.WriteLine("Custom field 1:   " & oContact.CustomField1)
            txFile.WriteLine("Custom field 2:   " & oContact.CustomField2)

            ' Folder and category are written as names looked up from their IDs, not as the raw
            ' IDs.
            txFile.WriteLine("Folder:   " & objNotes.GetFolderName(oContact.FolderID))
            txFile.WriteLine("Category:   " & objNotes.GetCategoryName(oContact.CategoryID))
            ' A date equal to FromOADate(0), the OLE automation zero date, is treated as unset and
            ' written as "empty" instead of a date.
            If oContact.LastmeetingDate <> System.DateTime.FromOADate(0) Then
                txFile.WriteLine("Last meeting date:   " & oContact.LastmeetingDate.ToShortDateString)
            Else
                txFile.WriteLine("Last meeting date:   empty")
            End If
            If oContact.Anniversary <> System.DateTime.FromOADate(0) Then
                txFile.WriteLine("Anniversary:   " & oContact.Anniversary.ToShortDateString)
            Else
                txFile.WriteLine("Anniversary:   empty")
            End If
            If oContact.BirthDate <> System.DateTime.FromOADate(0) Then
                txFile.WriteLine("Birth date:   " & oContact.BirthDate.ToShortDateString)
            Else
                txFile.WriteLine("Birth date:   empty")
            End If
            ' The last-update date is written without the unset-date check applied to the three
            ' dates above.
            txFile.WriteLine("Date last update:   " & oContact.DateLastUpdate.ToShortDateString)

            ' The stored default-phone value is passed through getDefaultPhoneNo before writing.
            txFile.WriteLine("Default phone:   " & getDefaultPhoneNo(oContact.DefaultPhoneNo))

            ' Closing the writer flushes the buffered lines to disk. Only then is True returned.
            ' Any failure is rethrown with the method title prefixed.
            txFile.Close()
            Save2File = True

        Catch ex As Exception
            Throw New Exception(CommandTitle & ": " & ex.Message)
        End Try
		
	End Function
	
End Class
