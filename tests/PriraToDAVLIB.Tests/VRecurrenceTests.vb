''' <summary>
''' Checks how RRULE strings become recurrence records (type code, interval, count, end, day mask
''' and instance), how a yearly rule's first date in a given year is found, and how the nth weekday
''' of a month is computed. The local Parse helper asserts that parsing succeeds, so every other
''' check can read the record directly.
''' </summary>
Public Class VRecurrenceTests

    Private Shared Function Parse(ByVal sRule As String) As VRecurrence.RecurrenceInfo
        Dim info As New VRecurrence.RecurrenceInfo
        Assert.True(VRecurrence.GetRecurrenceFromRRule(sRule, info))
        Return info
    End Function

    <Fact>
    Public Sub RRuleGivesFrequencyIntervalCountAndDays()
        Dim info As VRecurrence.RecurrenceInfo = Parse("FREQ=WEEKLY;INTERVAL=2;COUNT=10;BYDAY=MO,WE,FR")
        Assert.Equal(1, info.lRecurType)
        Assert.Equal(2, info.lInterval)
        Assert.Equal(10, info.lOccurrences)
        Assert.Equal(0, info.lNoEndDate)
        ' 42 is 2 + 8 + 32, one bit each for Monday, Wednesday and Friday.
        Assert.Equal(42, info.lDOWMask)
    End Sub

    <Fact>
    Public Sub RRuleEndsRelativeTypesAndWeekdayDaily()
        Dim until As VRecurrence.RecurrenceInfo = Parse("FREQ=DAILY;UNTIL=20270131T000000Z")
        Assert.Equal(0, until.lNoEndDate)
        ' The UNTIL value ends in "Z" and is kept as a UTC-kind date.
        Assert.Equal(New DateTime(2027, 1, 31), until.PatternEndDate.value)
        Assert.Equal(DateTimeKind.Utc, until.PatternEndDate.value.Kind)
        Assert.Equal(1, Parse("FREQ=DAILY").lNoEndDate)
        Assert.Equal(2, Parse("FREQ=MONTHLY;BYMONTHDAY=15").lRecurType)
        Dim monthly As VRecurrence.RecurrenceInfo = Parse("FREQ=MONTHLY;BYDAY=TU;BYSETPOS=2")
        Assert.Equal(3, monthly.lRecurType)
        Assert.Equal(2, monthly.lInstance)
        Assert.Equal(6, Parse("FREQ=YEARLY;BYMONTH=11;BYDAY=TH;BYSETPOS=4").lRecurType)
        Dim weekdays As VRecurrence.RecurrenceInfo = Parse("FREQ=DAILY;INTERVAL=3;BYDAY=MO,TU,WE,TH,FR")
        Assert.Equal(1, weekdays.lRecurType)
        ' A daily rule limited to Monday through Friday is stored as the weekly type with the
        ' weekday mask and an interval of 0.
        Assert.Equal(0, weekdays.lInterval)
        Assert.Equal(VRecurrence.DOW_MASK_WEEKDAY, weekdays.lDOWMask)
        ' A daily rule limited to weekend days is not rewritten and stays type 0.
        Assert.Equal(0, Parse("FREQ=DAILY;BYDAY=SA,SU").lRecurType)
    End Sub

    <Fact>
    Public Sub StartDateFromRRuleFindsTheNamedWeekday()
        ' March 1, 2027 is a Monday, so the first Sunday is the 7th and the second Sunday is the
        ' 14th.
        Assert.Equal(New Date(2027, 3, 14), VRecurrence.GetRecurrenceStartDateFromRRule("FREQ=YEARLY;BYMONTH=3;BYDAY=2SU", 2027))
        Assert.Equal(New Date(2027, 11, 25), VRecurrence.GetRecurrenceStartDateFromRRule("FREQ=YEARLY;BYMONTH=11;BYDAY=TH;BYSETPOS=4", 2027))
        Assert.Equal(New Date(2027, 10, 31), VRecurrence.GetRecurrenceStartDateFromRRule("FREQ=YEARLY;BYMONTH=10;BYDAY=-1SU", 2027))
        ' The UNTIL part does not change which date is picked in the requested year.
        Assert.Equal(New Date(2005, 4, 3), VRecurrence.GetRecurrenceStartDateFromRRule("FREQ=YEARLY;BYMONTH=4;BYDAY=1SU;UNTIL=20061029T060000Z", 2005))
    End Sub

    <Fact>
    Public Sub NthWeekdayCountsForwardAndBackward()
        ' March 1, 2005 is a Tuesday, so Wednesdays fall on the 2nd, 9th, 16th, 23rd and 30th.
        Assert.Equal(New Date(2005, 3, 9), VRecurrence.FindTheNthSpecificWeekday(2005, 3, 2, DayOfWeek.Wednesday))
        Assert.Equal(New Date(2005, 3, 30), VRecurrence.FindTheNthSpecificWeekday(2005, 3, -1, DayOfWeek.Wednesday))
        Assert.Equal(New Date(2005, 3, 23), VRecurrence.FindTheNthSpecificWeekday(2005, 3, -2, DayOfWeek.Wednesday))
        ' February 2005 has only four Wednesdays, so asking for the fifth gives the last one, the
        ' 23rd.
        Assert.Equal(New Date(2005, 2, 23), VRecurrence.FindTheNthSpecificWeekday(2005, 2, 5, DayOfWeek.Wednesday))
        ' An n of 0 yields the first matching weekday.
        Assert.Equal(New Date(2005, 3, 2), VRecurrence.FindTheNthSpecificWeekday(2005, 3, 0, DayOfWeek.Wednesday))
    End Sub

End Class
