''' <summary>
''' Root VCALENDAR section. ParseSections sorts its child events into Master and Exceptions, and the
''' time zone helpers read its VTIMEZONE children.
''' </summary>
<System.CLSCompliant(True)> Public Class VCalendar
    Inherits VDataSection

    Sub New()
        MyBase.New("VCALENDAR")
    End Sub

    ''' <summary>
    ''' PRODID and VERSION are written only when given. A VEVENT is always added and becomes Master.
    ''' </summary>
    Sub New(ByVal sProductId As String, ByVal sVersion As String)
        MyBase.New("VCALENDAR")

        If Not String.IsNullOrEmpty(sProductId) Then
            SetValue("PRODID", sProductId, "", True, True)
        End If

        If Not String.IsNullOrEmpty(sVersion) Then
            SetValue("VERSION", sVersion, "", True, True)
        End If

        'Create a new main event:

        Master = AddSection("VEVENT", -1)
    End Sub

    ''' <summary>
    ''' Builds a fresh GUID on every call, so the name is not stable for the same calendar.
    ''' </summary>
    Public Function GetItemId() As String
        Return Guid.NewGuid.ToString & ".ics"
    End Function

    'Simple reference to the first timezone collection - functionality for multi tz not supported yet
    Public MasterTimeZone As VDataSection = Nothing

    'Simple reference to the master event and the accumulated exceptions
    Public Master As VDataSection = Nothing
    ''' <summary>
    ''' Stays Nothing until ParseSections runs with LoadEvents.
    ''' </summary>
    Public Events As List(Of KeyValuePair(Of String, VDataSection))
    Public Exceptions As New List(Of VDataSection)
    Public TimeZones As List(Of KeyValuePair(Of String, VDataSection))
    Public CurrentInstance As VDataSection = Nothing
    
    ''' <summary>
    ''' Label picks which child sections count as events. Exceptions is cleared and refilled
    ''' with the events.
    ''' </summary>
    Public Sub ParseSections(Optional ByVal LoadEvents As Boolean = True, Optional ByVal LoadTimeZones As Boolean = False, Optional ByVal Label As String = "VEVENT")

        If LoadTimeZones Then

            TimeZones = MyBase.GetSectionsMatching("VTIMEZONE")

            If TimeZones.Count >= 1 Then
                MasterTimeZone = TimeZones(0).Value
            End If

        End If

        If LoadEvents Then

            'Reload events into collection
            Events = MyBase.GetSectionsMatching(Label)
            Exceptions.Clear()

            'Customise the Master event and Exceptions
            If Events.Count > 1 Then
                ' With several events, one carrying RRULE becomes Master (the last one if more
                ' than one has it). Those with RECURRENCE-ID go to Exceptions, and events with
                ' neither are skipped.
                For Each Evnt As KeyValuePair(Of String, VDataSection) In Events
                    If String.IsNullOrEmpty(Evnt.Value.GetStringValue("RRULE", ValueMatchType.LabelOnly, Nothing, True)) = False Then
                        Master = Evnt.Value
                    ElseIf String.IsNullOrEmpty(Evnt.Value.GetStringValue("RECURRENCE-ID", ValueMatchType.LabelOnly, Nothing, True)) = False Then
                        Exceptions.Add(Evnt.Value)
                    End If
                Next
            ElseIf Events.Count = 1 Then
                ' A single event becomes Master whether or not it recurs. With no events, Master
                ' keeps its previous value.
                Master = Events(0).Value
            End If

        End If

    End Sub

    'WARNING - does not delete RRULE
    Public Function RemoveRecurrenceExceptions() As Boolean
        ' Returns False when an exception section was not found to remove. The Exceptions list
        ' still holds the removed sections. Sections are removed under the "VEVENT" key whatever
        ' label was parsed.
        Dim tmpResult As Boolean = True

        If Exceptions IsNot Nothing Then
            For Each tmpException As VDataSection In Exceptions
                Try
                    If Not MyBase.RemoveSection(New KeyValuePair(Of String, VDataSection)("VEVENT", tmpException)) Then tmpResult = False
                Catch ex As Exception
                End Try
            Next
        End If

        If Master IsNot Nothing Then
            Master.RemoveValue("EXDATE", "")
        End If

        Return tmpResult
    End Function

    ''' <summary>
    ''' Returns minutes as from ParseBiasFromOffset (e.g. "-0500" gives -300), or 0 if anything
    ''' throws. DLSStart takes the transition from the STANDARD subsection and DLSEnd the one from
    ''' DAYLIGHT. Only the first of each is used.
    ''' </summary>
    Public Shared Function GetTimeZoneOffsetForDate(ByVal vCalendar As VCalendar, ByVal ForDate As DateTime, Optional ByVal TimeZoneId As String = "") As Integer
        'Calculates the orriginal intended bias for a Vcalendar data section
        Dim DLSStart As DateTime
        Dim DLSEnd As DateTime
        Dim StdBiasfromUTC As String = ""
        Dim DlsBiasfromUTC As String = ""

        Dim vDaylight As VDataSection = Nothing
        Dim vStandard As VDataSection = Nothing

        Dim EarlierDate As DateTime
        Dim LaterDate As DateTime

        Dim sEarlierOffset As String
        Dim sLaterOffset As String

        Try
            'Compute date objects for DLS start NB: Hard coded to apply for same year as Event - this could be modified

            'Apply all corrections etc based on actual appliable date - 
            Dim sectionTZ As VDataSection = Nothing

            If String.IsNullOrEmpty(TimeZoneId) = False Then
                sectionTZ = vCalendar.GetTimeZoneById(TimeZoneId)
            Else
                sectionTZ = vCalendar.MasterTimeZone
            End If

            'TimeZone
            If sectionTZ IsNot Nothing Then
                'Grab "Daylight"
                'Grab "Standard"
                Try
                    ' A missing subsection is not an error: its date stays DateTime.MinValue and
                    ' its offset stays "".
                    vDaylight = sectionTZ.GetSectionsMatching("DAYLIGHT").Item(0).Value
                Catch exDaylight As Exception
                End Try

                Try
                    vStandard = sectionTZ.GetSectionsMatching("STANDARD").Item(0).Value
                Catch exStandard As Exception
                End Try
            End If

            'modefication of VTIMEZONE offsets to the year of DATE-START
            If vStandard IsNot Nothing Then
                StdBiasfromUTC = vStandard.GetStringValue("TZOFFSETTO", ValueMatchType.LabelOnly, Nothing, True)
                DLSStart = VRecurrence.GetRecurrenceStartDateFromRRule(vStandard.GetStringValue("RRULE", ValueMatchType.LabelOnly, Nothing, True), ForDate.Year)

                Dim sExistingDTStart As String = vStandard.GetStringValue("DTSTART", ValueMatchType.LabelOnly, Nothing, True)

                If String.IsNullOrEmpty(sExistingDTStart) = False Then
                    Dim dtExistingTime As DateTime
                    If DateElements.ParseDate(sExistingDTStart, dtExistingTime) = True Then
                        ' Keeps the day from RRULE but takes the time of day from DTSTART. E.g.
                        ' DTSTART 19701025T030000 puts the switch at 03:00 on that year's RRULE
                        ' day.
                        DLSStart = New DateTime(DLSStart.Year, DLSStart.Month, DLSStart.Day, dtExistingTime.Hour, dtExistingTime.Minute, dtExistingTime.Second)
                    End If
                End If

            End If

            If vDaylight IsNot Nothing Then
                DlsBiasfromUTC = vDaylight.GetStringValue("TZOFFSETTO", ValueMatchType.LabelOnly, Nothing, True)
                DLSEnd = VRecurrence.GetRecurrenceStartDateFromRRule(vDaylight.GetStringValue("RRULE", ValueMatchType.LabelOnly, Nothing, True), ForDate.Year)

                Dim sExistingDTStart As String = vDaylight.GetStringValue("DTSTART", ValueMatchType.LabelOnly, Nothing, True)

                If String.IsNullOrEmpty(sExistingDTStart) = False Then
                    Dim dtExistingTime As DateTime
                    If DateElements.ParseDate(sExistingDTStart, dtExistingTime) = True Then
                        DLSEnd = New DateTime(DLSEnd.Year, DLSEnd.Month, DLSEnd.Day, dtExistingTime.Hour, dtExistingTime.Minute, dtExistingTime.Second)
                    End If
                End If

            End If

            'Align the itmes to the MasterDate year
            DLSStart = DLSStart.AddYears(ForDate.Year - DLSStart.Year)
            ' A missing subsection's MinValue is moved to 1 January of ForDate's year here, so
            ' both dates can be compared.
            DLSEnd = DLSEnd.AddYears(ForDate.Year - DLSEnd.Year)

            ' In both branches LaterDate ends up as the transition that falls first in the year
            ' and EarlierDate as the one that falls later. sLaterOffset is the offset of the
            ' section that opens the span between them. E.g. with DAYLIGHT in March and STANDARD
            ' in November, a July date takes the DAYLIGHT TZOFFSETTO and a December date the
            ' STANDARD one. Equal days go to the Else branch.
            If DateDiff(DateInterval.Day, DLSStart, DLSEnd) > 0 Then
                'DLS ends after DLS start e.g. in South / North hemispheres
                EarlierDate = DLSEnd
                LaterDate = DLSStart
                sEarlierOffset = DlsBiasfromUTC
                sLaterOffset = StdBiasfromUTC
            Else
                'DLS ENDs before DLS start e.g. in North / South hemispheres
                'DLSEnd is earlier - we are within it - use standard
                EarlierDate = DLSStart
                LaterDate = DLSEnd
                sEarlierOffset = StdBiasfromUTC
                sLaterOffset = DlsBiasfromUTC

            End If

            ' Transition times are local, so a UTC date is first moved by the standard offset.
            ' E.g. 12:00Z with -0500 becomes 07:00.
            If ForDate.Kind = DateTimeKind.Utc Then
                'We throw  it all UTC for comparison purposes
                ForDate = ForDate.AddMinutes(ParseBiasFromOffset(StdBiasfromUTC))
            End If

            ' Both comparisons are strict, so a date exactly on a transition minute takes
            ' sEarlierOffset.
            If DateDiff(DateInterval.Minute, LaterDate, ForDate) > 0 And DateDiff(DateInterval.Minute, ForDate, EarlierDate) > 0 Then
                Return ParseBiasFromOffset(sLaterOffset)
            Else
                Return ParseBiasFromOffset(sEarlierOffset)
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Ignores the date and always gives the first STANDARD subsection's TZOFFSETTO in minutes.
    ''' </summary>
    Public Shared Function GetTimeZoneStandardOffset(ByVal vCalendar As VCalendar, ByVal ForDate As DateTime, Optional ByVal TimeZoneId As String = "") As Integer
        Return GetTimeZoneOffset(vCalendar, ForDate, TimeZoneId)
    End Function

    Public Shared Function GetTimeZoneDaylightOffset(ByVal vCalendar As VCalendar, ByVal ForDate As DateTime, Optional ByVal TimeZoneId As String = "") As Integer
        Return GetTimeZoneOffset(vCalendar, ForDate, TimeZoneId, "DAYLIGHT")
    End Function

    ''' <summary>
    ''' The result depends only on the TZOFFSETTO of the first subsection named sSection. A missing
    ''' zone or subsection gives 0.
    ''' </summary>
    Public Shared Function GetTimeZoneOffset(ByVal vCalendar As VCalendar, ByVal ForDate As DateTime, Optional ByVal TimeZoneId As String = "", Optional ByVal sSection As String = "STANDARD") As Integer
        'Calculates the orriginal intended bias for a Vcalendar data section
        Dim MasterDate As DateTime
        Dim BiasfromUTC As String = ""

        Dim vSection As VDataSection = Nothing


        Try
            'Compute date objects for DLS start NB: Hard coded to apply for same year as Event - this could be modified

            'Apply all corrections etc based on actual appliable date - 
            Dim sectionTZ As VDataSection = Nothing

            If String.IsNullOrEmpty(TimeZoneId) = False Then
                sectionTZ = vCalendar.GetTimeZoneById(TimeZoneId)
            Else
                sectionTZ = vCalendar.MasterTimeZone
            End If

            'TimeZone
            If sectionTZ IsNot Nothing Then
                Try
                    vSection = sectionTZ.GetSectionsMatching(sSection).Item(0).Value
                Catch exSection As Exception
                End Try
            End If

            'modefication of VTIMEZONE offsets to the year of DATE-START
            If vSection IsNot Nothing Then
                BiasfromUTC = vSection.GetStringValue("TZOFFSETTO", ValueMatchType.LabelOnly, Nothing, True)
                MasterDate = VRecurrence.GetRecurrenceStartDateFromRRule(vSection.GetStringValue("RRULE", ValueMatchType.LabelOnly, Nothing, True), ForDate.Year)

            End If

            Return ParseBiasFromOffset(BiasfromUTC)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Loads TimeZones on first use if ParseSections did not. Matches TZID exactly and
    ''' case-sensitively, and the first hit wins. Returns Nothing for an empty id or no match.
    ''' </summary>
    Public Function GetTimeZoneById(ByVal TZID As String) As VDataSection
        Dim tmpSection As VDataSection = Nothing

        If TimeZones Is Nothing Then
            TimeZones = MyBase.GetSectionsMatching("VTIMEZONE")
        End If

        If Not String.IsNullOrEmpty(TZID) Then
            For Each tmpItem As KeyValuePair(Of String, VDataSection) In TimeZones
                If TZID = tmpItem.Value.GetStringValue("TZID", ValueMatchType.LabelOnly, Nothing, True) Then
                    tmpSection = tmpItem.Value
                    Exit For
                End If
            Next
        End If

        Return tmpSection
    End Function

    ''' <summary>
    ''' Adds only to the TimeZones list, not to the calendar's own sections. Returns False for a
    ''' duplicate TZID when bCheckIfExists is set, or on any error. Without the check, duplicates
    ''' are kept.
    ''' </summary>
    Public Function AddTimeZone(ByVal vTZ As VDataSection, Optional ByVal bCheckIfExists As Boolean = False) As Boolean
        Dim tmpResult As Boolean = True

        Try
            If TimeZones Is Nothing Then
                TimeZones = MyBase.GetSectionsMatching("VTIMEZONE")
            End If

            Dim bIsNewZone As Boolean = True

            If bCheckIfExists Then
                bIsNewZone = (GetTimeZoneById(vTZ.GetStringValue("TZID", ValueMatchType.LabelOnly, Nothing, True)) Is Nothing)
            End If

            If bIsNewZone Then
                TimeZones.Add(New KeyValuePair(Of String, VDataSection)("VTIMEZONE", vTZ))
            Else
                tmpResult = False
            End If

        Catch ex As Exception
            tmpResult = False
        End Try

        Return tmpResult
    End Function

    ''' <summary>
    ''' Reads [+|-]HHMM or [+|-]HH:MM into minutes: "-0500" gives -300 and "+05:30" gives 330. ToUTC
    ''' False flips the sign, so "-0500" gives 300. Seconds are ignored. Nothing, fewer than four
    ''' characters after the sign, or anything unparseable gives 0.
    ''' </summary>
    Public Shared Function ParseBiasFromOffset(ByVal sOffset As String, Optional ByVal ToUTC As Boolean = True) As Integer
        'offset may indicate -300 or EST+5EDT
        Dim tmpResult As Integer = 0

        Try

            Dim iHours As Integer = 0
            Dim iMins As Integer = 0

            Dim iSign As Integer = 1

            Dim iCharPos As Integer = 0

            If sOffset.StartsWith("+") Then
                iSign = 1
                iCharPos += 1
            ElseIf sOffset.StartsWith("-") Then
                iSign = -1
                iCharPos += 1
            Else
                iSign = 1
            End If

            If ToUTC = False Then
                iSign = iSign * -1
            End If

            Dim sBias As String = sOffset.Substring(iCharPos)

            If sBias.Length >= 4 Then

                iHours = Integer.Parse(sOffset.Substring(iCharPos, 2))
                ' A separator in the third position after the sign is skipped before the minutes
                ' are read, so SHHMMSS keeps its minutes.
                If sBias.Length >= 5 AndAlso Not Char.IsDigit(sBias(2)) Then 'Handle SHHMM and SHH:MM
                    iCharPos += 1
                End If
                iMins = Integer.Parse(sOffset.Substring(iCharPos + 2, 2))

                tmpResult = (iHours * 60 + iMins) * iSign

            End If

        Catch ex As Exception
            tmpResult = 0
        End Try

        Return tmpResult
    End Function

End Class
