''' <summary>
''' Stores, changes, removes and looks up journal entries in the Journals table through the
''' session's database connection, keeping loaded entries in the inherited collection. Add and
''' Update file each entry in a month folder under a year folder below the main journal folder,
''' creating any missing folder in the same transaction as the row write. The Load… methods clear
''' and refill the collection, and Delete and GetUsedDate read that collection back through Count
''' and enumeration. The Goto… methods step through the entries of one folder under a caller-chosen
''' sort column, asking before unsaved changes are dropped. An instance must be built with a
''' connected session, and the parameterless constructor always throws.
''' </summary>
Public Class CJournals
    Inherits CAMFCollection

    ''' <summary>
    ''' Set only by the session constructor; every method takes its ADO mode, connection and
    ''' data-viewer check from it.
    ''' </summary>
    Private m_Session As CSession
    ''' <summary>
    ''' Add and Update set this to True whenever they create a month folder. Nothing in this class
    ''' sets it back to False, so once set it stays True for the life of the instance.
    ''' </summary>
    Public new_folder As Boolean = False

#Region "Public methods"
    Public Sub New()
        ' Always throws, so no instance can exist without a session.
        Throw New Exception("CJournals New: Invalid constructor call - use Session object ")
    End Sub
    ''' <summary>
    ''' Throws if the session reports no connected user. Any failure here, a Nothing session
    ''' included, is rethrown with the prefix, so the not-connected case reads "CJournals New:
    ''' CJournals New: User is not connected".
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If Not m_Session.IsUserConnected Then
                Throw New Exception("CJournals New: User is not connected")
            End If
        Catch ex As Exception
            Throw New Exception("CJournals New: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the entry with the given JOR_ID, or Nothing when no row matches. Unlike the Load…
    ''' methods below, it leaves the inherited collection untouched.
    ''' </summary>
    Public Function Load(ByVal JournalsID As Long) As CJournal
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournals As Object
        With cmdJournal
            Try
                Dim udtJournal As CJournal = Nothing
                .Connection = m_Session.Connect2Database
                .CommandText = "SELECT * FROM Journals WHERE JOR_ID=?"
                ' The ID is bound to the single ? placeholder as a big-integer parameter rather
                ' than concatenated into the SQL.
                .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = JournalsID
                rstJournals = .ExecuteReader
                ' Only the first row is read; any further rows are ignored.
                If rstJournals.Read Then
                    udtJournal = New CJournal
                    udtJournal.GetValuesFromRS(rstJournals)
                End If
                rstJournals.Close()
                Load = udtJournal

            Catch ex As Exception
                Load = Nothing
                Throw New Exception("CJournals Load: " & ex.Message)
            Finally
                rstJournals = Nothing
                cmdJournal = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Inserts the entry and returns its new JOR_ID, also writing that ID back into oJournal. The
    ''' order is rights check, transaction, folder resolution, insert, identity read, commit. A data
    ''' viewer gets a message box and a return of 0, and nothing is written.
    ''' </summary>
    Public Function Add(ByRef oJournal As CJournal) As Long
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim conADOConnection As Object
        Dim objADOTransaction As Object
        ' The folder helper shares this session, and its Add is handed cmdJournal so that its
        ' inserts run inside this method's transaction.
        Dim folder As New CFolders(m_Session)


        With cmdJournal
            Try
                If m_Session.IsDataViewer Then
                    MsgBox("You don't have rights to insert/edit data", vbOKOnly + vbExclamation, "BRITEREX Daily Planner and PIM")
                    Exit Function
                End If
                conADOConnection = m_Session.Connect2Database
                ' Everything from here to Commit runs on one transaction, so new year or month
                ' folders and the journal row are kept or rolled back together.
                objADOTransaction = conADOConnection.BeginTransaction
                ' The inner command is created from the same connection and given the transaction.
                ' Folder inserts made through cmdJournal and the journal insert therefore all run
                ' in that transaction.
                .InnerCommand = conADOConnection.CreateCommand
                .Connection = conADOConnection
                .Transaction = objADOTransaction

                Dim udtFolder As New CFolder
                ' The month folder is looked up by its name under a folder named for the year, and
                ' the year folder by its year text alone. If both are found, the existing month
                ' folder is used. Otherwise a month folder is created, plus a year folder under the
                ' main journal folder when none exists.
                Dim Journal_Month As Long = folder.GetFolderIDByCriteria(" FLD_Name ='" + MonthName(oJournal.JournalDate.Month) + "' AND FLD_ParentID IN (SELECT FLD_ID FROM Folders WHERE FLD_Name ='" & oJournal.JournalDate.Year.ToString & "')")
                Dim Journal_Year As Long = folder.GetFolderIDByCriteria(" FLD_Name ='" & oJournal.JournalDate.Year.ToString & "'")
                ' Example: an entry in March of a year that already has a year folder but no
                ' "March" folder under it takes the inner Else branch, and a single month folder
                ' is created under the existing year folder.
                If Journal_Month = -1 Then
                    If Journal_Year = -1 Then
                        udtFolder.Name = oJournal.JournalDate.Year.ToString
                        udtFolder.ParentID = GetMainJournalFolderID()
                        udtFolder._Protected = True
                        udtFolder.Description = "Year"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        ' The year folder is created first because the new month folder needs its
                        ' returned ID as ParentID.
                        Journal_Year = folder.Add(udtFolder, cmdJournal)

                        udtFolder = New CFolder()
                        udtFolder.Name = MonthName(oJournal.JournalDate.Month)
                        udtFolder.ParentID = Journal_Year
                        udtFolder._Protected = True
                        udtFolder.Description = "Month"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        ' The entry is filed under the month folder. The year folder's ID is used
                        ' only as the month folder's parent.
                        oJournal.FolderID = folder.Add(udtFolder, cmdJournal)
                        new_folder = True
                    Else

                        udtFolder = New CFolder()
                        udtFolder.Name = MonthName(oJournal.JournalDate.Month)
                        udtFolder.ParentID = Journal_Year
                        udtFolder._Protected = True
                        udtFolder.Description = "Month"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        oJournal.FolderID = folder.Add(udtFolder, cmdJournal)
                        new_folder = True
                    End If
                Else
                    ' Here a month folder was found but the year lookup returned -1. The found
                    ' month folder is not reused: a new year and month pair is created instead.
                    If Journal_Year = -1 Then
                        udtFolder.Name = oJournal.JournalDate.Year.ToString
                        udtFolder.ParentID = GetMainJournalFolderID()
                        udtFolder._Protected = True
                        udtFolder.Description = "Year"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        Journal_Year = folder.Add(udtFolder, cmdJournal)

                        udtFolder = New CFolder()
                        udtFolder.Name = MonthName(oJournal.JournalDate.Month)
                        udtFolder.ParentID = Journal_Year
                        udtFolder._Protected = True
                        udtFolder.Description = "Month"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        oJournal.FolderID = folder.Add(udtFolder, cmdJournal)
                        new_folder = True
                    Else
                        ' This is the only path that creates no folder and leaves new_folder
                        ' unchanged.
                        oJournal.FolderID = Journal_Month
                    End If

                End If

                ' The seven ? placeholders are bound by position, so the Parameters.Add calls
                ' below must stay in the same order as this column list.
                .CommandText = "INSERT INTO Journals (JOR_Text,JOR_Date,JOR_CategoryID,JOR_FolderID,JOR_PlainText,JOR_FolderID2,JOR_Name) VALUES (?,?,?,?,?,?,?)"
                .Parameters.Add("Text", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oJournal.Text
                .Parameters.Add("JournalDate", .GetAdoType(AMFADOType.briterexDBDate)).Value = oJournal.JournalDate
                .Parameters.Add("CategoryID", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.CategoryID
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.FolderID
                ' The plain-text copy drops everything between angle brackets. For example,
                ' "<b>Hi</b> there" is stored as "Hi there".
                .Parameters.Add("PlainText", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = Text.RegularExpressions.Regex.Replace(oJournal.Text, "<[\/\!]*?[^<>]*?>", "", Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' FolderID2 is stored as the caller set it. It is separate from the month folder
                ' in JOR_FolderID, and LoadJournal4DateFolder filters on it.
                .Parameters.Add("FolderID2", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.FolderID2
                ' One trailing space is appended to the name on insert. Update stores the name as
                ' given.
                .Parameters.Add("Name", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oJournal.Name + " "
                .ExecuteNonQuery()
                ' The insert parameters are cleared so the identity query below runs on the same
                ' command with no parameters bound.
                .Parameters.Clear()
                'Get ID of new annividery
                .CommandText = "SELECT @@IDENTITY"
                ' The identity is read on the same connection and transaction, before Commit,
                ' right after the insert.
                Add = CLng(.ExecuteScalar())
                oJournal.ID = Add
                objADOTransaction.Commit()
                oJournal.ResetFlags()
            Catch ex As Exception
                Add = 0
                ' Rollback also undoes any year or month folders created earlier in this call.
                objADOTransaction.Rollback()
                Throw New Exception("CJournals Add: " & ex.Message)
            Finally
                cmdJournal = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Applies the same folder resolution as Add, then updates the row by JOR_ID and runs the month
    ''' and year empty-folder cleanups, all in one transaction. A data viewer gets a message box and
    ''' nothing is written.
    ''' </summary>
    Public Function Update(ByRef oJournal As CJournal) As Long
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim conADOConnection As Object
        Dim objADOTransaction As Object
        Dim folder As New CFolders(m_Session)


        With cmdJournal
            Try
                If m_Session.IsDataViewer Then
                    MsgBox("You don't have rights to insert/edit data", vbOKOnly + vbExclamation, "BRITEREX Daily Planner and PIM")
                    Exit Function
                End If
                ' As in Add, a transaction is opened and attached to cmdJournal so that folder
                ' changes and the row update commit together.
                conADOConnection = m_Session.Connect2Database
                objADOTransaction = conADOConnection.BeginTransaction
                .InnerCommand = conADOConnection.CreateCommand
                .Connection = conADOConnection
                .Transaction = objADOTransaction

                Dim udtFolder As New CFolder
                ' This lookup and the branches below repeat Add's folder resolution, so a change
                ' to one copy belongs in the other. An entry whose date moves to another month is
                ' refiled into that month's folder, which is created if needed.
                Dim Journal_Month As Long = folder.GetFolderIDByCriteria(" FLD_Name ='" + MonthName(oJournal.JournalDate.Month) + "' AND FLD_ParentID IN (SELECT FLD_ID FROM Folders WHERE FLD_Name ='" & oJournal.JournalDate.Year.ToString & "')")
                Dim Journal_Year As Long = folder.GetFolderIDByCriteria(" FLD_Name ='" & oJournal.JournalDate.Year.ToString & "'")
                If Journal_Month = -1 Then
                    If Journal_Year = -1 Then
                        udtFolder.Name = oJournal.JournalDate.Year.ToString
                        udtFolder.ParentID = GetMainJournalFolderID()
                        udtFolder._Protected = True
                        udtFolder.Description = "Year"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        Journal_Year = folder.Add(udtFolder, cmdJournal)

                        udtFolder = New CFolder()
                        udtFolder.Name = MonthName(oJournal.JournalDate.Month)
                        udtFolder.ParentID = Journal_Year
                        udtFolder._Protected = True
                        udtFolder.Description = "Month"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        oJournal.FolderID = folder.Add(udtFolder, cmdJournal)
                        new_folder = True
                    Else

                        udtFolder = New CFolder()
                        udtFolder.Name = MonthName(oJournal.JournalDate.Month)
                        udtFolder.ParentID = Journal_Year
                        udtFolder._Protected = True
                        udtFolder.Description = "Month"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        oJournal.FolderID = folder.Add(udtFolder, cmdJournal)
                        new_folder = True
                    End If
                Else
                    If Journal_Year = -1 Then
                        udtFolder.Name = oJournal.JournalDate.Year.ToString
                        udtFolder.ParentID = GetMainJournalFolderID()
                        udtFolder._Protected = True
                        udtFolder.Description = "Year"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        Journal_Year = folder.Add(udtFolder, cmdJournal)

                        udtFolder = New CFolder()
                        udtFolder.Name = MonthName(oJournal.JournalDate.Month)
                        udtFolder.ParentID = Journal_Year
                        udtFolder._Protected = True
                        udtFolder.Description = "Month"
                        udtFolder.ItemsType = CFolder.FolderType.FT_JOURNAL
                        oJournal.FolderID = folder.Add(udtFolder, cmdJournal)
                        new_folder = True
                    Else
                        oJournal.FolderID = Journal_Month
                    End If

                End If

                ' Eight positional placeholders; the ID is added last because it fills the WHERE
                ' clause's ? at the end.
                .CommandText = "UPDATE Journals SET JOR_Text=?,JOR_Date=?,JOR_CategoryID=?, JOR_FolderID=?,JOR_PlainText=?,JOR_FolderID2=?,JOR_Name=?  WHERE JOR_ID=?"
                .Parameters.Add("Text", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oJournal.Text
                .Parameters.Add("JournalDate", .GetAdoType(AMFADOType.briterexDBDate)).Value = oJournal.JournalDate
                .Parameters.Add("CategoryID", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.CategoryID
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.FolderID
                .Parameters.Add("PlainText", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = Text.RegularExpressions.Regex.Replace(oJournal.Text, "<[\/\!]*?[^<>]*?>", "", Text.RegularExpressions.RegexOptions.IgnoreCase)
                .Parameters.Add("FolderID2", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.FolderID2
                ' The name is written without the trailing space Add appends.
                .Parameters.Add("Name", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oJournal.Name
                .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = oJournal.ID
                .ExecuteNonQuery()
                .Parameters.Clear()
                ' The month cleanup runs before the year cleanup. Both receive cmdJournal, so
                ' their deletions join this transaction and roll back with the update on failure.
                folder.DeleteEmptyFoldersMonth(cmdJournal)
                folder.DeleteEmptyFoldersYear(cmdJournal)
                objADOTransaction.Commit()
                oJournal.ResetFlags()
            Catch ex As Exception
                objADOTransaction.Rollback()
                cmdJournal = Nothing
                Throw New Exception("CJournals Update: " & ex.Message)
            End Try
        End With
    End Function
    ''' <summary>
    ''' Removes the entry. If it is the last entry in its folder, that folder is deleted too, and so
    ''' is the folder's root when the root has at most one child folder. Folder deletions and the
    ''' row delete share one transaction.
    ''' </summary>
    Public Sub Delete(ByVal lngJournalID As Integer)
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim conADOConnection As Object
        Dim objADOTransaction As Object
        Dim folder As New CFolders(m_Session)


        With cmdJournal
            Try
                If m_Session.IsDataViewer Then
                    MsgBox("You don't have rights to insert/edit data", vbOKOnly + vbExclamation, "BRITEREX Daily Planner and PIM")
                    Exit Sub
                End If
                conADOConnection = m_Session.Connect2Database
                objADOTransaction = conADOConnection.BeginTransaction
                .InnerCommand = conADOConnection.CreateCommand
                .Connection = conADOConnection
                .Transaction = objADOTransaction
                Dim new_journal As CJournal = New CJournal()
                ' The CJournal created on the line above is replaced by whatever Load returns.
                ' Load runs on its own command, which is given no transaction here.
                new_journal = Load(lngJournalID)
                ' This refills the inherited collection with every entry in the same JOR_FolderID.
                ' The count includes the entry being deleted, so Count <= 1 means it is the
                ' folder's last entry.
                LoadJournal4Folder(new_journal.FolderID)
                If Me.Count <= 1 Then
                    Dim root As CFolder = New CFolder()
                    ' The root is whatever GetRoot4Folder returns for the entry's folder.
                    ' LoadChildFolders fills the folder collection with that root's children, and
                    ' when it succeeds with at most one child the root is deleted through the
                    ' transaction.
                    root = folder.GetRoot4Folder(new_journal.FolderID)
                    If folder.LoadChildFolders(folder, root.ID) Then
                        If folder.Count <= 1 Then
                            folder.DeleteFolder(root.ID, cmdJournal)
                        End If
                    End If
                    ' The entry's own folder is deleted whenever the entry was its last, whatever
                    ' happened to the root.
                    folder.DeleteFolder(new_journal.FolderID, cmdJournal)
                End If
                .CommandText = "DELETE FROM Journals WHERE JOR_ID=?"
                .Parameters.Clear()
                ' Only this statement's single ID parameter is bound, after the clear above.
                .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = lngJournalID
                .ExecuteNonQuery()
                objADOTransaction.Commit()
            Catch ex As Exception
                objADOTransaction.Rollback()
                Throw New Exception("CJournals Delete: " & ex.Message)
            Finally
                cmdJournal = Nothing
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Writes one plain-text block per entry of oJournals: Text, Folder, Category and Date lines,
    ''' each label followed by three spaces, then two blank lines. Both branches below replace any
    ''' existing content of the file. Returns True once the writer is closed; any error is rethrown
    ''' with a prefix.
    ''' </summary>
    Public Function Save2File(ByVal oJournals As CJournals, ByRef strFile As String) As Boolean
        Dim srwFile As IO.StreamWriter
        Dim oJournal As CJournal
        Dim oNotes As CNotes

        ' CNotes is used only to turn folder and category IDs into display names.
        oNotes = New CNotes(m_Session)
        Try
            If IO.File.Exists(strFile) Then
                srwFile = New IO.StreamWriter(strFile)
            Else
                ' A StreamWriter built on a path overwrites an existing file, and CreateText
                ' creates a new one, so the file ends up holding only this output either way.
                srwFile = IO.File.CreateText(strFile)
            End If
            For Each oJournal In oJournals
                srwFile.WriteLine("Text:   " + oJournal.GetPlainText)
                srwFile.WriteLine("Folder:   " + oNotes.GetFolderName(oJournal.FolderID))
                srwFile.WriteLine("Category:   " + oNotes.GetCategoryName(oJournal.CategoryID))
                ' The date is written in the current culture's short date format.
                srwFile.WriteLine("Date:   " + oJournal.JournalDate.ToShortDateString)
                srwFile.WriteLine()
                srwFile.WriteLine()
            Next
            srwFile.Close()
            Save2File = True
        Catch ex As Exception
            Throw New Exception("CJournal Save2File: " & ex.Message)
        End Try
    End Function
    'public functions
    
    Public Function LoadJournal4Date(ByVal JournalDate As Date) As CJournal
        ' Clears the collection and fills it with every entry whose JOR_Date equals the given
        ' date. Returns the last row read, or Nothing when there is none, and LoadJournal4MaxDate
        ' relies on that Nothing to mean the day is free.
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournals As Object
        Dim udtJournal As CJournal
        With cmdJournal
            Try
                .Connection = m_Session.Connect2Database
                .CommandText = "SELECT * FROM Journals WHERE JOR_Date=?"
                .Parameters.Add("JournalDate", .GetAdoType(AMFADOType.briterexDBDate)).Value = JournalDate
                rstJournals = .ExecuteReader
                Me.Clear()
                With rstJournals
                    While .Read
                        udtJournal = New CJournal
                        udtJournal.GetValuesFromRS(rstJournals)
                        LoadJournal4Date = udtJournal
                        Me.AddToCollection(udtJournal)
                    End While
                End With
                rstJournals.Close()
            Catch ex As Exception
                Throw New Exception("CJournals LoadJournal4Date: " & ex.Message)
            Finally
                rstJournals = Nothing
                cmdJournal = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Same as LoadJournal4Date, but also requires JOR_FolderID2 to match, with both values bound
    ''' as parameters. Returns the last row read or Nothing, and the collection holds all matches.
    ''' </summary>
    Public Function LoadJournal4DateFolder(ByVal JournalDate As Date, ByVal FolderID As Long) As CJournal
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournals As Object
        Dim udtJournal As CJournal
        With cmdJournal
            Try
                .Connection = m_Session.Connect2Database
                .CommandText = "SELECT * FROM Journals WHERE JOR_Date=? and JOR_FolderID2=?"
                .Parameters.Add("JournalDate", .GetAdoType(AMFADOType.briterexDBDate)).Value = JournalDate
                .Parameters.Add("FolderID2", .GetAdoType(AMFADOType.briterexBigInt)).Value = FolderID
                rstJournals = .ExecuteReader
                Me.Clear()
                With rstJournals
                    While .Read
                        udtJournal = New CJournal
                        udtJournal.GetValuesFromRS(rstJournals)
                        LoadJournal4DateFolder = udtJournal
                        Me.AddToCollection(udtJournal)
                    End While
                End With
                rstJournals.Close()
            Catch ex As Exception
                Throw New Exception("CJournals LoadJournal4DateFolder: " & ex.Message)
            Finally
                rstJournals = Nothing
                cmdJournal = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Filters on JOR_FolderID, the month folder, not FolderID2. The integer is concatenated into
    ''' the criteria, giving for example "JOR_FolderID=42".
    ''' </summary>
    Public Function LoadJournal4Folder(ByVal lngFolderID As Integer) As CJournal
        LoadJournal4Folder = LoadJournalWithCriteria("JOR_FolderID=" & lngFolderID)
    End Function
    ''' <summary>
    ''' strCriteria is appended as raw SQL after WHERE. The collection is cleared and refilled, and
    ''' the last row read is returned, or Nothing when no row matches.
    ''' </summary>
    Public Function LoadJournalWithCriteria(ByRef strCriteria As String) As CJournal
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournals As Object
        Dim udtJournal As CJournal
        With cmdJournal
            Try
                .Connection = m_Session.Connect2Database
                .CommandText = "SELECT * FROM Journals"
                ' An empty criteria string loads the whole table with no ORDER BY. Any other
                ' criteria also sorts by JOR_Date, so the returned last row is the latest-dated
                ' match.
                If strCriteria = "" Then Else .CommandText &= " WHERE " & strCriteria & " ORDER BY JOR_Date"
                rstJournals = .ExecuteReader
                Me.Clear()
                With rstJournals
                    While .Read
                        udtJournal = New CJournal
                        udtJournal.GetValuesFromRS(rstJournals)
                        LoadJournalWithCriteria = udtJournal
                        Me.AddToCollection(udtJournal)
                    End While
                End With
                rstJournals.Close()
            Catch ex As Exception
                Throw New Exception("CJournals LoadJournalWithCriteria: " & ex.Message)
            Finally
                rstJournals = Nothing
                cmdJournal = Nothing
            End Try
        End With
    End Function

    ''' <summary>
    ''' Returns the first entry in udtJournal's folder under OrderBy ascending. It returns Nothing
    ''' both when the folder is empty and when the user declines to drop unsaved changes, so callers
    ''' cannot tell the two apart.
    ''' </summary>
    Public Function GotoFirst(ByVal udtJournal As CJournal, ByVal OrderBy As String) As CJournal
        Dim cmdCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournal As Object
        Dim tempJournal As CJournal
        Dim strSQL As String
        With cmdCommand
            Try
                .Connection = m_Session.Connect2Database
                ' Or evaluates both flags. The prompt appears only when the current entry is
                ' modified or new.
                If udtJournal.IsModified Or udtJournal.IsNew Then
                    Dim intReply As Integer = MsgBox("All changes will be lost. Do you want to continue?", vbYesNo + vbQuestion, "BRITEREX Daily Planner and PIM")
                    If intReply = vbNo Then
                        GotoFirst = Nothing
                        Exit Function
                    End If
                End If
                ' "JOR_CategoryID" sorts by category name through the join rather than by the ID
                ' value. JOR_ID breaks ties so the order is stable.
                If OrderBy = "JOR_CategoryID" Then
                    strSQL = "SELECT Top 1 * FROM Journals LEFT JOIN Categories ON Categories.CAT_ID =Journals.JOR_CategoryID WHERE JOR_FolderID=? ORDER BY CAT_Name  ASC, JOR_ID ASC"
                Else
                    ' OrderBy may hold only letters, digits, underscores and dots. "JOR_Date"
                    ' passes, while "JOR_Date DESC" fails on the space and throws. Appending ""
                    ' turns Nothing into an empty string, which also fails the + in the pattern.
                    If Not Text.RegularExpressions.Regex.IsMatch(OrderBy & "", "^[A-Za-z0-9_\.]+$") Then Throw New Exception("Invalid sort column: " & OrderBy)
                    strSQL = "SELECT Top 1 * FROM Journals WHERE JOR_FolderID=? ORDER BY " & OrderBy & " ASC, JOR_ID ASC"
                End If
                .CommandText = strSQL
                ' Only the folder ID is a parameter; the sort column is concatenated in after the
                ' check above.
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtJournal.FolderID
                rstJournal = .ExecuteReader
                If rstJournal.Read Then
                    tempJournal = New CJournal
                    tempJournal.GetValuesFromRS(rstJournal)
                    rstJournal.Close()
                Else
                    tempJournal = Nothing
                End If
                rstJournal.Close()
                GotoFirst = tempJournal
                ' Every successful call forces a full garbage collection and waits for pending
                ' finalizers before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                GotoFirst = Nothing
                Throw New Exception("CJournals GotoFirst: " & ex.Message)
            Finally
                cmdCommand = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Mirrors GotoFirst with every sort key descending, JOR_ID included. That is the exact reverse
    ''' of GotoFirst's order, so ties resolve to the highest ID.
    ''' </summary>
    Public Function GotoLast(ByVal udtJournal As CJournal, ByVal OrderBy As String) As CJournal
        Dim cmdCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournal As Object
        Dim tempJournal As CJournal
        Dim strSQL As String
        With cmdCommand
            Try
                .Connection = m_Session.Connect2Database
                If udtJournal.IsModified Or udtJournal.IsNew Then
                    Dim intReply As Integer = MsgBox("All changes will be lost. Do you want to continue?", vbYesNo + vbQuestion, "BRITEREX Daily Planner and PIM")
                    If intReply = vbNo Then
                        GotoLast = Nothing
                        Exit Function
                    End If
                End If
                ' For category sorting, rows are ordered by category name through the join, with
                ' JOR_ID DESC breaking ties.
                If OrderBy = "JOR_CategoryID" Then
                    strSQL = "SELECT Top 1 * FROM Journals LEFT JOIN Categories ON Categories.CAT_ID =Journals.JOR_CategoryID WHERE JOR_FolderID=? ORDER BY CAT_Name DESC, JOR_ID DESC"
                Else
                    If Not Text.RegularExpressions.Regex.IsMatch(OrderBy & "", "^[A-Za-z0-9_\.]+$") Then Throw New Exception("Invalid sort column: " & OrderBy)
                    strSQL = "SELECT Top 1 * FROM Journals WHERE JOR_FolderID=? ORDER BY " & OrderBy & " DESC, JOR_ID DESC"
                End If
                .CommandText = strSQL
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtJournal.FolderID
                rstJournal = .ExecuteReader
                If rstJournal.Read Then
                    tempJournal = New CJournal
                    tempJournal.GetValuesFromRS(rstJournal)
                    rstJournal.Close()
                Else
                    tempJournal = Nothing
                End If
                rstJournal.Close()
                GotoLast = tempJournal
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                GotoLast = Nothing
                Throw New Exception("CJournals GotoLast: " & ex.Message)
            Finally
                cmdCommand = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Reads all of the folder's entries in the same ascending order GotoFirst uses and returns the
    ''' row right after the current JOR_ID. Example: with rows ordered by ID 7, 3, 9 and current 3,
    ''' it returns 9. If the current entry is 9, or its ID is not in the folder, it returns Nothing.
    ''' </summary>
    Public Function GotoNext(ByVal udtJournal As CJournal, ByVal OrderBy As String) As CJournal
        Dim cmdCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournal As Object
        Dim strSQL As String
        Dim blnFound As Boolean
        With cmdCommand
            Try
                ' Preset so that every path which finds no following row returns Nothing.
                GotoNext = Nothing
                .Connection = m_Session.Connect2Database
                If udtJournal.IsModified Or udtJournal.IsNew Then
                    Dim intReply As Integer = MsgBox("All changes will be lost. Do you want to continue?", vbYesNo + vbQuestion, "BRITEREX Daily Planner and PIM")
                    If intReply = vbNo Then
                        GotoNext = Nothing
                        Exit Function
                    End If
                End If
                If OrderBy = "JOR_CategoryID" Then
                    strSQL = "SELECT  * FROM Journals LEFT JOIN Categories ON Categories.CAT_ID =Journals.JOR_CategoryID WHERE JOR_FolderID=? ORDER BY CAT_Name ASC, JOR_ID ASC"
                Else
                    If Not Text.RegularExpressions.Regex.IsMatch(OrderBy & "", "^[A-Za-z0-9_\.]+$") Then Throw New Exception("Invalid sort column: " & OrderBy)
                    strSQL = "SELECT * FROM Journals WHERE JOR_FolderID=? ORDER BY " & OrderBy & " ASC, JOR_ID ASC"
                End If
                .CommandText = strSQL
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtJournal.FolderID
                rstJournal = .ExecuteReader
                blnFound = False
                ' The scan stops at the row after the match, so only rows up to that point are
                ' read.
                While rstJournal.Read
                    If blnFound Then
                        GotoNext = New CJournal
                        GotoNext.GetValuesFromRS(rstJournal)
                        Exit While
                    Else
                        ' The row's JOR_ID is compared late-bound with the entry's ID, and only
                        ' the first match sets the flag.
                        If rstJournal.Item("JOR_ID") = udtJournal.ID Then blnFound = True
                    End If
                End While
                rstJournal.Close()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                GotoNext = Nothing
                Throw New Exception("CJournals GotoNext: " & ex.Message)
            Finally
                cmdCommand = Nothing
            End Try
        End With
    End Function
    ''' <summary>
    ''' Runs the same scan as GotoNext over the fully reversed order, so the row after the match is
    ''' the one before it in ascending order. Example: ascending IDs 7, 3, 9 read as 9, 3, 7, and
    ''' current 3 returns 7.
    ''' </summary>
    Public Function GotoPrevious(ByVal udtJournal As CJournal, ByVal OrderBy As String) As CJournal
        Dim cmdCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournal As Object
        Dim strSQL As String
        Dim blnFound As Boolean
        With cmdCommand
            Try
                GotoPrevious = Nothing
                .Connection = m_Session.Connect2Database
                If udtJournal.IsModified Or udtJournal.IsNew Then
                    Dim intReply As Integer = MsgBox("All changes will be lost. Do you want to continue?", vbYesNo + vbQuestion, "BRITEREX Daily Planner and PIM")
                    If intReply = vbNo Then
                        GotoPrevious = Nothing
                        Exit Function
                    End If
                End If
                If OrderBy = "JOR_CategoryID" Then
                    strSQL = "SELECT * FROM Journals LEFT JOIN Categories ON Categories.CAT_ID =Journals.JOR_CategoryID WHERE JOR_FolderID=? ORDER BY CAT_Name DESC, JOR_ID DESC"
                Else
                    If Not Text.RegularExpressions.Regex.IsMatch(OrderBy & "", "^[A-Za-z0-9_\.]+$") Then Throw New Exception("Invalid sort column: " & OrderBy)
                    strSQL = "SELECT * FROM Journals WHERE JOR_FolderID=? ORDER BY " & OrderBy & " DESC, JOR_ID DESC"
                End If
                .CommandText = strSQL
                .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtJournal.FolderID
                rstJournal = .ExecuteReader
                blnFound = False
                While rstJournal.Read
                    If blnFound Then
                        GotoPrevious = New CJournal
                        GotoPrevious.GetValuesFromRS(rstJournal)
                        Exit While
                    Else
                        If rstJournal.Item("JOR_ID") = udtJournal.ID Then blnFound = True
                    End If
                End While
                rstJournal.Close()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                GotoPrevious = Nothing
                Throw New Exception("CJournals GotoPrevious: " & ex.Message)
            Finally
                cmdCommand = Nothing
            End Try
        End With
    End Function

    ''' <summary>
    ''' Returns the FLD_ID of the first journal-type folder whose FLD_Options is 1. If no row
    ''' matches, the function is never assigned and returns 0, which Add and Update then use as the
    ''' new year folder's parent.
    ''' </summary>
    Private Function GetMainJournalFolderID() As Integer
        Dim cmdCommand As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstFolders As Object
        Dim strSQL As String
        With cmdCommand
            Try
                .Connection = m_Session.Connect2Database
                ' The folder-type enum is written into the SQL as its integer value.
                strSQL = "SELECT FLD_ID FROM Folders WHERE FLD_Type=" & CType(CFolder.FolderType.FT_JOURNAL, Integer) & " AND FLD_Options=1"
                .CommandText = strSQL
                rstFolders = .ExecuteReader
                If rstFolders.Read Then
                    GetMainJournalFolderID = rstFolders("FLD_ID")
                End If
                rstFolders.Close()
            Catch ex As Exception
                Throw New Exception("CFolders GetMainJournalFolderID: " & ex.Message)
            Finally
                cmdCommand = Nothing
            End Try
        End With
    End Function
#End Region
    ''' <summary>
    ''' Replaces the collection's contents with every journal row, then copies each entry's date
    ''' into an array in read order. Read order is unsorted, because an empty criteria adds no ORDER
    ''' BY.
    ''' </summary>
    Public Function GetUsedDate() As Date()
        With Me
            .LoadJournalWithCriteria("")
            Dim i As Long
            Dim Journal As CJournal
            ' The array is sized from Count after the reload above, so it reflects the full table.
            Dim all_date(Me.Count) As Date

            For Each Journal In Me
                all_date(i) = Journal.JournalDate()
                i += 1

            Next
            Return all_date
        End With
    End Function
    ''' <summary>
    ''' Returns the day after the latest entry in the month the folder stands for. For example, a
    ''' latest entry on the 14th gives the 15th. If that day falls in the next month and already has
    ''' an entry, the search continues in that month. Returns Now() when the month has no entry.
    ''' </summary>
    Public Function LoadJournal4MaxDate(ByVal FolderID As Integer) As Date
        ' The summary above covers the result. The code below picks the month to search from the
        ' folder's Description: "Month" and "Year" folders are resolved from their names, and any
        ' other folder uses the current month.
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournals As Object
        Dim strCriteria As String
        Dim temp_date, new_date As Date
        Try
            LoadJournal4MaxDate = Now()
            Dim folder As CFolders = New CFolders(m_Session)
            Dim udtFolder As CFolder = New CFolder()
            With cmdJournal
                .Connection = m_Session.Connect2Database
                strCriteria = "select max(JOR_Date) from Journals where year(JOR_Date)= ? and month(JOR_Date)=?"
                .CommandText = strCriteria
                udtFolder = folder.Load(FolderID)
                ' For a month folder, the year comes from the parent folder's name and the month
                ' number from the folder's own name, which Add and Update set with MonthName.
                If udtFolder.Description = "Month" Then
                    .Parameters.Add("Year", .GetAdoType(AMFADOType.briterexInteger)).Value = folder.GetFolderName(udtFolder.ParentID)
                    .Parameters.Add("Month", .GetAdoType(AMFADOType.briterexInteger)).Value = MonthNumber(udtFolder.Name)
                ElseIf udtFolder.Description = "Year" Then
                    .Parameters.Add("Year", .GetAdoType(AMFADOType.briterexInteger)).Value = udtFolder.Name
                    ' A year folder fixes only the year; the month searched is the current
                    ' calendar month.
                    .Parameters.Add("Month", .GetAdoType(AMFADOType.briterexInteger)).Value = Now().Month
                Else
                    ' Any other folder, the main journal folder included, searches the current
                    ' year and month.
                    .Parameters.Add("Year", .GetAdoType(AMFADOType.briterexInteger)).Value = Now().Year
                    .Parameters.Add("Month", .GetAdoType(AMFADOType.briterexInteger)).Value = Now().Month
                End If
                rstJournals = .ExecuteReader
                ' MAX over no rows returns one NULL row, so this check keeps the Now() default for
                ' an empty month.
                If rstJournals.Read AndAlso Not rstJournals.IsDBNull(0) Then
                    ' Example: a latest entry on January 31 gives February 1. The months then
                    ' differ, so February 1 is checked for an existing entry before it is
                    ' returned.
                    temp_date = (rstJournals.GetDateTime(0)).AddDays(1)
                    new_date = rstJournals.GetDateTime(0)
                    rstJournals.Close()
                    cmdJournal = Nothing
                    If new_date.Month = temp_date.Month Then
                        LoadJournal4MaxDate = temp_date
                    Else
                        ' LoadJournal4Date also clears and refills this instance's collection as a
                        ' side effect.
                        If LoadJournal4Date(temp_date) Is Nothing Then
                            LoadJournal4MaxDate = temp_date
                        Else
                            ' This hands off to the year-and-month overload for the following
                            ' month, which repeats the same step. The search can therefore advance
                            ' month by month for as long as each next month's first day already
                            ' has an entry.
                            LoadJournal4MaxDate = LoadJournal4MaxDate(temp_date.Year, temp_date.Month)
                        End If
                    End If
                End If
                rstJournals.Close()
            End With

        Catch ex As Exception
            Throw New Exception("CFolders LoadJournal4MaxDate: " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same search as the folder overload, for an explicit year and month. temp_date and new_date
    ''' are Object, so .Month and .AddDays are resolved late-bound at run time.
    ''' </summary>
    Public Function LoadJournal4MaxDate(ByVal Year As Integer, ByVal Month As Integer) As Date
        Dim cmdJournal As New CAMFADO.Command(m_Session.AdoMode)
        Dim rstJournals As Object
        Dim strCriteria As String
        Dim temp_date, new_date As Object

        Try
            ' Now() is what callers receive when the month has no entries.
            LoadJournal4MaxDate = Now()
            Dim folder As CFolders = New CFolders(m_Session)
            With cmdJournal
                .Connection = m_Session.Connect2Database
                strCriteria = "select max(JOR_Date) from Journals where year(JOR_Date)= ? and month(JOR_Date)=?"
                .CommandText = strCriteria
                .Parameters.Add("Year", .GetAdoType(AMFADOType.briterexInteger)).Value = Year
                .Parameters.Add("Month", .GetAdoType(AMFADOType.briterexInteger)).Value = Month

                rstJournals = .ExecuteReader
                If rstJournals.Read AndAlso Not rstJournals.IsDBNull(0) Then
                    ' Example: a latest entry on the 14th of the month gives the 15th, and because
                    ' the month is unchanged that day is returned directly.
                    temp_date = (rstJournals.GetDateTime(0)).AddDays(1)
                    new_date = rstJournals.GetDateTime(0)
                    rstJournals.Close()

                    If new_date.Month = temp_date.Month Then
                        LoadJournal4MaxDate = temp_date
                    Else
                        If LoadJournal4Date(temp_date) Is Nothing Then
                            LoadJournal4MaxDate = temp_date
                        Else
                            LoadJournal4MaxDate = LoadJournal4MaxDate(temp_date.Year, temp_date.Month)
                        End If
                    End If
                End If
                rstJournals.Close()
            End With

        Catch ex As Exception
            Throw New Exception("CFolders LoadJournal4MaxDate: " & ex.Message)
        End Try

    End Function
End Class
