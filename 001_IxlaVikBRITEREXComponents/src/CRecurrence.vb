''' <summary>
''' Holds one recurrence rule (daily, weekly, monthly or yearly) and works out the next date on
''' which it falls. Each property setter stores a value and raises the modified flag only when the
''' value really changes. GetValuesFromRS fills the fields from a data reader row by column name and
''' clears the flags, and ResetFlags clears them on demand. NextOccuranceDate steps forward from a
''' reference date using the type, SubType, Options1, Options2, the weekday bits in Day, WeekNumber
''' and EndDate. When it cannot produce a date it returns Date.FromOADate(0), which stands for no
''' further occurrence.
''' </summary>
Public Class CRecurrence
    Inherits CAMFItem

    'Monday, Tuesday and so on are encoded as bit on the weerkDays
    'variable (0=Monday),
    Const MASK_MONDAY As Short = 1   ' 0000 0001
    Const MASK_TUESDAY As Short = 2  ' 0000 0010
    Const MASK_WENDSDAY As Short = 4     ' 0000 0100
    Const MASK_THURSDAY As Short = 8     ' 0000 1000
    Const MASK_FRIDAY As Short = 16  ' 0001 0000
    Const MASK_SATURDAY As Short = 32    ' 0010 0000
    ''' <summary>
    ''' Only these seven bits are tested, by the weekday properties and by the weekly search in
    ''' NextOccuranceDate; any other bits of m_Day are kept as they are.
    ''' </summary>
    Const MASK_SUNDAY As Short = 64  ' 0100 0000

    Dim m_Session As CSession
    Dim m_Modified As Boolean = False
    Dim m_New As Boolean = False
    Dim m_OccurencesNo As Integer = 0
    ''' <summary>
    ''' The meaning of Options1 and Options2 depends on m_Type and m_SubType, as decoded in
    ''' NextOccuranceDate. They can be a day count, a week interval, a day of month with a month
    ''' interval, a weekday index from 0 = Monday to 6 = Sunday, or a zero-based month with a day.
    ''' </summary>
    Dim m_Options1 As Integer = 0
    Dim m_Options2 As Integer = 0
    Dim m_SubType As Integer = 0
    ''' <summary>
    ''' Weekday bit set read by the weekday properties; monthly and yearly rules never read it.
    ''' </summary>
    Dim m_Day As Integer = 1    ' 1 is default to Monday
    Dim m_Month As Integer = 1
    ''' <summary>
    ''' Picks which occurrence of a weekday in the month is wanted: 0 to 3 select days 1-7, 8-14,
    ''' 15-21 or 22-28, and 4 means the last one in the month, so the default 1 means the second.
    ''' </summary>
    Dim m_WeekNumber As Integer = 1
    ''' <summary>
    ''' Defaults to the moment the object is built, and NextOccuranceDate turns any later result
    ''' into the zero date unless EndDate is the zero date, so a rule must be loaded or given an
    ''' EndDate before it yields future dates.
    ''' </summary>
    Dim m_EndDate As Date = Now
    Dim m_Type As RecurrenceType = RecurrenceType.REC_EMPTY

    ''' <summary>
    ''' REC_EMPTY makes IsEmpty true and NextOccuranceDate return the zero date; the numbers are
    ''' what GetValuesFromRS reads from REC_Type.
    ''' </summary>
    Enum RecurrenceType
        REC_EMPTY = 0
        REC_DAILY = 1
        REC_WEEKLY = 2
        REC_MONTHLY = 3
        REC_YEARLY = 4
    End Enum

    Public Property OccurencesNo() As Integer
        Get
            Return m_OccurencesNo
        End Get
        Set(ByVal Value As Integer)
            ' Flag the item as modified only on a real change, so assigning the same value leaves
            ' IsModified false; the other setters follow the same pattern.
            If Value <> m_OccurencesNo Then
                m_OccurencesNo = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Options1() As Integer
        Get
            Return m_Options1
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Options1 Then
                m_Options1 = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Options2() As Integer
        Get
            Return m_Options2
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Options2 Then
                m_Options2 = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property SubType() As Integer
        Get
            Return m_SubType
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_SubType Then
                m_SubType = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Monday() As Boolean
        Get
            ' A non-zero And result converts to True, so a set Monday bit reads as True whatever
            ' the other bits hold.
            If (m_Day And MASK_MONDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_MONDAY
            Else
                ' And Not clears only this bit and keeps the other weekdays, e.g. m_Day = 5
                ' (Monday and Wednesday) becomes 4.
                enc = m_Day And Not (MASK_MONDAY)
            End If

            ' Compare the rebuilt mask, so setting a day to the state it already has does not mark
            ' the item modified.
            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Tuesday() As Boolean
        Get
            If (m_Day And MASK_TUESDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_TUESDAY
            Else
                enc = m_Day And Not (MASK_TUESDAY)
            End If

            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Wendsday() As Boolean
        Get
            If (m_Day And MASK_WENDSDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_WENDSDAY
            Else
                enc = m_Day And Not (MASK_WENDSDAY)
            End If

            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Thursday() As Boolean
        Get
            If (m_Day And MASK_THURSDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_THURSDAY
            Else
                enc = m_Day And Not (MASK_THURSDAY)
            End If

            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Friday() As Boolean
        Get
            If (m_Day And MASK_FRIDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_FRIDAY
            Else
                enc = m_Day And Not (MASK_FRIDAY)
            End If

            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Saturday() As Boolean
        Get
            If (m_Day And MASK_SATURDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_SATURDAY
            Else
                enc = m_Day And Not (MASK_SATURDAY)
            End If

            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    Public Property Sunday() As Boolean
        Get
            If (m_Day And MASK_SUNDAY) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim enc As Integer
            If Value = True Then
                enc = m_Day Or MASK_SUNDAY
            Else
                enc = m_Day And Not (MASK_SUNDAY)
            End If

            If enc <> m_Day Then
                m_Day = enc
                m_Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Raw access to the same bit set the weekday properties use; assigning 65 here selects Monday
    ''' and Sunday at once.
    ''' </summary>
    Public Property Day() As Integer
        Get
            Return m_Day
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Day Then
                m_Day = Value
                m_Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored, loaded from REC_Month and flagged like the others, but NextOccuranceDate takes the
    ''' month for yearly rules from Options1 or Options2 instead.
    ''' </summary>
    Public Property _Month() As Integer
        Get
            Return m_Month
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Month Then
                m_Month = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property WeekNumber() As Integer
        Get
            Return m_WeekNumber
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_WeekNumber Then
                m_WeekNumber = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return m_EndDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_EndDate Then
                m_EndDate = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public Property RType() As RecurrenceType
        Get
            Return m_Type
        End Get
        Set(ByVal Value As RecurrenceType)
            If Value <> m_Type Then
                m_Type = Value
                m_Modified = True
            End If
        End Set
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            ' Newness comes from the inherited ID being 0, not from m_New, so a row loaded with a
            ' non-zero REC_ID counts as existing.
            If Me.ID = 0 Then Return True Else Return False
        End Get
    End Property
    Public ReadOnly Property IsModified() As Boolean
        Get
            Return m_Modified
        End Get
    End Property
    ''' <summary>
    ''' Clears the change flags so IsModified reads False until a setter changes a value again.
    ''' </summary>
    Public Sub ResetFlags()
        m_Modified = False
        m_New = False
    End Sub

    ''' <summary>
    ''' Reads columns by name through late-bound Item calls, so any object with such an indexer
    ''' works. A missing column or a value that will not convert aborts the load with a wrapped
    ''' exception, and fields assigned before the failing column keep their new values.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef oReader As Object)
        Try
            With oReader
                ' Fields are written directly instead of through the properties so loading does
                ' not raise m_Modified; the flags are cleared only after the last column.
                ID = CLng(.Item("REC_ID"))
                m_Type = CInt(.Item("REC_Type"))
                m_OccurencesNo = CInt(.Item("REC_OccurencesNo"))
                m_Options1 = CInt(.Item("REC_Options1"))
                m_Options2 = CInt(.Item("REC_Options2"))
                m_SubType = CInt(.Item("REC_SubType"))
                m_Day = CInt(.Item("REC_Day"))
                m_Month = CInt(.Item("REC_Month"))
                m_WeekNumber = CInt(.Item("REC_WeekNumber"))
                m_EndDate = CDate(.Item("REC_EndDate"))
            End With
            m_New = False
            m_Modified = False
        Catch ex As Exception
            Throw New Exception("CRecurrence GetValuesFromRS: " & ex.Message)
        End Try
    End Sub

    Public Function IsEmpty() As Boolean
        ' True only for REC_EMPTY; every other type counts as a rule, even with zero options.
        IsEmpty = IIf(m_Type = RecurrenceType.REC_EMPTY, True, False)
    End Function
    ''' <summary>
    ''' Returns the first date after dtmReference that matches the rule, or the zero date when the
    ''' rule is empty, no match turns up within 30000 counted days, or the match lies past EndDate.
    ''' Results keep the time of day of dtmReference except where DateSerial rebuilds the date,
    ''' which yields midnight.
    ''' </summary>
    Public Function NextOccuranceDate(ByVal dtmReference As Date) As Date
        Dim cnt As Integer
        Dim [step] As Integer
        Dim curWeekday As Integer
        Dim cntStep As Integer
        Dim sumdays As Integer
        Dim dtmRes As Date
        Dim foundDay As Boolean
        Dim localday As Integer
        Dim curDay As Integer

        Try

            Select Case m_Type
                Case IxlaVik.BRITEREXComponents.CRecurrence.RecurrenceType.REC_EMPTY
                    dtmRes = Date.FromOADate(0)
                Case IxlaVik.BRITEREXComponents.CRecurrence.RecurrenceType.REC_DAILY
                    If SubType = 0 Then
                        ' SubType 0 adds Options1 days, e.g. Options1 = 3 from the 10th gives the
                        ' 13th; any other SubType moves exactly one day.
                        dtmRes = DateAdd(DateInterval.Day, Options1, dtmReference)
                    Else
                        dtmRes = DateAdd(DateInterval.Day, 1, dtmReference)
                    End If
                Case IxlaVik.BRITEREXComponents.CRecurrence.RecurrenceType.REC_WEEKLY
                    'sumdays variable equal the number od days addedd to the reference date
                    dtmRes = dtmReference
                    ' cnt counts the weeks entered since the reference, each new week starting on
                    ' Monday; only weeks where cnt is a multiple of Options1 may hold a match, and
                    ' the reference's own week counts as 0.
                    cnt = 0
                    ' Weekday numbers Sunday = 1 through Saturday = 7, and curWeekday is then
                    ' advanced by hand in step with dtmRes.
                    curWeekday = Weekday(dtmRes)
                    Do
                        dtmRes = DateAdd(DateInterval.Day, 1, dtmRes)
                        ' Wraps 7 (Saturday) back to 1 (Sunday).
                        curWeekday = curWeekday Mod 7 + 1
                        sumdays = sumdays + 1
                        ' Cap of 30000 single-day steps, so a rule with no weekday bits set still
                        ' ends, returning the zero date; the week jumps below are not counted.
                        If sumdays > 30000 Then
                            dtmRes = Date.FromOADate(0)
                            Exit Do
                        End If

                        ' increase the counter whem the week ends
                        If curWeekday = 2 Then cnt = cnt + 1
                        If cnt Mod Options1 = 0 Then
                            Select Case curWeekday
                                Case 1
                                    If Sunday = True Then Exit Do
                                Case 2
                                    If Monday = True Then Exit Do
                                Case 3
                                    If Tuesday = True Then Exit Do
                                Case 4
                                    If Wendsday = True Then Exit Do
                                Case 5
                                    If Thursday = True Then Exit Do
                                Case 6
                                    If Friday = True Then Exit Do
                                Case 7
                                    If Saturday = True Then Exit Do
                            End Select
                        Else
                            'adjust the result
                            [step] = Options1 - cnt Mod Options1 - 1
                            cnt = cnt + [step]
                            ' In a skipped week, jump to the Sunday that ends the last skipped
                            ' week, so the next step lands on Monday and cnt reaches a multiple.
                            ' Example: Options1 = 2, Monday bit only, reference a Wednesday. The
                            ' next Monday makes cnt 1, so step = 0 and the 6-day jump reaches
                            ' Sunday. The following Monday makes cnt 2 and matches, 12 days after
                            ' the reference.
                            dtmRes = DateAdd(DateInterval.Day, 7 * [step] + (8 - curWeekday), dtmRes)
                            curWeekday = Weekday(dtmRes)
                        End If

                    Loop
                Case IxlaVik.BRITEREXComponents.CRecurrence.RecurrenceType.REC_MONTHLY
                    ' SubType 0 means day Options1 of every Options2-th month, counting the
                    ' reference month as step 0.
                    If m_SubType = 0 Then
                        dtmRes = dtmReference
                        cntStep = 0
                        Do
                            curDay = dtmRes.Day
                            ' Before the target day, jump straight to it. A month shorter than
                            ' Options1 is overrun, e.g. Options1 = 31 from 1 April adds 30 days
                            ' and reaches 1 May, so such months never match.
                            If curDay < Options1 Then
                                dtmRes = DateAdd(DateInterval.Day, Options1 - curDay, dtmRes)
                                sumdays = sumdays + Options1 - curDay
                            Else
                                ' On or past the target day, move to the first of the next month,
                                ' adding the days crossed to sumdays first while dtmRes still
                                ' holds the old date.
                                sumdays = sumdays + DateDiff(DateInterval.Day, dtmRes, DateAdd(DateInterval.Month, 1, DateSerial(Year(dtmRes), Month(dtmRes), 1)))
                                dtmRes = DateAdd(DateInterval.Month, 1, DateSerial(Year(dtmRes), Month(dtmRes), 1))
                            End If
                            If sumdays > 30000 Then
                                dtmRes = Date.FromOADate(0)
                                Exit Do
                            End If
                            ' Each landing on day 1 marks a new month. E.g. Options2 = 2 and
                            ' Options1 = 15 from the 20th of March passes 15 April with cntStep 1
                            ' and stops on 15 May with cntStep 2.
                            If dtmRes.Day = 1 Then cntStep = cntStep + 1
                            If cntStep Mod Options2 = 0 AndAlso dtmRes.Day = Options1 Then Exit Do
                        Loop
                    Else
                        ' Other SubTypes mean the WeekNumber-th weekday Options1 (0 = Monday) of
                        ' every Options2-th month, again counting the reference month as 0.
                        dtmRes = dtmReference
                        cntStep = 0
                        Do
                            ' Step one day at a time until on the wanted weekday, then a week at a
                            ' time, so each date of that weekday is visited.
                            localday = 1
                            Select Case Options1
                                Case 0
                                    If Weekday(dtmRes) = 2 Then localday = 7
                                Case 1
                                    If Weekday(dtmRes) = 3 Then localday = 7
                                Case 2
                                    If Weekday(dtmRes) = 4 Then localday = 7
                                Case 3
                                    If Weekday(dtmRes) = 5 Then localday = 7
                                Case 4
                                    If Weekday(dtmRes) = 6 Then localday = 7
                                Case 5
                                    If Weekday(dtmRes) = 7 Then localday = 7
                                Case 6
                                    If Weekday(dtmRes) = 1 Then localday = 7
                            End Select
                            ' Checked before moving, so cntStep counts once for each step that
                            ' enters a new month.
                            If Month(dtmRes) <> Month(DateAdd(DateInterval.Day, localday, dtmRes)) Then _
                            cntStep = cntStep + 1
                            dtmRes = DateAdd(DateInterval.Day, localday, dtmRes)
                            sumdays = sumdays + localday
                            If sumdays > 30000 Then
                                dtmRes = Date.FromOADate(0)
                                Exit Do
                            End If
                            ' Options2 = 0 makes this Mod throw in both monthly branches.
                            If cntStep Mod Options2 = 0 Then
                                foundDay = True
                                Select Case Options1
                                    Case 0
                                        If Weekday(dtmRes) <> 2 Then foundDay = False
                                    Case 1
                                        If Weekday(dtmRes) <> 3 Then foundDay = False
                                    Case 2
                                        If Weekday(dtmRes) <> 4 Then foundDay = False
                                    Case 3
                                        If Weekday(dtmRes) <> 5 Then foundDay = False
                                    Case 4
                                        If Weekday(dtmRes) <> 6 Then foundDay = False
                                    Case 5
                                        If Weekday(dtmRes) <> 7 Then foundDay = False
                                    Case 6
                                        If Weekday(dtmRes) <> 1 Then foundDay = False
                                End Select
                                If foundDay Then
                                    ' 4 means the last such weekday in the month: a week later
                                    ' must already be in another month.
                                    If WeekNumber = 4 Then
                                        If Month(dtmRes) <> Month(DateAdd(DateInterval.Day, 7, dtmRes)) Then Exit Do
                                    Else
                                        ' Otherwise the day must fall in week WeekNumber;
                                        ' WeekNumber = 2 needs day 15 to 21, the third such
                                        ' weekday.
                                        If dtmRes.Day < (1 + (1 + WeekNumber) * 7) And _
                                            dtmRes.Day >= (1 + WeekNumber * 7) Then Exit Do
                                    End If
                                End If
                            End If
                        Loop
                    End If
                Case IxlaVik.BRITEREXComponents.CRecurrence.RecurrenceType.REC_YEARLY
                    ' SubType 0 means a fixed day each year: month Options1 + 1 (zero-based) and
                    ' day Options2.
                    If SubType = 0 Then
                        dtmRes = dtmReference
                        ' If the reference already falls on the target day, add one year and keep
                        ' its time of day.
                        If dtmRes.Day = Options2 And Month(dtmRes) = Options1 + 1 Then
                            dtmRes = DateAdd(DateInterval.Year, 1, dtmRes)
                        Else
                            ' DateSerial rolls an out-of-range day forward, so day 31 in a 30-day
                            ' month gives the 1st of the next month. A result on or before the
                            ' reference moves to the next year, e.g. Options1 = 2 and Options2 =
                            ' 15 with a reference of 20 March gives 15 March of the following
                            ' year.
                            dtmRes = DateSerial(Year(dtmReference), Options1 + 1, Options2)
                            If dtmRes <= dtmReference Then
                                dtmRes = DateAdd(DateInterval.Year, 1, dtmRes)
                            End If
                        End If
                    Else
                        ' Other SubTypes mean the WeekNumber-th weekday Options1 in month Options2
                        ' + 1, checked day by day inside that month.
                        dtmRes = dtmReference
                        Do
                            dtmRes = DateAdd(DateInterval.Day, 1, dtmRes)
                            sumdays = sumdays + 1
                            If sumdays > 30000 Then
                                dtmRes = Date.FromOADate(0)
                                Exit Do
                            End If
                            If Month(dtmRes) = Options2 + 1 Then
                                foundDay = True
                                Select Case Options1
                                    Case 0
                                        If Weekday(dtmRes) <> 2 Then foundDay = False
                                    Case 1
                                        If Weekday(dtmRes) <> 3 Then foundDay = False
                                    Case 2
                                        If Weekday(dtmRes) <> 4 Then foundDay = False
                                    Case 3
                                        If Weekday(dtmRes) <> 5 Then foundDay = False
                                    Case 4
                                        If Weekday(dtmRes) <> 6 Then foundDay = False
                                    Case 5
                                        If Weekday(dtmRes) <> 7 Then foundDay = False
                                    Case 6
                                        If Weekday(dtmRes) <> 1 Then foundDay = False
                                End Select
                                If foundDay Then
                                    If WeekNumber = 4 Then
                                        If Month(dtmRes) <> Month(DateAdd(DateInterval.Day, 7, dtmRes)) Then Exit Do
                                    Else
                                        If dtmRes.Day < (1 + (WeekNumber + 1) * 7) And
                                        dtmRes.Day >= (1 + WeekNumber * 7) Then Exit Do
                                    End If
                                End If
                            Else
                                ' Outside the target month, jump to the day before its first day.
                                ' That first day is taken in the reference year, or in the next
                                ' year if it is not after the reference.
                                dtmRes = DateSerial(Year(dtmReference), Options2 + 1, 1)
                                If dtmRes <= dtmReference Then dtmRes = DateAdd(DateInterval.Year, 1, dtmRes)
                                dtmRes = DateAdd(DateInterval.Day, -1, dtmRes) ' the next step reaches day 1
                            End If
                        Loop
                    End If

            End Select
            ' Any result after a non-zero EndDate becomes the zero date; a zero-date result passes
            ' through unchanged.
            If m_EndDate <> Date.FromOADate(0) And dtmRes > m_EndDate Then
                dtmRes = Date.FromOADate(0)
            Else
            End If
            NextOccuranceDate = dtmRes
        Catch ex As Exception
            NextOccuranceDate = Date.FromOADate(0)
            ' Errors, including the Mod by zero when Options1 (weekly) or Options2 (monthly) is 0,
            ' surface as a new exception carrying the original message.
            Throw New Exception("CRecurence NextOccuranceDate " & ex.Message)
        End Try
    End Function
End Class
