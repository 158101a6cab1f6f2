Imports IxlaVik.BRITEREXComponents

''' <summary>
''' Phone logs (CPhoneLogs) on a copy of BRITEREXEmpty.mdb.
''' </summary>
Public Class PhoneLogsTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test works on its own session and
    ''' collection.
    ''' </summary>
    Private ReadOnly Session As CSession = Databases.OpenSession()
    Private ReadOnly Logs As New CPhoneLogs(Session)

    ''' <summary>
    ''' Each log is set to 15:00 on the given day and gets the subject "Call " plus the day of the
    ''' month, so 3/10/2024 gives "Call 10".
    ''' </summary>
    Private Function AddLog(ByVal day As Date, ByVal direction As CPhoneLog.CallDirection, Optional ByVal contactID As Integer = 7) As CPhoneLog
        Dim log As New CPhoneLog With {.ContactID = contactID, .PhoneNumber = "555-0100", .Subject = "Call " & day.Day, .RecordDate = day.AddHours(15), .Direction = direction}
        ' Add returns the new ID and also stores it in log.ID.
        Assert.Equal(Logs.Add(log), log.ID)
        Return log
    End Function

    <Fact>
    Public Sub AddUpdateLoadDelete()
        Dim log = AddLog(#3/5/2024#, CPhoneLog.CallDirection.DIR_OUTGOING)
        log.Notes = "Call back"
        Logs.Update(log)
        Dim loaded = Logs.Load(log.ID)
        Assert.Equal({"555-0100", "Call back"}, {loaded.PhoneNumber, loaded.Notes})
        ' The 15:00 time part of RecordDate survives the round trip.
        Assert.Equal(#3/5/2024 3:00:00 PM#, loaded.RecordDate)
        Assert.Equal(CPhoneLog.CallDirection.DIR_OUTGOING, loaded.Direction)
        Logs.Delete(log.ID)
        Assert.Null(Logs.Load(log.ID))
    End Sub

    ''' <summary>
    ''' The rows use an incoming log on 3/5 and an outgoing log on 3/10, with 3/5 and 3/6 as the
    ''' dates. The first flag alone keeps only the 3/5 log, the second flag alone keeps only the
    ''' 3/10 log, and the direction alone keeps only the outgoing one. All three together keep
    ''' neither.
    ''' </summary>
    <Theory>
    <InlineData(False, True, False, "Call 5")>
    <InlineData(False, False, True, "Call 10")>
    <InlineData(True, False, False, "Call 10")>
    <InlineData(True, True, True, "")>
    Public Sub LoadsWithDatesAndDirection(ByVal byDirection As Boolean, ByVal before As Boolean, ByVal after As Boolean, ByVal subjects As String)
        AddLog(#3/5/2024#, CPhoneLog.CallDirection.DIR_INCOMING)
        AddLog(#3/10/2024#, CPhoneLog.CallDirection.DIR_OUTGOING)
        ' The load returns True even in the row where no log matches.
        Assert.True(Logs.LoadPhoneLogsWithDates(#3/5/2024#, before, #3/6/2024#, after, CPhoneLog.CallDirection.DIR_OUTGOING, byDirection))
        Assert.Equal(subjects, String.Join(",", Logs.Cast(Of CPhoneLog).Select(Function(l) l.Subject)))
    End Sub

    <Fact>
    Public Sub LoadsWithCriteria()
        AddLog(#3/5/2024#, CPhoneLog.CallDirection.DIR_INCOMING)
        Dim log = AddLog(#3/10/2024#, CPhoneLog.CallDirection.DIR_OUTGOING)
        ' 'call 10' finds "Call 10", so the criteria compare without regard to case.
        Assert.True(Logs.LoadPhoneLogsWithCriteria("PL_Subject='call 10'"))
        Assert.Equal(log.ID, Assert.Single(Logs.Cast(Of CPhoneLog)).ID)
        ' Empty criteria loads every log, and the one earlier match is replaced.
        Assert.True(Logs.LoadPhoneLogsWithCriteria(""))
        Assert.Equal(2, Logs.Count)
    End Sub

    <Fact>
    Public Sub SavesToFileWithTheContactsName()
        ' The ID that CContacts.Add returns becomes the log's ContactID, which lets Save2File look
        ' up the contact's name.
        AddLog(#3/5/2024#, CPhoneLog.CallDirection.DIR_OUTGOING, New CContacts(Session).Add(New CContact With {.FirstName = "Ann", .LastName = "Lee"}))
        Logs.LoadPhoneLogsWithCriteria("")
        Dim file = Path.GetTempFileName()
        ' Save2File takes the loaded collection and writes the contact as "Last, First", the phone
        ' number on the next line, and the direction as a word.
        Assert.True(Logs.Save2File(Logs, file))
        Dim text = IO.File.ReadAllText(file)
        Assert.Contains("Contact:   Lee, Ann" & Environment.NewLine & "Phone Number:   555-0100", text)
        Assert.Contains("Direction:   Outgoing", text)
    End Sub
End Class
