' Provides database access for expense records and turns them into plain-text listings. The class
' wraps a connected CSession, and every method opens its own command on the session's connection.
' Each SQL statement uses positional "?" placeholders, bound by the order in which parameters are
' added. The collection inherited from CAMFCollection is refilled by the load, report and search
' methods; the other methods read, write or move through single CExpense rows. The Goto methods
' and the save methods depend on each other: the navigators ask before discarding a record whose
' IsModified or IsNew flags are set, and Add and Update clear those flags with ResetFlags after a
' successful write.
Option Explicit On 
Imports IxlaVik.BRITEREXComponents.Utility
Imports IxlaVik.BRITEREXComponents.Globals
Imports System
Imports System.IO

''' <summary>
''' Holds the loaded expenses in the inherited collection, and holds the session that supplies the
''' database connection, the ADO mode and the viewer-only check.
''' </summary>
Public Class CExpenses
    Inherits CAMFCollection
    ''' <summary>
    ''' Set once by the session constructor and used by every method, both to build commands and to
    ''' open connections.
    ''' </summary>
    Private m_Session As CSession

    ''' <summary>
    ''' Always throws, so an instance can only be built through the session constructor.
    ''' </summary>
    Public Sub New()
        Throw New Exception("CExpenses New: Invalid constructor call" & " - use Session object ")
    End Sub
    ''' <summary>
    ''' Any failure, including a Nothing session, which raises a null reference inside the Try, is
    ''' rethrown with a "CExpenses New:" prefix on the message.
    ''' </summary>
    Public Sub New(ByRef oSession As CSession)
        Try
            m_Session = oSession
            If Not m_Session.IsUserConnected Then Throw New Exception("CExpenses New: User is not connected")
        Catch ex As Exception
            Throw New Exception("CExpenses New: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Guards the ORDER BY text that the Goto methods insert straight into SQL, because a column
    ''' name cannot be a bound parameter. Only letters, digits, underscore, dot and square brackets
    ''' pass. For example "EXP_Date" is returned unchanged, but "EXP_Date DESC" contains a space and
    ''' falls back to "EXP_ID".
    ''' </summary>
    Private Function SafeOrderBy(ByVal OrderBy As String) As String
        ' Only a plain column name may be used for sorting.
        If OrderBy Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(OrderBy, "^[A-Za-z0-9_\.\[\]]+$") Then Return "EXP_ID"
        Return OrderBy
    End Function
    ''' <summary>
    ''' Returns the expense with the given key, or Nothing when no row matches.
    ''' </summary>
    Public Function Load(ByVal ExpenseID As Long) As CExpense
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            Load = Nothing
            ' Connect to the database.
            oCmd.Connection = m_Session.Connect2Database()
            oCmd.CommandText = "SELECT * FROM Expenses WHERE EXP_ID=?"
            ' The one placeholder binds to this parameter by position, not by the name "ID".
            oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = ExpenseID
            oRs = oCmd.ExecuteReader()
            If oRs.Read Then
                Load = New CExpense
                Call Load.GetValuesFromRS(oRs)
            End If
            oRs.Close()
        Catch ex As Exception
            ' Nothing is assigned before rethrowing, but the caller only sees the wrapped
            ' exception.
            Load = Nothing
            Throw New Exception("CExpenses Load: " & ex.Message)
        Finally
            oRs = Nothing
            oCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Inserts the expense and returns its new key, also writing that key back into oExpense.ID.
    ''' For a viewer-only session it shows a message and returns 0 without writing.
    ''' </summary>
    Public Function Add(ByRef oExpense As CExpense) As Long
        Dim oCmd As CAMFADO.Command
        ' The return value will be the existing or the new key for this record.
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Users in the viewer role are refused with a message box rather than an exception, so
            ' callers must treat a 0 result as "not saved".
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
            Else
                oCmd.Connection = m_Session.Connect2Database()
                ' There are fourteen placeholders, and the fourteen Parameters.Add calls below
                ' must stay in exactly this column order.
                oCmd.CommandText = "INSERT INTO Expenses " _
                    & "(EXP_FolderID,EXP_CategoryID,EXP_Date,EXP_Time,EXP_Duration,EXP_Cost,EXP_PaymentMethod,EXP_Vendor," _
                       & "EXP_Title,EXP_Description,EXP_Notes,EXP_Type,EXP_Reimbursed,EXP_Curr) " _
                    & "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

                oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oExpense.FolderID
                oCmd.Parameters.Add("CategoryID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oExpense.CategoryID
                oCmd.Parameters.Add("Date", oCmd.GetAdoType(AMFADOType.briterexDBDate)).Value = oExpense.ExpDate
                oCmd.Parameters.Add("Time", oCmd.GetAdoType(AMFADOType.briterexDate)).Value = oExpense.ExpTime
                oCmd.Parameters.Add("Duration", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Duration
                oCmd.Parameters.Add("Cost", oCmd.GetAdoType(AMFADOType.briterexNumeric)).Value = oExpense.Cost
                oCmd.Parameters.Add("PaymentMethod", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oExpense.PaymentMethod
                oCmd.Parameters.Add("Vendor", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Vendor
                oCmd.Parameters.Add("Title", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Title
                oCmd.Parameters.Add("Description", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Description
                oCmd.Parameters.Add("Notes", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Notes
                oCmd.Parameters.Add("Type", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oExpense.EType
                oCmd.Parameters.Add("Reimbursed", oCmd.GetAdoType(AMFADOType.briterexBoolean)).Value = oExpense.Reimbursed
                oCmd.Parameters.Add("Curr", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Curr
                oCmd.ExecuteNonQuery()
                ' The identity query has no placeholders, so the insert's parameters are removed
                ' before it runs.
                oCmd.Parameters.Clear()
                ' The new key is read on the same command and connection straight after the
                ' insert. This is why the identity query must come immediately after
                ' ExecuteNonQuery.
                oCmd.CommandText = "SELECT @@IDENTITY"
                Add = CType(oCmd.ExecuteScalar, Long)
                oExpense.ID = Add
                ' Clearing the flags stops the Goto methods from warning about unsaved changes on
                ' a record that has just been saved.
                oExpense.ResetFlags()
            End If

            ' Release resources.
        Catch ex As Exception
            Add = 0
            Throw New Exception("CExpense Add: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes every column of the record identified by oExpense.ID. As in Add, a viewer-only
    ''' session gets a message box and nothing is written.
    ''' </summary>
    Public Function Update(ByRef oExpense As CExpense) As Long
        Dim oCmd As CAMFADO.Command
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
            Else

                oCmd.Connection = m_Session.Connect2Database()
                ' There are fourteen SET placeholders and then the WHERE key, so the ID parameter
                ' must be added last.
                oCmd.CommandText = "UPDATE Expenses " _
                    & "SET EXP_FolderID=?,EXP_CategoryID=?,EXP_Date=?,EXP_Time=?,EXP_Duration=?,EXP_Cost=?,EXP_PaymentMethod=?," _
                    & "EXP_Vendor=?,EXP_Title=?,EXP_Description=?,EXP_Notes=?,EXP_Type=?,EXP_Reimbursed=?,EXP_Curr=? WHERE EXP_ID=?"

                oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = oExpense.FolderID
                oCmd.Parameters.Add("CategoryID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = oExpense.CategoryID
                oCmd.Parameters.Add("Date", oCmd.GetAdoType(AMFADOType.briterexDBDate)).Value = oExpense.ExpDate
                oCmd.Parameters.Add("Time", oCmd.GetAdoType(AMFADOType.briterexDate)).Value = oExpense.ExpTime
                oCmd.Parameters.Add("Duration", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Duration
                oCmd.Parameters.Add("Cost", oCmd.GetAdoType(AMFADOType.briterexNumeric)).Value = oExpense.Cost
                oCmd.Parameters.Add("PaymentMethod", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oExpense.PaymentMethod
                oCmd.Parameters.Add("Vendor", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Vendor
                oCmd.Parameters.Add("Title", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Title
                oCmd.Parameters.Add("Description", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Description
                oCmd.Parameters.Add("Notes", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Notes
                oCmd.Parameters.Add("Type", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = oExpense.EType
                oCmd.Parameters.Add("Reimbursed", oCmd.GetAdoType(AMFADOType.briterexBoolean)).Value = oExpense.Reimbursed
                oCmd.Parameters.Add("Curr", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = oExpense.Curr
                ' Binds the WHERE EXP_ID placeholder; it is added after all of the SET values to
                ' match their positions.
                oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = oExpense.ID
                oCmd.ExecuteNonQuery()

                ' The existing key was updated.
                oExpense.ResetFlags()
            End If
        Catch ex As Exception
            oCmd = Nothing
            Throw New Exception("CExpenses Update: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Removes one expense by key, unless the session is viewer-only, in which case only the
    ''' message box appears.
    ''' </summary>
    Public Sub Delete(ByVal lngExpenseID As Integer)
        Dim oCmd As CAMFADO.Command
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            If m_Session.IsDataViewer Then
                MsgBox("You don't have rights to insert/edit data", MsgBoxStyle.Exclamation, "BRITEREX Daily Planner and PIM")
            Else

                oCmd.Connection = m_Session.Connect2Database()
                oCmd.CommandText = "DELETE FROM Expenses WHERE EXP_ID=?"
                oCmd.Parameters.Add("ID", oCmd.GetAdoType(AMFADOType.briterexBigInt)).Value = lngExpenseID

                oCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw New Exception("CExpenses Delete: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' The folder number is converted to text and passed as a WHERE fragment, so only the
    ''' characters of a formatted Integer enter the SQL.
    ''' </summary>
    Public Function LoadExpenses4Folder(ByVal lngFolderID As Integer) As CExpense
        LoadExpenses4Folder = LoadExpensesWithCriteria("EXP_FolderID=" & CStr(lngFolderID))
    End Function
    ''' <summary>
    ''' Refills this collection with every expense matching the raw WHERE fragment in strCriteria.
    ''' An empty string loads the whole table.
    ''' </summary>
    Public Function LoadExpensesWithCriteria(ByRef strCriteria As String) As CExpense
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim udtExpense As CExpense
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            oCmd.Connection = m_Session.Connect2Database()
            oCmd.CommandText = "SELECT * FROM Expenses"
            ' The criteria text is added to the SQL verbatim, without binding, so callers must
            ' pass a well-formed condition.
            If strCriteria <> "" Then oCmd.CommandText = oCmd.CommandText & " WHERE " & strCriteria

            oRs = oCmd.ExecuteReader
            ' Create new collection.
            Me.Clear()
            While oRs.Read
                udtExpense = New CExpense
                Call udtExpense.GetValuesFromRS(oRs)
                Me.AddToCollection(udtExpense)
            End While

            oRs.Close()
        Catch ex As Exception
            Throw New Exception("CExpenses LoadExpensesWithCriteria: " & ex.Message)
        Finally
            oRs = Nothing
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes each expense in oExpenses as a labelled text block, followed by summary totals. It
    ''' returns True on success and wraps any I/O or lookup failure in an exception.
    ''' </summary>
    Public Function Save2File(ByRef oExpenses As CExpenses, ByRef strFile As String) As Boolean
        Dim objWriter As StreamWriter
        Dim oExpense As CExpense
        Dim oTags As CTags
        Try
            oTags = New CTags(m_Session)
            ' Both branches overwrite the file from the start, because this StreamWriter
            ' constructor does not append.
            If File.Exists(strFile) Then
                objWriter = New System.IO.StreamWriter(strFile)
            Else
                objWriter = File.CreateText(strFile)
            End If

            ' The running totals are not local to this method, so each one is reset here; without
            ' this, a second report would add onto the first.
            exp_tot_cost = 0
            exp_num_reimbursed = 0
            exp_cost_reimbursed = 0
            exp_num_non_reimbursed = 0
            exp_cost_non_reimbursed = 0

            For Each oExpense In oExpenses
                objWriter.WriteLine("Title:   " & oExpense.Title)
                objWriter.WriteLine("Notes:   " & oExpense.Notes)
                objWriter.WriteLine("Vendor:   " & oExpense.Vendor)
                If oExpense.Reimbursed Then
                    objWriter.WriteLine("Reimbursed:   Yes")
                Else
                    objWriter.WriteLine("Reimbursed:   No")
                End If
                objWriter.WriteLine("Description:   " & oExpense.Description)
                objWriter.WriteLine("Date:   " & oExpense.ExpDate.ToShortDateString)
                objWriter.WriteLine("Time:   " & oExpense.ExpTime.ToShortTimeString)
                objWriter.WriteLine("Cost:   " & CType(oExpense.Cost, String))
                objWriter.WriteLine("Duration:   " & oExpense.Duration)
                ' The payment method, type and category are stored as numbers and turned into
                ' display text through the CTags lookups.
                objWriter.WriteLine("Payment Method:   " & oTags.GetPaymentMethodTag(CType(oExpense.PaymentMethod, Integer)).Text)
                objWriter.WriteLine("Type:   " & oTags.GetPaymentTypeTag(CType(oExpense.EType, Integer)).Text)
                objWriter.WriteLine("Category:   " & oTags.GetPaymentCategoryTag(CType(oExpense.CategoryID, Integer)).Text)
                objWriter.WriteLine()
                objWriter.WriteLine()
                ' The cost goes into the overall total and into exactly one of the two reimbursed
                ' buckets. For example, a reimbursed 10 and a non-reimbursed 5 give a total of 15,
                ' a reimbursed count of 1 with cost 10, and a non-reimbursed count of 1 with cost
                ' 5.
                exp_tot_cost = exp_tot_cost + CType(oExpense.Cost, Double)
                If oExpense.Reimbursed Then
                    exp_num_reimbursed = exp_num_reimbursed + 1
                    exp_cost_reimbursed = exp_cost_reimbursed + CType(oExpense.Cost, Double)
                Else
                    exp_num_non_reimbursed = exp_num_non_reimbursed + 1
                    exp_cost_non_reimbursed = exp_cost_non_reimbursed + CType(oExpense.Cost, Double)

                End If
            Next oExpense
            ' The item count comes from the collection, so it always equals the reimbursed count
            ' plus the non-reimbursed count.
            objWriter.WriteLine("Total items in this report: " & CType(oExpenses.Count, String))
            objWriter.WriteLine("Total cost: " & CType(exp_tot_cost, String))
            objWriter.WriteLine("Number of Items Reimbursed: " & CType(exp_num_reimbursed, String))
            objWriter.WriteLine("Cost of Items Reimbursed: " & CType(exp_cost_reimbursed, String))
            objWriter.WriteLine("Number of Items Not Reimbursed: " & CType(exp_num_non_reimbursed, String))
            objWriter.WriteLine("Cost of Items Not Reimbursed: " & CType(exp_cost_non_reimbursed, String))

            ' The writer is closed only on the success path.
            objWriter.Close()

            Return True
        Catch ex As Exception
            Throw New Exception("CExpense Save2File: " & ex.Message)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Builds the same labelled block that Save2File writes for one expense, returned as a single
    ''' string without totals, for example for the clipboard.
    ''' </summary>
    Public Function Copy(ByRef oExpense As CExpense) As String
        Dim oTags As CTags
        Try
            oTags = New CTags(m_Session)
            ' The result starts out as Nothing, which the & operator treats as an empty string, so
            ' the first line does not begin with stray text.
            Copy = Copy & "Title:   " & oExpense.Title & vbNewLine
            Copy = Copy & "Notes:   " & oExpense.Notes & vbNewLine
            Copy = Copy & "Vendor:   " & oExpense.Vendor & vbNewLine
            If oExpense.Reimbursed Then
                Copy = Copy & "Reimbursed:   Yes" & vbNewLine
            Else
                Copy = Copy & "Reimbursed:   No" & vbNewLine
            End If
            Copy = Copy & "Description:   " & oExpense.Description & vbNewLine
            Copy = Copy & "Date:   " & oExpense.ExpDate.ToShortDateString & vbNewLine
            Copy = Copy & "Time:   " & oExpense.ExpTime.ToShortTimeString & vbNewLine
            Copy = Copy & "Cost:   " & CType(oExpense.Cost, String) & vbNewLine
            Copy = Copy & "Duration:   " & oExpense.Duration & vbNewLine
            Copy = Copy & "Payment Method:   " & oTags.GetPaymentMethodTag(CType(oExpense.PaymentMethod, Integer)).Text & vbNewLine
            Copy = Copy & "Type:   " & oTags.GetPaymentTypeTag(CType(oExpense.EType, Integer)).Text & vbNewLine
            Copy = Copy & "Category:   " & oTags.GetPaymentCategoryTag(CType(oExpense.CategoryID, Integer)).Text & vbNewLine

        Catch ex As Exception
            Throw New Exception("CExpense Copy: " & ex.Message)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the first expense in the current record's folder under the chosen sort. It returns
    ''' Nothing when the folder is empty, or when the user declines to discard unsaved changes.
    ''' </summary>
    Public Function GotoFirst(ByVal udtExpense As CExpense, ByVal OrderBy As String) As CExpense
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim intRes As Integer
        Dim strSql As String
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            oCmd.Connection = m_Session.Connect2Database()
            ' Unsaved edits or a record not yet inserted trigger a confirmation; answering No
            ' leaves the caller on the current record.
            If udtExpense.IsModified Or udtExpense.IsNew Then
                intRes = CInt(MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "BRITEREX Daily Planner and PIM"))
                If intRes = MsgBoxResult.No Then
                    GotoFirst = Nothing
                    Exit Function
                End If
            End If
            ' Sorting by category orders by the category's name, not its numeric ID. The left join
            ' keeps expenses whose category has no matching row.
            If OrderBy = "EXP_CategoryID" Then
                strSql = "SELECT Top 1 * FROM Expenses LEFT JOIN Categories ON Categories.CAT_ID =Expenses.EXP_CategoryID WHERE EXP_FolderID=? ORDER BY CAT_Name  ASC, EXP_ID ASC"
            Else
                ' EXP_ID is the second sort key, so rows with equal sort values still come back in
                ' a fixed order that the other Goto methods reproduce.
                strSql = "SELECT Top 1 * FROM Expenses WHERE EXP_FolderID=? ORDER BY " & SafeOrderBy(OrderBy) & " ASC, EXP_ID ASC"
            End If

            oCmd.CommandText = strSql
            ' Navigation stays within the folder of the record passed in.
            oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = udtExpense.FolderID

            oRs = oCmd.ExecuteReader()

            If oRs.Read Then
                GotoFirst = New CExpense
                Call GotoFirst.GetValuesFromRS(oRs)
                oRs.Close()
            Else
                GotoFirst = Nothing
            End If
            oRs.Close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoFirst = Nothing
            Throw New Exception("CExpenses GotoFirst: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors GotoFirst but sorts descending, so the single TOP 1 row is the last one in the
    ''' chosen ascending order.
    ''' </summary>
    Public Function GotoLast(ByVal udtExpense As CExpense, ByVal OrderBy As String) As CExpense
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim intRes As Integer
        Dim strSql As String
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            oCmd.Connection = m_Session.Connect2Database()
            If udtExpense.IsModified Or udtExpense.IsNew Then
                intRes = CInt(MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "BRITEREX Daily Planner and PIM"))
                If intRes = MsgBoxResult.No Then
                    GotoLast = Nothing
                    Exit Function
                End If
            End If
            If OrderBy = "EXP_CategoryID" Then
                ' Both sort keys are reversed, so the order is exactly the reverse of GotoFirst's,
                ' including the EXP_ID tie-break.
                strSql = "SELECT Top 1 * FROM Expenses LEFT JOIN Categories ON Categories.CAT_ID =Expenses.EXP_CategoryID WHERE EXP_FolderID=? ORDER BY CAT_Name DESC, EXP_ID DESC"
            Else
                strSql = "SELECT Top 1 * FROM Expenses WHERE EXP_FolderID=? ORDER BY " & SafeOrderBy(OrderBy) & " DESC, EXP_ID DESC"
            End If

            oCmd.CommandText = strSql
            oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = udtExpense.FolderID

            oRs = oCmd.ExecuteReader()

            If oRs.Read Then
                GotoLast = New CExpense
                Call GotoLast.GetValuesFromRS(oRs)
                oRs.Close()
            Else
                GotoLast = Nothing
            End If
            oRs.Close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoLast = Nothing
            Throw New Exception("CExpenses GotoLast: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the record after udtExpense by reading the whole folder in ascending sort order. It
    ''' returns Nothing if udtExpense is the last row or its ID is not in the folder.
    ''' </summary>
    Public Function GotoNext(ByVal udtExpense As CExpense, ByVal OrderBy As String) As CExpense
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim blnTemp As Boolean
        Dim intRes As Integer
        Dim strSql As String
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            GotoNext = Nothing

            oCmd.Connection = m_Session.Connect2Database()
            If udtExpense.IsModified Or udtExpense.IsNew Then
                intRes = CInt(MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "BRITEREX Daily Planner and PIM"))
                If intRes = MsgBoxResult.No Then
                    GotoNext = Nothing
                    Exit Function
                End If
            End If
            If OrderBy = "EXP_CategoryID" Then
                strSql = "SELECT  * FROM Expenses LEFT JOIN Categories ON Categories.CAT_ID =Expenses.EXP_CategoryID WHERE EXP_FolderID=? ORDER BY CAT_Name ASC, EXP_ID ASC"
            Else
                ' Both the sort and the tie-break must match GotoFirst, so that stepping forward
                ' visits rows in the same order that GotoFirst starts from.
                strSql = "SELECT * FROM Expenses WHERE EXP_FolderID=? ORDER BY " & SafeOrderBy(OrderBy) & " ASC, EXP_ID ASC"
            End If

            oCmd.CommandText = strSql
            oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = udtExpense.FolderID

            oRs = oCmd.ExecuteReader()

            ' The flag is set on the row matching the current ID, and the row read after it is
            ' returned. For example, with IDs in the order 4, 7, 9 and current ID 7, the loop
            ' returns 9.
            blnTemp = False
            While oRs.Read
                If blnTemp Then
                    GotoNext = New CExpense
                    Call GotoNext.GetValuesFromRS(oRs)
                    Exit While
                End If
                ' The flag is tested before this check, so the matching row itself is never
                ' returned.
                If oRs.Item("EXP_ID") = udtExpense.ID Then blnTemp = True
            End While
            oRs.Close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoNext = Nothing
            Throw New Exception("CExpenses GotoNext: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the record before udtExpense by walking the folder in descending order, where the row
    ''' after the current one is its predecessor. It returns Nothing at the first record.
    ''' </summary>
    Public Function GotoPrevious(ByVal udtExpense As CExpense, ByVal OrderBy As String) As CExpense
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim blnTemp As Boolean
        Dim intRes As Integer
        Dim strSql As String
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            GotoPrevious = Nothing

            oCmd.Connection = m_Session.Connect2Database()
            If udtExpense.IsModified Or udtExpense.IsNew Then
                intRes = CInt(MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "BRITEREX Daily Planner and PIM"))
                If intRes = MsgBoxResult.No Then
                    GotoPrevious = Nothing
                    Exit Function
                End If
            End If
            If OrderBy = "EXP_CategoryID" Then
                strSql = "SELECT * FROM Expenses LEFT JOIN Categories ON Categories.CAT_ID =Expenses.EXP_CategoryID WHERE EXP_FolderID=? ORDER BY CAT_Name DESC, EXP_ID DESC"
            Else
                ' The descending order, including EXP_ID DESC, is the exact reverse of GotoNext's
                ' order, so moving forward and then back returns to the same record.
                strSql = "SELECT * FROM Expenses WHERE EXP_FolderID=? ORDER BY " & SafeOrderBy(OrderBy) & " DESC, EXP_ID DESC"
            End If

            oCmd.CommandText = strSql
            oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = udtExpense.FolderID

            oRs = oCmd.ExecuteReader()

            ' With the descending order 9, 7, 4 and current ID 7, the flag is set on 7 and the
            ' loop returns 4.
            blnTemp = False
            While oRs.Read
                If blnTemp Then
                    GotoPrevious = New CExpense
                    Call GotoPrevious.GetValuesFromRS(oRs)
                    Exit While
                End If
                If oRs.Item("EXP_ID") = udtExpense.ID Then blnTemp = True
            End While
            oRs.Close()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            GotoPrevious = Nothing
            Throw New Exception("CExpenses GotoPrevious: " & ex.Message)
        Finally
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Refills the collection for a report: expenses dated within an inclusive range, matching the
    ''' reimbursed flag, and optionally filtered by category and type. The folder scope is either
    ''' one folder or that folder with all of its child folders.
    ''' </summary>
    Public Function LoadExpensesReport(ByVal expDateFrom As Date, ByVal expDateTo As Date, ByVal expCategory As Long, ByVal expType As Long, _
            ByVal expReimbursed As Boolean, ByVal olnlyFolder As Boolean, ByVal expFolder As Long) As Boolean
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim udtExpense As CExpense
        Dim strFoldersList As String
        Dim oFolders As CFolders
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            oCmd.Connection = m_Session.Connect2Database()
            ' The reimbursed condition is always applied, so a report holds either reimbursed
            ' items only or non-reimbursed items only.
            oCmd.CommandText = "SELECT * FROM Expenses WHERE EXP_Date>=? AND EXP_Date<=? AND EXP_Reimbursed=? "
            oCmd.Parameters.Add("FromDate", oCmd.GetAdoType(AMFADOType.briterexDBDate)).Value = expDateFrom
            oCmd.Parameters.Add("ToDate", oCmd.GetAdoType(AMFADOType.briterexDBDate)).Value = expDateTo
            oCmd.Parameters.Add("Reimbursed", oCmd.GetAdoType(AMFADOType.briterexBoolean)).Value = expReimbursed
            ' A category or type of 0 or less means "any". Each optional condition appends its
            ' placeholder and its parameter together, which keeps the two in the same positions.
            If expCategory > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_CategoryID=?"
                oCmd.Parameters.Add("CategoryID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = expCategory
            End If
            If expType > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_Type=?"
                oCmd.Parameters.Add("Type", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = expType
            End If
            If olnlyFolder Then
                ' Include only current folder
                oCmd.CommandText = oCmd.CommandText & " AND EXP_FolderID=?"
                oCmd.Parameters.Add("FolderID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = expFolder
            Else
                'Include all children folders also
                oFolders = New CFolders(m_Session)
                ' The folder list is built by CFolders and inserted as text into an IN clause, not
                ' bound. Its first character is dropped before use.
                strFoldersList = oFolders.LoadChildFolderRecursive(expFolder)
                oCmd.CommandText = oCmd.CommandText & " AND EXP_FolderID in (" & strFoldersList.Substring(1) & ")"

            End If
            oRs = oCmd.ExecuteReader

            ' Create new collection.
            Me.Clear()

            While oRs.Read
                udtExpense = New CExpense
                Call udtExpense.GetValuesFromRS(oRs)
                Me.AddToCollection(udtExpense)
            End While
            ' True is set only after every row has been added to the collection.
            LoadExpensesReport = True

            oRs.Close()
        Catch ex As Exception
            LoadExpensesReport = False
            Throw New Exception("CExpenses LoadExpensesReport: " & ex.Message)
        Finally
            oRs = Nothing
            oCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Refills the collection from a search. The date range and the reimbursed flag always apply,
    ''' and the title and description match anywhere within the text. The cost bounds, category,
    ''' type and payment method are each skipped when they are 0 or less.
    ''' </summary>
    Public Function LoadExpensesSearch(ByVal expDateFrom As Date, ByVal expDateTo As Date, ByVal minCost As Decimal, ByVal maxCost As Decimal, ByVal expCategory As Long, ByVal expType As Long, _
           ByVal expPaymentMethod As Long, ByVal expReimbursed As Boolean, ByVal expTitle As String, ByVal expDescription As String) As Boolean
        Dim oRs As Object
        Dim oCmd As CAMFADO.Command
        Dim udtExpense As CExpense
        oCmd = New CAMFADO.Command(m_Session.AdoMode)
        Try
            ' Connect to the database.
            oCmd.Connection = m_Session.Connect2Database()
            oCmd.CommandText = "SELECT * FROM Expenses WHERE EXP_Date>=? AND EXP_Date<=?  AND EXP_Reimbursed=? AND EXP_Title like ? AND EXP_Description like ? "
            oCmd.Parameters.Add("FromDate", oCmd.GetAdoType(AMFADOType.briterexDBDate)).Value = expDateFrom
            oCmd.Parameters.Add("ToDate", oCmd.GetAdoType(AMFADOType.briterexDBDate)).Value = expDateTo
            oCmd.Parameters.Add("Reimbursed", oCmd.GetAdoType(AMFADOType.briterexBoolean)).Value = expReimbursed
            ' Wrapping the text in % makes LIKE a substring match, so an empty search string
            ' matches any title that is not null.
            oCmd.Parameters.Add("Title", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = "%" & expTitle & "%"
            oCmd.Parameters.Add("Description", oCmd.GetAdoType(AMFADOType.briterexVarChar)).Value = "%" & expDescription & "%"
            ' Each cost bound is independent. For example, minCost 10 with maxCost 0 adds only
            ' "EXP_Cost>=?", giving six parameters in total.
            If minCost > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_Cost>=? "
                oCmd.Parameters.Add("minCost", oCmd.GetAdoType(AMFADOType.briterexNumeric)).Value = minCost
            End If
            If maxCost > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_Cost<=?"
                oCmd.Parameters.Add("maxCost", oCmd.GetAdoType(AMFADOType.briterexNumeric)).Value = maxCost
            End If
            If expCategory > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_CategoryID=?"
                oCmd.Parameters.Add("CategoryID", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = expCategory
            End If
            If expType > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_Type=?"
                oCmd.Parameters.Add("Type", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = expType
            End If
            ' Added last, so its parameter follows every other optional one, matching the order of
            ' the placeholders in the SQL.
            If expPaymentMethod > 0 Then
                oCmd.CommandText = oCmd.CommandText & " AND EXP_PaymentMethod=?"
                oCmd.Parameters.Add("Method", oCmd.GetAdoType(AMFADOType.briterexInteger)).Value = expPaymentMethod
            End If
            oRs = oCmd.ExecuteReader

            ' Create new collection.
            Me.Clear()

            While oRs.Read
                udtExpense = New CExpense
                Call udtExpense.GetValuesFromRS(oRs)
                Me.AddToCollection(udtExpense)
            End While
            LoadExpensesSearch = True

            oRs.Close()
        Catch ex As Exception
            LoadExpensesSearch = False
            Throw New Exception("CExpenses LoadExpensesSearch: " & ex.Message)
        Finally
            oRs = Nothing
            oCmd = Nothing
        End Try
    End Function

End Class
