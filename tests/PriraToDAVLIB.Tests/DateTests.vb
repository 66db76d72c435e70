''' <summary>
''' Checks that DateElements splits iCalendar date strings into a date-time part, an offset and a
''' DateTime with a matching Kind. It also covers conversions by a bias in minutes, and the
''' formatting and rounding done by VDataUtility.
''' </summary>
Public Class DateTests

    <Fact>
    Public Sub DateElementsSplitsPartOffsetAndKind()
        Dim utc As New DateElements("20270110T100000Z")
        Assert.Equal("20270110T100000", utc.sDateTimePart)
        Assert.Equal("Z", utc.sOffset)
        Assert.Equal(New DateTime(2027, 1, 10, 10, 0, 0), utc.value)
        ' "Z" gives Utc kind, an explicit offset such as +0530 gives Local, and a date-only value
        ' gives Unspecified.
        Assert.Equal(DateTimeKind.Utc, utc.value.Kind)
        Dim offset As New DateElements("20270110T100000+0530")
        Assert.Equal("20270110T100000", offset.sDateTimePart)
        Assert.Equal("+0530", offset.sOffset)
        Assert.Equal(DateTimeKind.Local, offset.value.Kind)
        Dim allDay As New DateElements("20270110")
        Assert.Equal(New DateTime(2027, 1, 10), allDay.value)
        Assert.Equal(DateTimeKind.Unspecified, allDay.value.Kind)
        Dim extended As New DateElements("2027-01-10")
        ' The dashed form carries no offset, so sOffset is Nothing rather than "".
        Assert.Null(extended.sOffset)
        Assert.Equal(New DateTime(2027, 1, 10), extended.value)
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' th-TH uses the Thai Buddhist calendar by default, where 2027 would read as 2570. Parsing
        ' and formatting must stay on the Gregorian year under that culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Try
            Assert.Equal(New DateTime(2027, 1, 10, 10, 0, 0), New DateElements("2027-01-10T10:00:00").value)
            Assert.Equal("20270110T100000", VDataUtility.FormatVDataDate(New DateTime(2027, 1, 10, 10, 0, 0)))
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub UniversalTimeAndTimeZoneAttribute()
        Dim utc As New DateElements("20270110T100000Z")
        Assert.Equal(utc.value, utc.GetUniversalTime())
        Dim local As New DateElements("20270110T100000")
        local.TimeZoneBias = 300
        ' The bias is added to local time to get UTC: 10:00 plus 300 minutes gives 15:00 with Utc
        ' kind.
        Assert.Equal(New DateTime(2027, 1, 10, 15, 0, 0), local.GetUniversalTime())
        Assert.Equal(DateTimeKind.Utc, local.GetUniversalTime().Kind)
        ' The quoted TZID attribute yields the id without its quotes, and an attribute with no
        ' TZID yields "".
        Assert.Equal("Europe/London", DateElements.GetTimeZoneAttribute("TZID=""Europe/London"""))
        Assert.Equal("", DateElements.GetTimeZoneAttribute("VALUE=DATE"))
    End Sub

    <Fact>
    Public Sub BiasInfoConvertsBothWays()
        Dim noon As New DateTime(2027, 1, 10, 12, 0, 0)
        ' ToLocalTime subtracts the bias, so 12:00 minus 300 minutes gives 07:00. ToUniversalTime
        ' adds it, giving 17:00 with Utc kind.
        Assert.Equal(New DateTime(2027, 1, 10, 7, 0, 0), AppoiontmentBiasInfo.ToLocalTime(noon, 300))
        Dim universal As DateTime = AppoiontmentBiasInfo.ToUniversalTime(noon, 300)
        Assert.Equal(New DateTime(2027, 1, 10, 17, 0, 0), universal)
        Assert.Equal(DateTimeKind.Utc, universal.Kind)
    End Sub

    <Fact>
    Public Sub FormatVDataDateAndRoundDate()
        Dim utc As New DateTime(2027, 1, 31, 14, 30, 0, DateTimeKind.Utc)
        Assert.Equal("20270131T143000Z", VDataUtility.FormatVDataDate(utc))
        ' The third argument shifts the time by minutes: 14:30 plus 90 gives 16:00, written here
        ' without the Z suffix.
        Assert.Equal("20270131T160000", VDataUtility.FormatVDataDate(utc, False, 90))
        Assert.Equal("20270131", VDataUtility.FormatVDataDate(utc, True))
        ' With date-only output, True as the fourth argument moves the result to the next day,
        ' here across the month end.
        Assert.Equal("20270201", VDataUtility.FormatVDataDate(utc, True, 0, True))
        ' On these inputs RoundDate moves 13:00 up to the next day and 12:59 down to the same day.
        Assert.Equal(New Date(2027, 2, 1), VDataUtility.RoundDate(New DateTime(2027, 1, 31, 13, 0, 0)))
        Assert.Equal(New Date(2027, 1, 31), VDataUtility.RoundDate(New DateTime(2027, 1, 31, 12, 59, 0)))
    End Sub

End Class
