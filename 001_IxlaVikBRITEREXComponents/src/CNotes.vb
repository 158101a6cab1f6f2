' Keeps an in-memory collection of CNote objects tied to one CSession, and reads and writes the
' Notes table through parameterized commands built on that session's ADO mode and connection. Load
' and the LoadNotes methods turn result rows into CNote objects with GetValuesFromRS; Add,
' AddNotes, Update and Delete first check the session's IsDataViewer flag and show a message box
' instead of writing. The Goto methods move through the notes of one folder in a chosen sort
' order, asking before they leave a note with unsaved changes. Copy, CopyToHTML, Save2File and
' ReadFromFile move note text to and from strings or files, with folder and category names looked
' up by ID.
Imports IxlaVik.BRITEREXWinClasses
''' <summary>
''' CNotes Class
''' </summary>
Public Class CNotes
  Inherits CAMFCollection

  ''' <summary>
  ''' Session set once by the constructor; every method takes its ADO mode, database connection,
  ''' rights flag and connection state from it.
  ''' </summary>
  Private m_Session As CSession

  ''' <summary>
  ''' The parameterless constructor always throws, so an instance can only be built with a session.
  ''' </summary>
  Sub New()
    Throw New Exception("CNotes New: Invalid constructor call - use Session object ")
  End Sub

  Public Sub New(ByRef oSession As CSession)
    ' Any failure here, including a session that cannot answer IsUserConnected, is rethrown with a
    ' "CNotes New: " prefix. The not-connected case therefore reaches the caller as "CNotes New:
    ' CNotes New: User is not connected".
    Try
      m_Session = oSession

      If Not m_Session.IsUserConnected Then
        Throw New Exception("CNotes New: User is not connected")
      End If
    Catch exc As Exception
      Throw New Exception("CNotes New: " & exc.Message)
    End Try
  End Sub

  ''' <summary>
  '''  Loads specified note from the database
  ''' </summary>
  ''' <param name="NoteID">note ID as per the database </param>
  Public Function Load(ByVal NoteID As Long) As CNote
    ' The command is built from the session's AdoMode, and GetAdoType maps each AMFADOType onto
    ' the provider type for that mode.
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object

    Try
      ' Stays Nothing when no row matches the ID, so a caller cannot tell a missing note from a
      ' blocked load without catching the exception.
      Load = Nothing

      With cmTmp
        .Connection = m_Session.Connect2Database
        .CommandText = "SELECT * FROM Notes WHERE NOT_ID=?"
        .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = NoteID
        rsTmp = .ExecuteReader

        If rsTmp.Read() Then
          Load = New CNote
          Load.GetValuesFromRS(rsTmp)
        End If
      End With
    Catch exc As Exception
      Load = Nothing
      Throw New Exception("CNotes Load: " & exc.Message)
    Finally
      rsTmp = Nothing
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  adds new note to the database 
  ''' </summary>
  Public Function Add(ByRef oNote As CNote) As Long
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)

    Try
      ' A viewer-only session gets a message box and leaves the function at once, so the caller
      ' receives the default return value of 0 and the note keeps its old ID.
      If m_Session.IsDataViewer Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      With cmTmp
        .Connection = m_Session.Connect2Database
        .CommandText = "INSERT INTO Notes (NOT_FolderID,NOT_CategoryID,NOT_Text,NOT_Title,NOT_ColorCodingID) VALUES (?,?,?,?,?)"
        ' The ? placeholders carry no names, so values bind by the order of these Add calls, which
        ' must match the column list in the INSERT.
        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = oNote.FolderID
        .Parameters.Add("CategoryID", .GetAdoType(AMFADOType.briterexInteger)).Value = oNote.CategoryID
        .Parameters.Add("Text", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oNote.Text
        .Parameters.Add("Title", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oNote.Title
        .Parameters.Add("ColorCoding", .GetAdoType(AMFADOType.briterexBigInt)).Value = oNote.ColorCodingID

        .ExecuteNonQuery()
        ' The identity query takes no parameters, so the five insert values are cleared before the
        ' same command and connection are reused.
        .Parameters.Clear()
        ' @@IDENTITY is the last identity value made on this connection, so it has to run right
        ' after the INSERT on the same connection to return the new NOT_ID.
        .CommandText = "SELECT @@IDENTITY"
        Add = .ExecuteScalar
        ' The new key is written back into the caller's note before ResetFlags, so the object now
        ' stands for a saved row.
        oNote.ID = Add
        oNote.ResetFlags()
      End With
    Catch exc As Exception
      Add = 0
      Throw New Exception("CNote Save: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  adds new notes to the database 
  ''' </summary>
  Public Function AddNotes(ByRef oNote As CNote) As Boolean
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)

    Try
      ' Same insert as Add, but the result is a Boolean: True once the ID is written back, and the
      ' default False when the viewer check stops it.
      If m_Session.IsDataViewer Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      With cmTmp
        .Connection = m_Session.Connect2Database
        .CommandText = "INSERT INTO Notes (NOT_FolderID,NOT_CategoryID,NOT_Text,NOT_Title,NOT_ColorCodingID) VALUES (?,?,?,?,?)"
        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = oNote.FolderID
        .Parameters.Add("CategoryID", .GetAdoType(AMFADOType.briterexInteger)).Value = oNote.CategoryID
        .Parameters.Add("Text", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oNote.Text
        .Parameters.Add("Title", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oNote.Title
        .Parameters.Add("ColorCoding", .GetAdoType(AMFADOType.briterexBigInt)).Value = oNote.ColorCodingID

        .ExecuteNonQuery()
        .Parameters.Clear()
        .CommandText = "SELECT @@IDENTITY"
        oNote.ID = .ExecuteScalar
        oNote.ResetFlags()
        Return True
      End With
    Catch exc As Exception
      AddNotes = False
      Throw New Exception("CNote Save: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function


  ''' <summary>
  '''  updates certain note in database 
  ''' </summary>
  Public Function Update(ByRef oNote As CNote) As Long
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)

    Try
      If m_Session.IsDataViewer Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "BRITEREX Daily Planner and PIM")
        Exit Function
      End If

      With cmTmp
        .Connection = m_Session.Connect2Database
        ' NOT_DateLastUpdate is taken from the client clock (Now), not from the database server,
        ' and NOT_ID, bound last, picks the row to change.
        .CommandText = "UPDATE Notes SET NOT_FolderID=?,NOT_CategoryID=?,NOT_Text=?,NOT_Title=?,NOT_DateLastUpdate=?,NOT_ColorCodingID=? WHERE NOT_ID=?"
        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = oNote.FolderID
        .Parameters.Add("CategoryID", .GetAdoType(AMFADOType.briterexInteger)).Value = oNote.CategoryID
        .Parameters.Add("Text", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oNote.Text
        .Parameters.Add("Title", .GetAdoType(AMFADOType.briterexLongVarChar)).Value = oNote.Title
        .Parameters.Add("DateLastUpdate", .GetAdoType(AMFADOType.briterexDate)).Value = Now
        .Parameters.Add("ColorCoding", .GetAdoType(AMFADOType.briterexBigInt)).Value = oNote.ColorCodingID
        ' The ID is bound last to match the final ? in the WHERE clause; a note whose ID matches
        ' no row changes nothing and raises no error here.
        .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = oNote.ID
        .ExecuteNonQuery()
        oNote.ResetFlags()
      End With
    Catch exc As Exception
      cmTmp = Nothing
      Throw New Exception("CNotes Update: " & exc.Message)
    End Try
  End Function
  ''' <summary>
  '''  deletes certain note from the database 
  ''' </summary>
  ''' <param name="lngNoteID">note ID </param>
  Public Sub Delete(ByVal lngNoteID As Integer)
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)

    Try
      If m_Session.IsDataViewer Then
        MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "BRITEREX Daily Planner and PIM")
        Exit Sub
      End If

      With cmTmp
        .Connection = m_Session.Connect2Database
        .CommandText = "DELETE FROM Notes WHERE NOT_ID=?"
        ' The Integer argument is bound as a BigInt parameter, the same type Load uses for NOT_ID.
        .Parameters.Add("ID", .GetAdoType(AMFADOType.briterexBigInt)).Value = lngNoteID
        .ExecuteNonQuery()
      End With
    Catch exc As Exception
      Throw New Exception("CNotes Delete: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Sub

  ''' <summary>
  '''  loads notes in the collection that are in accordance with selected folder 
  ''' </summary>
  ''' <param name="lngFolderID">folder ID </param>
  Public Function LoadNotes4Folder(ByVal lngFolderID As Integer) As CNote
    ' The folder ID is an Integer, so the concatenated criteria holds only digits and an optional
    ' minus sign, e.g. "NOT_FolderID=12".
    Return LoadNotesWithCriteria("NOT_FolderID=" & lngFolderID)
  End Function
  ''' <summary>
  ''' Same folder filter as LoadNotes4Folder, but goes through LoadNotesWithCriteria1, which returns
  ''' True when loading finishes.
  ''' </summary>
  Public Function LoadNotes4Folder1(ByVal lngFolderID As Integer) As Boolean
    Return LoadNotesWithCriteria1("NOT_FolderID=" & lngFolderID)
  End Function
  ''' <summary>
  '''  loads notes in collection according to criteria
  ''' </summary>
  ''' <param name="strCriteria">SQL selection criteria</param>
  Public Function LoadNotesWithCriteria(ByRef strCriteria As String) As CNote
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim udtNote As CNote

    Try
      With cmTmp
        .Connection = m_Session.Connect2Database              'Connect to database
        .CommandText = "SELECT * FROM Notes"
        ' An empty criteria string selects every row of Notes. Otherwise the text is appended
        ' after WHERE exactly as given.
        If strCriteria <> "" Then
          .CommandText = .CommandText & " WHERE " & strCriteria
        End If

        rsTmp = .ExecuteReader                              'Get records with given criteria

        ' Clear runs only after ExecuteReader succeeds, so a failed query leaves the earlier
        ' contents of the collection in place.
        Me.Clear()

        With rsTmp
          While .Read
            udtNote = New CNote
            udtNote.GetValuesFromRS(rsTmp)
            ' Rows are added in the order the reader returns them; no ORDER BY is applied, so that
            ' order is whatever the database gives.
            Me.AddToCollection(udtNote)                             'Add object to collection
          End While
        End With
      End With

    Catch exc As Exception
      Throw New Exception("CNotes LoadNotesWithCriteria: " & exc.Message)
    Finally
      rsTmp = Nothing
      cmTmp = Nothing
    End Try
  End Function
  Public Function LoadNotesWithCriteria1(ByRef strCriteria As String) As Boolean
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim udtNote As CNote

    Try
      With cmTmp
        .Connection = m_Session.Connect2Database              'Connect to database
        .CommandText = "SELECT * FROM Notes"
        If strCriteria <> "" Then
          .CommandText = .CommandText & " WHERE " & strCriteria
        End If

        rsTmp = .ExecuteReader                              'Get records with given criteria

        ' As in LoadNotesWithCriteria, the collection is emptied only after the query has run,
        ' then refilled from every row read.
        Me.Clear()

        With rsTmp
          While .Read
            udtNote = New CNote
            udtNote.GetValuesFromRS(rsTmp)
            Me.AddToCollection(udtNote)                             'Add object to collection
          End While
        End With

        Return True
      End With

    Catch exc As Exception
      LoadNotesWithCriteria1 = False
      Throw New Exception("CNotes LoadNotesWithCriteria1: " & exc.Message)
    Finally
      rsTmp = Nothing
      cmTmp = Nothing
    End Try
  End Function
  ''' <summary>
  '''  saves notes text to the file
  ''' </summary>
  ''' <param name="oNote">note object </param>
  ''' <param name="strFile">file name </param>
  Public Function Save2File(ByRef oNote As CNote, ByRef strFile As String) As Boolean
    Dim oStreamWriter As IO.StreamWriter

    Try
      ' Both branches start the file empty. The StreamWriter path constructor overwrites an
      ' existing file, and CreateText makes a new one.
      If IO.File.Exists(strFile) Then
        oStreamWriter = New IO.StreamWriter(strFile)
      Else
        oStreamWriter = IO.File.CreateText(strFile)
      End If

      With oStreamWriter
        ' The five lines are written in a fixed order, each as a label, three spaces and a value.
        ' Folder and category names each cost a separate database query.
        .WriteLine("Title:" & "   " & oNote.Title)
        .WriteLine("Text:" & "   " & oNote.Text)
        .WriteLine("Folder:" & "   " & GetFolderName(oNote.FolderID))
        .WriteLine("Category:" & "   " & GetCategoryName(oNote.CategoryID))
        .WriteLine("Date last updated:" & "   " & oNote.DateLastUpdate.ToShortDateString)
        .Close()

        Return True
      End With

    Catch exc As Exception
      Throw New Exception("CNotes Save2File: " & exc.Message)
    Finally
    End Try
  End Function

  ''' <summary>
  '''  builds note text for copying 
  ''' </summary>
  ''' <param name="oNote">contained in note object note text </param>
  Public Function Copy(ByRef oNote As CNote) As String
    Try
      With oNote
        ' Copy starts as Nothing, and & treats Nothing as an empty string, so the first line
        ' starts the text cleanly. Every line ends with CRLF.
        Copy = Copy & "Title:" & "   " & .Title & vbCrLf
        Copy = Copy & "Text:" & "   " & .Text & vbCrLf
        Copy = Copy & "Folder:" & "   " & Me.GetFolderName(.FolderID) & vbCrLf
        Copy = Copy & "Category:" & "   " & Me.GetCategoryName(.CategoryID) & vbCrLf
        Copy = Copy & "Date last updated:" & "   " & .DateLastUpdate.ToShortDateString & vbCrLf
      End With

    Catch exc As Exception
      Throw New Exception("CNotes Copy: " & exc.Message)
    Finally
    End Try
  End Function

  ''' <summary>
  '''  builds note text for copying in HTML format
  ''' </summary>
  ''' <param name="oNote">contained in note object note text </param>
  Public Function CopyToHTML(ByRef oNote As CNote) As String
    Try
      With oNote
        ' Same five labelled fields as Copy, separated by <BR> in place of CRLF; the note values
        ' are inserted unchanged.
        CopyToHTML = CopyToHTML & "Title:" & "   " & .Title & "<BR>"
        CopyToHTML = CopyToHTML & "Text:" & "   " & .Text & "<BR>"
        CopyToHTML = CopyToHTML & "Folder:" & "   " & Me.GetFolderName(.FolderID) & "<BR>"
        CopyToHTML = CopyToHTML & "Category:" & "   " & Me.GetCategoryName(.CategoryID) & "<BR>"
        CopyToHTML = CopyToHTML & "Date last updated:" & "   " & .DateLastUpdate.ToShortDateString & "<BR>"
      End With

    Catch exc As Exception
      Throw New Exception("CNotes CopyToHTML: " & exc.Message)
    Finally
    End Try
  End Function
  ''' <summary>
  '''  reads note text from the file
  ''' </summary>
  ''' <param name="oNote">note object </param>
  ''' <param name="strFile">file name </param>
  Public Function ReadFromFile(ByRef oNote As CNote, ByRef strFile As String) As Boolean
    Dim oStreamReader As IO.StreamReader

    Try
      ' A missing file throws here, and the catch below adds its own prefix, so the message starts
      ' "CNotes ReadFromFile: CNote ReadFromFile:".
      If IO.File.Exists(strFile) Then
        oStreamReader = New IO.StreamReader(strFile)
      Else
        Throw New Exception("CNote ReadFromFile: File is not exists")
      End If

      ' The file replaces the note's whole Text rather than adding to it. An empty file leaves
      ' Text as "".
      oNote.Text = ""

      With oStreamReader
        ' Peek returns -1 at end of stream, so the loop reads every line. ReadLine strips the line
        ' ending and character 13 alone is put back, so "a" CRLF "b" becomes "a" CR "b" CR.
        While .Peek >= 0
          oNote.Text = oNote.Text & .ReadLine & Convert.ToChar(13)
        End While
        .Close()
      End With

      Return True

    Catch exc As Exception
      ReadFromFile = False
      Throw New Exception("CNotes ReadFromFile: " & exc.Message)
    End Try
  End Function

  ''' <summary>
  '''  defines note object as currently retrieved first, according to sort criteria
  ''' </summary>
  ''' <param name="udtNote">object note </param>
  ''' <param name="OrderBy">sort column </param>
  Public Function GotoFirst(ByVal udtNote As CNote, ByVal OrderBy As String) As CNote
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim intAnswer As Integer
    Dim strCmd As String

    Try
      With cmTmp
        .Connection = m_Session.Connect2Database

        ' A modified or new note asks before moving. Answering No returns Nothing, the same result
        ' as an empty folder.
        If udtNote.IsModified Or udtNote.IsNew Then
          intAnswer = MsgBox("All changes will be lost. Do you want to continue?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
          If intAnswer = MsgBoxResult.No Then
            Return Nothing
          End If
        End If

        ' Sorting by category uses a LEFT JOIN so notes sort by category name rather than numeric
        ' ID, and notes with no matching category still appear.
        If OrderBy = "NOT_CategoryID" Then
          strCmd = "SELECT Top 1 * FROM Notes LEFT JOIN Categories ON Categories.CAT_ID =Notes.NOT_CategoryID " & _
                   "WHERE NOT_FolderID=? ORDER BY CAT_Name  ASC, NOT_ID ASC"
        Else
          ' Any other sort column is placed directly into the SQL text, so it must pass
          ' IsSafeOrderBy; only the folder ID is a bound parameter.
          If Not IsSafeOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
          ' NOT_ID is the second sort key, so notes with equal sort values have a fixed order
          ' shared with GotoLast, GotoNext and GotoPrevious.
          strCmd = "SELECT Top 1 * FROM Notes WHERE NOT_FolderID=? ORDER BY " & OrderBy & " ASC, NOT_ID ASC"
        End If

        .CommandText = strCmd

        ' The folder comes from the note passed in, so the first note is searched within that
        ' note's folder.
        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtNote.FolderID
        rsTmp = .ExecuteReader

        If rsTmp.Read Then
          GotoFirst = New CNote
          GotoFirst.GetValuesFromRS(rsTmp)
          rsTmp.Close()
        Else
          ' An empty folder gives Nothing. The forced garbage collection below still runs on both
          ' the found and empty paths.
          GotoFirst = Nothing
        End If

        'Release memory
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
      End With
    Catch exc As Exception
      GotoFirst = Nothing
      Throw New Exception("CNotes GotoFirst: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  defines note object as currently retrieved last, according to sort criteria
  ''' </summary>
  ''' <param name="udtNote">object note </param>
  ''' <param name="OrderBy">sort column </param>
  Public Function GotoLast(ByVal udtNote As CNote, ByVal OrderBy As String) As CNote
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim intAnswer As Integer
    Dim strCmd As String

    Try
      With cmTmp
        .Connection = m_Session.Connect2Database

        If udtNote.IsModified Or udtNote.IsNew Then
          intAnswer = MsgBox("All changes will be lost. Do you want to continue?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
          If intAnswer = MsgBoxResult.No Then
            Return Nothing
          End If
        End If

        ' Mirrors GotoFirst with both sort keys descending, so the top row is the last note in
        ' ascending order.
        If OrderBy = "NOT_CategoryID" Then
          strCmd = "SELECT Top 1 * FROM Notes LEFT JOIN Categories ON Categories.CAT_ID =Notes.NOT_CategoryID " & _
                       "WHERE NOT_FolderID=? ORDER BY CAT_Name DESC, NOT_ID DESC"
        Else
          If Not IsSafeOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
          strCmd = "SELECT Top 1 * FROM Notes WHERE NOT_FolderID=? ORDER BY " & OrderBy & " DESC, NOT_ID DESC"
        End If

        .CommandText = strCmd
        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtNote.FolderID
        rsTmp = .ExecuteReader

        If rsTmp.Read Then
          GotoLast = New CNote
          GotoLast.GetValuesFromRS(rsTmp)
          rsTmp.Close()
        Else
          GotoLast = Nothing
        End If

        'Release memory
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
      End With
    Catch exc As Exception
      GotoLast = Nothing
      Throw New Exception("CNotes GotoLast: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  defines note object as next in selection, according to sort criteria
  ''' </summary>
  ''' <param name="udtNote">object note </param>
  ''' <param name="OrderBy">sort column </param>
  Public Function GotoNext(ByVal udtNote As CNote, ByVal OrderBy As String) As CNote
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim blnFound As Boolean
    Dim intAnswer As Integer
    Dim strCmd As String

    Try
      ' Starts as Nothing, so if the current note is last, or its ID is not found in the folder,
      ' Nothing is returned.
      GotoNext = Nothing

      With cmTmp
        .Connection = m_Session.Connect2Database

        If udtNote.IsModified Or udtNote.IsNew Then
          intAnswer = MsgBox("All changes will be lost. Do you want to continue?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
          If intAnswer = MsgBoxResult.No Then
            Return Nothing
          End If
        End If

        If OrderBy = "NOT_CategoryID" Then
          strCmd = "SELECT  * FROM Notes LEFT JOIN Categories ON Categories.CAT_ID =Notes.NOT_CategoryID " & _
                   "WHERE NOT_FolderID=? ORDER BY CAT_Name ASC, NOT_ID ASC"
        Else
          If Not IsSafeOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
          ' Unlike GotoFirst, there is no TOP 1: every note in the folder is read in order so that
          ' the current one can be found.
          strCmd = "SELECT * FROM Notes WHERE NOT_FolderID=? ORDER BY " & OrderBy & " ASC, NOT_ID ASC"
        End If

        .CommandText = strCmd

        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtNote.FolderID
        rsTmp = .ExecuteReader

        blnFound = False

        ' Scans for the row whose NOT_ID equals the current note's ID and returns the row after
        ' it. With ascending IDs 3, 7, 9 and current 7, the result is 9; with current 9 the loop
        ' ends and the result is Nothing.
        While rsTmp.Read
          If blnFound Then
            GotoNext = New CNote
            GotoNext.GetValuesFromRS(rsTmp)
            Exit While
          End If

          ' Matching is by ID alone, so the current note's sort value in the database decides
          ' where it sits, not any unsaved value held in the object.
          If rsTmp.Item("NOT_ID") = udtNote.ID Then
            blnFound = True
          End If
        End While

        'Release memory
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
      End With
    Catch exc As Exception
      GotoNext = Nothing
      Throw New Exception("CNotes GotoNext: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  defines note object as previous in selection, according to sort criteria
  ''' </summary>
  ''' <param name="udtNote">object note </param>
  ''' <param name="OrderBy">sort column </param>
  Public Function GotoPrevious(ByVal udtNote As CNote, ByVal OrderBy As String) As CNote
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim blnFound As Boolean
    Dim intAnswer As Integer
    Dim strCmd As String

    Try
      GotoPrevious = Nothing

      With cmTmp
        .Connection = m_Session.Connect2Database

        If udtNote.IsModified Or udtNote.IsNew Then
          intAnswer = MsgBox("All changes will be lost. Do you want to continue?", _
                             MsgBoxStyle.Question + MsgBoxStyle.YesNo, "BRITEREX Daily Planner and PIM")
          If intAnswer = MsgBoxResult.No Then
            Return Nothing
          End If
        End If

        If OrderBy = "NOT_CategoryID" Then
          strCmd = "SELECT * FROM Notes LEFT JOIN Categories ON Categories.CAT_ID =Notes.NOT_CategoryID " & _
                   "WHERE NOT_FolderID=? ORDER BY CAT_Name DESC, NOT_ID DESC"
        Else
          If Not IsSafeOrderBy(OrderBy) Then Throw New Exception("Invalid sort column")
          ' Descending order turns the same "row after the current one" scan into a move
          ' backwards. With IDs 3, 7, 9 read as 9, 7, 3 and current 7, the result is 3.
          strCmd = "SELECT * FROM Notes WHERE NOT_FolderID=? ORDER BY " & OrderBy & " DESC, NOT_ID DESC"
        End If

        .CommandText = strCmd

        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = udtNote.FolderID
        rsTmp = .ExecuteReader

        blnFound = False
        While rsTmp.Read
          If blnFound Then
            GotoPrevious = New CNote
            GotoPrevious.GetValuesFromRS(rsTmp)
            Exit While
          End If

          If rsTmp.Item("NOT_ID") = udtNote.ID Then
            blnFound = True
          End If
        End While

        'Release memory
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
      End With
    Catch exc As Exception
      GotoPrevious = Nothing
      Throw New Exception("CNotes GotoPrevious: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  checks that a sort column name holds only letters, digits, underscores and dots
  ''' </summary>
  ''' <param name="strOrderBy">sort column </param>
  Private Function IsSafeOrderBy(ByVal strOrderBy As String) As Boolean
    ' Nothing or an empty string is rejected, so an empty sort column never reaches the ORDER BY.
    If strOrderBy Is Nothing OrElse strOrderBy = "" Then Return False
    Dim chTmp As Char
    For Each chTmp In strOrderBy
      ' Only letters, digits, underscores and dots pass, so "Notes.NOT_Title" is accepted while
      ' "NOT_Title DESC" fails on the space. Char.IsLetterOrDigit also accepts non-ASCII letters.
      If Not (Char.IsLetterOrDigit(chTmp) OrElse chTmp = "_"c OrElse chTmp = "."c) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  '''  gets category name from the database by the categoty ID 
  ''' </summary>
  ''' <param name="CategoryID">category ID </param>
  Public Function GetCategoryName(ByVal CategoryID As Object) As String
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim strCmd As String

    ' Returns "" when no category row has the given ID. Any query failure is rethrown with a
    ' prefix rather than returned as "".
    GetCategoryName = ""

    Try
      With cmTmp
        .Connection = m_Session.Connect2Database
        strCmd = "SELECT CAT_Name FROM Categories WHERE CAT_ID=?"
        .CommandText = strCmd
        ' The ID arrives as Object and is bound as an Integer parameter, so its conversion to that
        ' type happens when the parameter value is used.
        .Parameters.Add("CategoryID", .GetAdoType(AMFADOType.briterexInteger)).Value = CategoryID

        rsTmp = .ExecuteReader

        If rsTmp.Read Then
          GetCategoryName = rsTmp("CAT_Name")
        End If
      End With

    Catch exc As Exception
      Throw New Exception("CNotes GetCategoryName: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function

  ''' <summary>
  '''  gets folder name from the database by the folder ID 
  ''' </summary>
  ''' <param name="FolderID">folder ID </param>
  Public Function GetFolderName(ByVal FolderID As Object) As String
    Dim cmTmp As New CAMFADO.Command(m_Session.AdoMode)
    Dim rsTmp As Object
    Dim strCmd As String

    ' Returns "" when no folder row matches, which is what Copy, CopyToHTML and Save2File then
    ' print after "Folder:".
    GetFolderName = ""

    Try
      With cmTmp
        .Connection = m_Session.Connect2Database
        strCmd = "SELECT FLD_Name FROM Folders WHERE FLD_ID=?"
        .CommandText = strCmd
        .Parameters.Add("FolderID", .GetAdoType(AMFADOType.briterexInteger)).Value = FolderID

        rsTmp = .ExecuteReader

        If rsTmp.Read Then
          GetFolderName = rsTmp("FLD_Name")
        End If
      End With
    Catch exc As Exception
      Throw New Exception("CNotes GetFolderName: " & exc.Message)
    Finally
      cmTmp = Nothing
    End Try
  End Function


  Public Enum FieldType
    FN_DATABASE = 1
    FN_SERIALIZE = 2
  End Enum
End Class
