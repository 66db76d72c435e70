''' <summary>
''' Builds calendars from text and checks how master events and recurrence exceptions are sorted,
''' and how exceptions are removed. It also covers time-zone lookup by TZID with duplicates refused,
''' and UTC offsets in minutes. The zones are New York and Sydney, and each offset is chosen from
''' the zone's DAYLIGHT or STANDARD rule for a given date in either hemisphere.
''' </summary>
Public Class VCalendarTests

    ''' <summary>
    ''' Each block holds one DAYLIGHT and one STANDARD part with a yearly RRULE and a TZOFFSETTO.
    ''' Their DTSTART is fixed in 1970, so the rules cover any later test year.
    ''' </summary>
    Private Shared Function Zone(ByVal sTZID As String, ByVal sDaylightRule As String, ByVal sDaylightOffset As String, ByVal sStandardRule As String, ByVal sStandardOffset As String) As String
        Return "BEGIN:VTIMEZONE" & vbCrLf & "TZID:" & sTZID & vbCrLf &
               "BEGIN:DAYLIGHT" & vbCrLf & "DTSTART:19700101T020000" & vbCrLf & "RRULE:" & sDaylightRule & vbCrLf & "TZOFFSETTO:" & sDaylightOffset & vbCrLf & "END:DAYLIGHT" & vbCrLf &
               "BEGIN:STANDARD" & vbCrLf & "DTSTART:19700101T030000" & vbCrLf & "RRULE:" & sStandardRule & vbCrLf & "TZOFFSETTO:" & sStandardOffset & vbCrLf & "END:STANDARD" & vbCrLf &
               "END:VTIMEZONE" & vbCrLf
    End Function

    Private Shared Function LoadZones() As VCalendar
        Dim vCal As New VCalendar()
        vCal.Load("BEGIN:VCALENDAR" & vbCrLf &
                  Zone("America/New_York", "FREQ=YEARLY;BYMONTH=3;BYDAY=2SU", "-0400", "FREQ=YEARLY;BYMONTH=11;BYDAY=1SU", "-0500") &
                  Zone("Australia/Sydney", "FREQ=YEARLY;BYMONTH=10;BYDAY=1SU", "+1100", "FREQ=YEARLY;BYMONTH=4;BYDAY=1SU", "+1000") &
                  "END:VCALENDAR" & vbCrLf)
        ' ParseSections runs after Load, and the time-zone lookups below read what it collected.
        vCal.ParseSections(False, True)
        Return vCal
    End Function

    <Fact>
    Public Sub NewCalendarHasProductVersionAndMasterEvent()
        ' The expected order is PRODID, then VERSION, then the master VEVENT, which holds only the
        ' UID set on it.
        Dim vCal As New VCalendar("-//PriraTo//Test//EN", "2.0")
        vCal.Master.SetValue("UID", "u1")
        Assert.Equal("BEGIN:VCALENDAR" & vbCrLf & "PRODID:-//PriraTo//Test//EN" & vbCrLf & "VERSION:2.0" & vbCrLf &
                     "BEGIN:VEVENT" & vbCrLf & "UID:u1" & vbCrLf & "END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf, vCal.Serialise())
    End Sub

    <Fact>
    Public Sub ParseSectionsSortsMasterAndExceptionsAndRemoveDropsThem()
        Dim vCal As New VCalendar()
        ' The RECURRENCE-ID event comes before its master, and an unrelated UID follows. Master
        ' must still be the r1 event without RECURRENCE-ID, and the other r1 event must be the
        ' only entry in Exceptions.
        vCal.Load("BEGIN:VCALENDAR" & vbCrLf &
                  "BEGIN:VEVENT" & vbCrLf & "UID:r1" & vbCrLf & "RECURRENCE-ID:20270108T090000Z" & vbCrLf & "SUMMARY:Moved" & vbCrLf & "END:VEVENT" & vbCrLf &
                  "BEGIN:VEVENT" & vbCrLf & "UID:r1" & vbCrLf & "RRULE:FREQ=WEEKLY" & vbCrLf & "EXDATE:20270115T090000Z" & vbCrLf & "END:VEVENT" & vbCrLf &
                  "BEGIN:VEVENT" & vbCrLf & "UID:other" & vbCrLf & "END:VEVENT" & vbCrLf &
                  "END:VCALENDAR" & vbCrLf)
        vCal.ParseSections()
        Assert.Equal("FREQ=WEEKLY", vCal.Master.GetStringValue("RRULE"))
        Assert.Equal("Moved", Assert.Single(vCal.Exceptions).GetStringValue("SUMMARY"))
        ' Removal drops the exception event and the master's EXDATE, but keeps the RRULE and the
        ' unrelated event.
        Assert.True(vCal.RemoveRecurrenceExceptions())
        Dim sText As String = vCal.Serialise()
        Assert.DoesNotContain("RECURRENCE-ID", sText)
        Assert.DoesNotContain("EXDATE", sText)
        Assert.Contains("RRULE:FREQ=WEEKLY", sText)
        Assert.Contains("UID:other", sText)
    End Sub

    <Fact>
    Public Sub TimeZonesAreFoundByIdAndDuplicatesRefused()
        Dim vCal As VCalendar = LoadZones()
        Assert.Equal("America/New_York", vCal.MasterTimeZone.GetStringValue("TZID"))
        ' TimeZones keeps load order, so index 1 is Sydney and the lookup returns that same
        ' section object.
        Assert.Same(vCal.TimeZones(1).Value, vCal.GetTimeZoneById("Australia/Sydney"))
        Assert.Null(vCal.GetTimeZoneById("Europe/Paris"))
        Dim vDuplicate As New VDataSection("VTIMEZONE")
        vDuplicate.AddValue("TZID", "Australia/Sydney")
        ' With True as the second argument, a TZID already present is refused with False. A new id
        ' is added, and the lookup then returns that same object.
        Assert.False(vCal.AddTimeZone(vDuplicate, True))
        Dim vParis As New VDataSection("VTIMEZONE")
        vParis.AddValue("TZID", "Europe/Paris")
        Assert.True(vCal.AddTimeZone(vParis, True))
        Assert.Same(vParis, vCal.GetTimeZoneById("Europe/Paris"))
    End Sub

    <Fact>
    Public Sub OffsetForDateFollowsDaylightSavingInBothHemispheres()
        Dim vCal As VCalendar = LoadZones()
        ' Offsets are in minutes east of UTC. Without a TZID, New York is used: daylight -240 in
        ' July, standard -300 in December. Sydney is the other way round: standard 600 in July,
        ' daylight 660 in January.
        Assert.Equal(-240, VCalendar.GetTimeZoneOffsetForDate(vCal, New DateTime(2027, 7, 1, 12, 0, 0)))
        Assert.Equal(-300, VCalendar.GetTimeZoneOffsetForDate(vCal, New DateTime(2027, 12, 1, 12, 0, 0)))
        Assert.Equal(600, VCalendar.GetTimeZoneOffsetForDate(vCal, New DateTime(2027, 7, 1, 12, 0, 0), "Australia/Sydney"))
        Assert.Equal(660, VCalendar.GetTimeZoneOffsetForDate(vCal, New DateTime(2027, 1, 15, 12, 0, 0), "Australia/Sydney"))
        ' The standard and daylight getters ignore the season, so July still gives New York's -300
        ' and December gives its -240.
        Assert.Equal(-300, VCalendar.GetTimeZoneStandardOffset(vCal, New DateTime(2027, 7, 1)))
        Assert.Equal(-240, VCalendar.GetTimeZoneDaylightOffset(vCal, New DateTime(2027, 12, 1)))
        Assert.Equal(660, VCalendar.GetTimeZoneDaylightOffset(vCal, New DateTime(2027, 7, 1), "Australia/Sydney"))
    End Sub

    <Fact>
    Public Sub ParseBiasFromOffsetReadsBothFormsAndSign()
        ' "-0500" gives -300, and the colon form "+05:30" gives 330 (5×60+30). False as the second
        ' argument flips the sign, giving 300. Hours alone, as in "+05", give 0.
        Assert.Equal(-300, VCalendar.ParseBiasFromOffset("-0500"))
        Assert.Equal(330, VCalendar.ParseBiasFromOffset("+05:30"))
        Assert.Equal(300, VCalendar.ParseBiasFromOffset("-0500", False))
        Assert.Equal(0, VCalendar.ParseBiasFromOffset("+05"))
    End Sub

End Class
