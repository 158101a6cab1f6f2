Imports IxlaVik.BRITEREXComponents

''' <summary>
''' What the tests of events, tasks, notes and alarms share: a command with its own transaction, as
''' the collections hand theirs to CRecurrences, CNotifications and CAttachements, and one value
''' read straight from the database.
''' </summary>
Public Module Items
    ''' <summary>
    ''' Opens a connection, creates its command and begins a transaction on it. The overloads of
    ''' CRecurrences, CNotifications and CAttachements that take this command write inside that
    ''' transaction, and the caller commits it.
    ''' </summary>
    Public Function CallerCommand(ByVal s As CSession) As CAMFADO.Command
        Dim c As New CAMFADO.Command(s.AdoMode)
        Dim cn = s.Connect2Database
        c.InnerCommand = cn.CreateCommand
        c.Connection = cn
        c.Transaction = cn.BeginTransaction
        Return c
    End Function

    ''' <summary>
    ''' Runs the SQL on a new connection with no transaction. Tests use it both to read a count and
    ''' to run setup statements such as INSERT or DROP, whose result they ignore.
    ''' </summary>
    Public Function Scalar(ByVal s As CSession, ByVal sql As String) As Object
        Dim c As New CAMFADO.Command(s.AdoMode)
        c.Connection = s.Connect2Database
        c.CommandText = sql
        Return c.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Options1 holds the month counted from zero: Yearly(0) prints as "01 January" in TasksTests.
    ''' Options2 is day 15, there are 3 occurrences, and an EndDate of OADate 0 (1899-12-30) is the
    ''' same value NextOccuranceDate returns when there is no next date.
    ''' </summary>
    Public Function Yearly(ByVal month0 As Integer) As CRecurrence
        Return New CRecurrence With {.RType = CRecurrence.RecurrenceType.REC_YEARLY, .Options1 = month0, .Options2 = 15, .OccurencesNo = 3, .EndDate = Date.FromOADate(0)}
    End Function
End Module

Public Class RecurrenceTests
    ' rtype, subtype, Options1, Options2, WeekNumber, weekday bits (1 Monday .. 64 Sunday), reference, expected
    <Theory>
    <InlineData(1, 0, 3, 0, 0, 1, "2025-09-01", "2025-09-04")>
    <InlineData(1, 1, 0, 0, 0, 1, "2025-09-01", "2025-09-02")>
    <InlineData(2, 0, 2, 0, 0, 1, "2025-09-02", "2025-09-15")>
    <InlineData(3, 0, 15, 2, 0, 1, "2025-03-20", "2025-05-15")>
    <InlineData(3, 1, 0, 1, 0, 1, "2025-08-20", "2025-09-01")>
    <InlineData(3, 1, 4, 1, 4, 1, "2025-09-01", "2025-09-26")>
    <InlineData(4, 0, 0, 15, 0, 1, "2025-09-01", "2026-01-15")>
    <InlineData(4, 1, 0, 8, 0, 1, "2025-06-15", "2025-09-01")>
    <InlineData(4, 1, 1, 8, 0, 1, "2025-09-10", "2026-09-01")>
    <InlineData(4, 1, 0, 8, 4, 1, "2025-06-15", "2025-09-29")>
    <InlineData(0, 0, 0, 0, 0, 1, "2025-09-01", "1899-12-30")>
    Public Sub NextOccuranceDate(ByVal rtype As Integer, ByVal subType As Integer, ByVal o1 As Integer, ByVal o2 As Integer, ByVal week As Integer, ByVal days As Integer, ByVal reference As String, ByVal expected As String)
        ' Example rows: type 1 with Options1 3 goes from 9/1 to 9/4, every 3 days. Type 2 with
        ' Options1 2 and the Monday bit goes from Tuesday 9/2 to Monday 9/15. Type 3 with day 15
        ' every 2 months goes from 3/20 to 5/15. Type 0 gives OADate 0.
        Dim r As New CRecurrence With {.RType = rtype, .SubType = subType, .Options1 = o1, .Options2 = o2, .WeekNumber = week, .Day = days, .EndDate = Date.FromOADate(0)}
        Assert.Equal(Date.Parse(expected), r.NextOccuranceDate(Date.Parse(reference)))
        ' With the end date moved to the reference day, every recurring type returns OADate 0.
        ' Type 0 is skipped because it already gives that value.
        r.EndDate = Date.Parse(reference)
        If rtype > 0 Then Assert.Equal(Date.FromOADate(0), r.NextOccuranceDate(Date.Parse(reference)))
    End Sub

    ' The collections write these rows on their own command (CEvents.Add and the like); a caller
    ' may also write them alone.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ChildRowsWriteLoadAndDelete(ByVal onCallersCommand As Boolean)
        ' Each run of the theory opens its own session.
        Dim s = Databases.OpenSession()
        ' When True, all writes go through one command and its transaction. When False, each
        ' collection uses its own command.
        Dim c = If(onCallersCommand, Items.CallerCommand(s), Nothing)
        Dim recs As New CRecurrences(s), ntfs As New CNotifications(s), atcs As New CAttachements(s)
        Dim r = Items.Yearly(4), n As New CNotification With {.Email = "a@b.c"}, a As New CAttachement With {.FileName = "a.txt", .Content = {1, 2}}
        ' Each Add sets the item's ID, which the later Update, Load and Delete calls use.
        If onCallersCommand Then recs.Add(r, c) : ntfs.Add(n, c) : atcs.Add(a, c) Else recs.Add(r) : ntfs.Add(n) : atcs.Add(a)
        r.Options2 = 20
        n.Subject = "Hi"
        a.Content = {3}
        If onCallersCommand Then recs.Update(r, c) : ntfs.Update(n, c) : atcs.Update(a, c) Else recs.Update(r) : ntfs.Update(n) : atcs.Update(a)
        ' Options1 stays 4 while Options2 reads back 20, so Update writes the changed field and
        ' keeps the rest.
        Assert.Equal({4, 20}, {recs.Load(r.ID).Options1, recs.Load(r.ID).Options2})
        Assert.Equal({"a@b.c", "Hi"}, {ntfs.Load(n.ID).Email, ntfs.Load(n.ID).Subject})
        Assert.Equal(New Byte() {3}, atcs.Load(a.ID).Content)
        ' On the caller's command the deletes are followed by a commit of that transaction.
        If onCallersCommand Then recs.Delete(r.ID, c) : ntfs.Delete(n.ID, c) : atcs.Delete(a.ID, c) : c.Transaction.Commit() Else recs.Delete(r.ID) : ntfs.Delete(n.ID) : atcs.Delete(a.ID)
        Assert.Null(recs.Load(r.ID))
        Assert.Null(ntfs.Load(n.ID))
        Assert.Null(atcs.Load(a.ID))
    End Sub

    <Fact>
    Public Sub ViewerWritesNothing()
        Dim s = Databases.OpenSession()
        ' A user with Rights 4 is the viewer, and CheckUser switches the session's login to that
        ' user.
        Call New CUsers(s).Add(New CUser With {.Name = "Guest", .Password = "g", .Rights = 4})
        Assert.True(s.CheckUser("Guest", "g"))
        ' Each of the five refused Adds shows one box, which is answered "OK"; a count of 5 means
        ' each Add was refused once.
        Using boxes As New MessageBoxes()
            Assert.Equal(0L, New CEvents(s).Add(New CEvent))
            Assert.Equal(0L, New CTasks(s).Add(New CTask))
            Assert.Equal(0L, New CNotes(s).Add(New CNote))
            Assert.Equal(0L, New CAlarms(s).Add(New CAlarm))
            Assert.Equal(0L, New CRecurrences(s).Add(Items.Yearly(0)))
            Assert.Equal(5, boxes.Texts.Count)
        End Using
        ' The sum of the row counts of all five tables is 0, so no refused Add wrote anything.
        Assert.Equal(0L, Items.Scalar(s, "SELECT (SELECT COUNT(*) FROM Events) + (SELECT COUNT(*) FROM Tasks) + (SELECT COUNT(*) FROM Notes) + (SELECT COUNT(*) FROM Alarms) + (SELECT COUNT(*) FROM Recurrences)"))
    End Sub
End Class
