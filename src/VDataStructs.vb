Public Class VRecurrence
#Region "Variables"

    ''' <summary>
    ''' 62 is 2+4+8+16+32 (Monday to Friday), 65 is 1+64 (Sunday and Saturday), and 127 sets all
    ''' seven bits.
    ''' </summary>
    Public Const DOW_MASK_WEEKDAY As Long = 62 '"&B1111110"
    Public Const DOW_MASK_WEEKEND As Long = 65 '"&B1000001"
    Public Const DOW_MASK_ANYDAY As Long = 127

#End Region

#Region "Private Methods"



    '***************************************************************************************
    '* Method:	FindTheNthSpecificWeekday
    '* Purpose:	This routine returns the date that represents the nth instance of a
    '*           day_of_the_week in a given year and month. Ex: The 2nd Wednesday in March
    '*           of 2005 would be 3/9/2005.   If nth is negative, then the result is counted
    '*           from the end of the month.  Ex: Third to Last Wednesday in March of 2005
    '*           would be 3/16/2005.
    '* Inputs:	int year            Year (We need the year for Leap Year)
    '*           int month           Month (Any int from 1-12)
    '*           int nth             Nth instance (has to be 1-5, and 0 not valid)  Negative
    '*                               counts from the end of the month (Ex:  -1 is last Monday in a month)
    '*           int day_of_the_week Day for which we're searching (From the enum "DayOfWeek")
    '*           Changes based on result:
    '*               .Sunday = 0
    '*               .Monday = 1
    '*               .Tuesday = 2
    '*               .Wednesday = 3
    '*               .Thursday = 4
    '*               .Friday = 5
    '*               .Saturday = 6
    '* Returns: Returns a date that qualifies with the parameters given
    '***************************************************************************************
    Public Shared Function FindTheNthSpecificWeekday(ByVal year As Integer, ByVal month As Integer, ByVal nth As Integer, ByVal day_of_the_week As DayOfWeek) As Date
        Dim ResultDate As Date
        Dim iIncrementalValue As Integer
        ' An out-of-range month falls back to January, and an nth of 0 or outside -5..5 falls back
        ' to 1, instead of raising an error.
        If month < 1 Or month > 12 Then month = 1
        If nth < -5 Or nth > 5 Or nth = 0 Then nth = 1
        Try
            If nth < 0 Then
                'counting backwards from the end of the month set our start parameters
                'start counting from the last day of the month
                ResultDate = New Date(year, month, Date.DaysInMonth(year, month))
                'decrement by 1
                iIncrementalValue = -1
            Else
                'counting upwards from the 1st
                'start counting from the first day of the month
                ResultDate = New Date(year, month, 1)
                'increment by 1
                iIncrementalValue = 1
            End If

            'start looping until we hit the day of week
            Do While ResultDate.DayOfWeek <> day_of_the_week
                ' Weekdays repeat every seven days, so this loop takes at most six steps.
                ResultDate = ResultDate.AddDays(iIncrementalValue)
            Loop

            'once we've hit the DOW, we need to add/subtract the additional weeks
            If nth > 0 Then
                ' From the first match, nth 3 adds 14 days: a first Wednesday on the 2nd gives the
                ' 16th. Counting backward, a last match on the 30th with nth -3 subtracts 14 days,
                ' also giving the 16th.
                ResultDate = ResultDate.AddDays((nth - 1) * 7)
            Else
                ResultDate = ResultDate.AddDays((nth + 1) * 7)
            End If

            'if the month changes at any time, we did it wrong
            If Not ResultDate.Month = month Then
                ' A fifth that the month lacks steps back a week: the 5th gives the last and the
                ' -5th the first such weekday of the month.
                ResultDate = ResultDate.AddDays(-7 * iIncrementalValue)
            End If
        Catch ex As System.Exception
        End Try
        ' If a Date call throws, for example on a year outside 1 to 9999, the error is swallowed
        ' and the default Date value (Date.MinValue) is returned.
        Return ResultDate
    End Function

#End Region

#Region "Public Methods"

    '---------------------------------------------------------------------------------------------------
    '1 = DAY_SUNDAY
    '2 = DAY_MONDAY
    '4 = DAY_TUESDAY
    '8 = DAY_WEDNESDAY
    '16 = DAY_THURSDAY
    '32 = DAY_FRIDAY
    '64 = DAY_SATURDAY
    '---------------------------------------------------------------------------------------------------
    Public Shared Function GetVCalDOWMaskFromString(ByVal DaysOfWeek As String) As Long
        ' Codes are found anywhere in the string, so ordinal prefixes such as "-1MO" still count,
        ' and a repeated code is added once. "MO,WE,FR" gives 2+8+32 = 42. The five weekdays give
        ' 62, which equals DOW_MASK_WEEKDAY. No match gives 0.
        Dim lMask As Long = 0
        Dim iResult As Integer

        DaysOfWeek = UCase(DaysOfWeek)

        '---------------------------------------------------------------------------------------------------
        'Sunday = 1
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "SU")
        If iResult <> 0 Then lMask = lMask + 1

        '---------------------------------------------------------------------------------------------------
        'Monday = 2
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "MO")
        If iResult <> 0 Then lMask = lMask + 2

        '---------------------------------------------------------------------------------------------------
        'Tuesday = 4
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "TU")
        If iResult <> 0 Then lMask = lMask + 4

        '---------------------------------------------------------------------------------------------------
        'Wednesday = 8
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "WE")
        If iResult <> 0 Then lMask = lMask + 8

        '---------------------------------------------------------------------------------------------------
        'Thursday = 16
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "TH")
        If iResult <> 0 Then lMask = lMask + 16

        '---------------------------------------------------------------------------------------------------
        'Friday = 32
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "FR")
        If iResult <> 0 Then lMask = lMask + 32

        '---------------------------------------------------------------------------------------------------
        'Saturday = 64
        '---------------------------------------------------------------------------------------------------
        iResult = InStr(DaysOfWeek, "SA")
        If iResult <> 0 Then lMask = lMask + 64

        Return lMask
    End Function

    ''' <summary>
    ''' Raw RRULE values kept as text, filled by GetRecurrenceFromRRule before they are converted.
    ''' </summary>
    Public Class VRecurrenceRule
        Public sFreq As String = ""
        Public sCount As String = ""
        Public sInterval As String = ""
        Public sByDay As String = ""
        Public sWkSt As String = ""
        Public sByMonthDay As String = ""
        Public sByMonth As String = ""
        Public sBySetPos As String = ""
        Public sUntil As String = ""
    End Class


    ''' <summary>
    ''' Numeric result of GetRecurrenceFromRRule. lRecurType is 0 daily, 1 weekly, 2 monthly, 3
    ''' monthly with BYSETPOS, 5 yearly and 6 yearly with BYSETPOS. lNoEndDate is 1 only when
    ''' neither COUNT nor UNTIL was given.
    ''' </summary>
    Public Class RecurrenceInfo
        Public lRecurType As Long = 0
        Public lInterval As Long = 0
        Public lInstance As Long = 0

        Public lOccurrences As Long = 0
        Public lDOWMask As Long = 0
        Public lDayOfMonth As Long = 0
        Public lMonthOfYear As Long = 0
        Public lNoEndDate As Long = 0
        Public lNth As Integer = 0
        Public PatternEndDate As DateElements = Nothing             'This represents a specified end date for the recurrence

        'NOTE: the following values were "generated" and don't have origins in VCal
        Public sByDay As String = ""
    End Class


    '***************************************************************************************
    '* Method:	GetVCalDOWNumber
    '* Purpose:	This routine returns a representative System.DayOfWeek based upon the 
    '*           incoming DaysOfWeek Values
    '* Inputs:	String representing VCAL Day of the Week Values from a recurring series. E.g. "SU,MO,TU,WE,TH,FR,SA", "MO,WE,FR", "MO,TU,WE,TH,FR"
    '* Returns: Results are "flattened" (converted to a flat DayOfWeek. If found to have more than one, the first is used and returned
    '***************************************************************************************
    Public Shared Function GetVCalDOWNumber(ByVal DaysOfWeek As String) As DayOfWeek
        ' The checks run from Sunday to Saturday, so the earliest day in that order wins, not the
        ' first one listed: "FR,MO" gives Monday. Ordinal prefixes are ignored. DaysOfWeek must
        ' not be Nothing. Sunday is also the result when nothing matches.
        DaysOfWeek = DaysOfWeek.ToLowerInvariant

        '---------------------------------------------------------------------------------------------------
        'Sunday = 0
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("su") Then Return DayOfWeek.Sunday

        '---------------------------------------------------------------------------------------------------
        'Monday = 1
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("mo") Then Return DayOfWeek.Monday

        '---------------------------------------------------------------------------------------------------
        'Tuesday = 2
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("tu") Then Return DayOfWeek.Tuesday

        '---------------------------------------------------------------------------------------------------
        'Wednesday = 3
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("we") Then Return DayOfWeek.Wednesday

        '---------------------------------------------------------------------------------------------------
        'Thursday = 4
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("th") Then Return DayOfWeek.Thursday

        '---------------------------------------------------------------------------------------------------
        'Friday = 5
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("fr") Then Return DayOfWeek.Friday

        '---------------------------------------------------------------------------------------------------
        'Saturday = 6
        '---------------------------------------------------------------------------------------------------
        If DaysOfWeek.Contains("sa") Then Return DayOfWeek.Saturday

        'default
        Return DayOfWeek.Sunday
    End Function

    ''' <summary>
    ''' This always returns True. Most fields of recurrenceInfo are written only when the RRULE
    ''' supplies them, so values already held by a reused instance carry over.
    ''' </summary>
    Public Shared Function GetRecurrenceFromRRule(ByVal RRule As String, ByRef recurrenceInfo As RecurrenceInfo) As Boolean
        'Normally we would "FindValue" for each pair, but we are specifically trying to look for specific pairs, so we can shortcut that
        Dim strings() As String
        GetRecurrenceFromRRule = True
        ' Under On Error Resume Next, a failing conversion such as a non-numeric INTERVAL only
        ' skips that statement and leaves the field unchanged.
        On Error Resume Next

        Dim rRecur As New VRecurrenceRule()
        Dim FieldValuePair() As String
        Dim sFieldName As String = ""
        Dim sFieldValue As String = ""
        strings = Split(RRule, ";")
        For Each Value As String In strings
            ' Split has no limit here, so a value that contains "=" keeps only the text before its
            ' second "=". Names match case-insensitively, and a repeated name keeps its last
            ' value.
            FieldValuePair = Split(Value, "=")
            sFieldName = FieldValuePair(0)
            If FieldValuePair.Length > 1 Then
                sFieldValue = FieldValuePair(1)
                Select Case UCase(sFieldName)
                    Case "FREQ"
                        '---------------------------------------------------------------------------------------------------
                        'This path needs to set the top level
                        'NOTE: sRecurType is ignored here because the FREQUENCY will tell us all
                        '---------------------------------------------------------------------------------------------------
                        rRecur.sFreq = UCase(sFieldValue)
                    Case "INTERVAL"
                        recurrenceInfo.lInterval = CLng(sFieldValue)
                    Case "COUNT"
                        rRecur.sCount = sFieldValue
                    Case "BYDAY"
                        rRecur.sByDay = sFieldValue
                    Case "BYSETPOS"
                        rRecur.sBySetPos = sFieldValue
                    Case "UNTIL"
                        rRecur.sUntil = sFieldValue
                    Case "BYMONTHDAY"
                        rRecur.sByMonthDay = sFieldValue
                    Case "BYMONTH"
                        rRecur.sByMonth = sFieldValue
                    Case "WKST"
                        rRecur.sWkSt = sFieldValue
                End Select
            End If
        Next

        'mark our BYSETPOS value as our instance
        If Not String.IsNullOrEmpty(rRecur.sBySetPos) Then
            ' BYSETPOS must be a single number. A list such as "1,-1" fails CLng and leaves
            ' lInstance unchanged.
            recurrenceInfo.lInstance = CLng(rRecur.sBySetPos)
        End If

        'check the COUNT, if we have one, determine the pattern and end date if any
        If Not String.IsNullOrEmpty(rRecur.sCount) Then
            ' COUNT takes precedence, so UNTIL is ignored when both are given. If COUNT does not
            ' parse, lOccurrences keeps its old value but lNoEndDate is still set to 0.
            recurrenceInfo.lOccurrences = Int64.Parse(rRecur.sCount)
            ' COUNT=0 is stored as 1.
            If recurrenceInfo.lOccurrences = 0 Then recurrenceInfo.lOccurrences = 1
            recurrenceInfo.lNoEndDate = 0
        ElseIf Not String.IsNullOrEmpty(rRecur.sUntil) Then
            recurrenceInfo.lNoEndDate = 0
            recurrenceInfo.PatternEndDate = New DateElements(rRecur.sUntil)
        Else
            recurrenceInfo.lNoEndDate = 1
        End If

        If Not String.IsNullOrEmpty(rRecur.sByDay) Then
            recurrenceInfo.lDOWMask = GetVCalDOWMaskFromString(rRecur.sByDay)
        End If

        Select Case rRecur.sFreq
            Case "DAILY"
                recurrenceInfo.lRecurType = 0
                ' DAILY becomes a weekly rule only when the mask is exactly 62 (Monday to Friday),
                ' and any INTERVAL is then cleared. A mask that includes a weekend day stays
                ' daily.
                If recurrenceInfo.lDOWMask = DOW_MASK_WEEKDAY Then
                    recurrenceInfo.lRecurType = 1
                    recurrenceInfo.lInterval = 0
                End If
            Case "WEEKLY"
                recurrenceInfo.lRecurType = 1
            Case "MONTHLY"
                recurrenceInfo.lRecurType = 2
                ' A nonzero BYSETPOS makes the rule relative: monthly 2 becomes 3, and yearly 5
                ' becomes 6. An unknown or missing FREQ leaves lRecurType as it was.
                If recurrenceInfo.lInstance <> 0 Then recurrenceInfo.lRecurType = 3
            Case "YEARLY"
                recurrenceInfo.lRecurType = 5
                If recurrenceInfo.lInstance <> 0 Then recurrenceInfo.lRecurType = 6
        End Select

        If Not String.IsNullOrEmpty(rRecur.sByMonthDay) Then
            ' TryParse writes 0 when it fails, so a list such as "1,15" sets lDayOfMonth to 0.
            Long.TryParse(rRecur.sByMonthDay, recurrenceInfo.lDayOfMonth)
        End If

        If Not String.IsNullOrEmpty(rRecur.sByMonth) Then
            Long.TryParse(rRecur.sByMonth, recurrenceInfo.lMonthOfYear)
        End If

        recurrenceInfo.sByDay = rRecur.sByDay
        If recurrenceInfo.lRecurType = 5 Then
            ' For yearly rules, a single BYDAY with an ordinal sets lNth: "2MO" gives 2 and "-1SU"
            ' gives -1. A "+" prefix, a bare day or a list leaves lNth unchanged.
            If Len(recurrenceInfo.sByDay) = 3 Then
                recurrenceInfo.lNth = CInt(Mid(recurrenceInfo.sByDay, 1, 1))
            ElseIf Len(recurrenceInfo.sByDay) = 4 And Left(recurrenceInfo.sByDay, 1) = "-" Then
                recurrenceInfo.lNth = CInt(Mid(recurrenceInfo.sByDay, 1, 2))
            End If
        End If

    End Function

    '***************************************************************************************
    '* Method:	GetRecurrenceStartDate
    '* Purpose:	Returns the next occurrence of a recurrence event as a date
    '***************************************************************************************
    Public Shared Function GetRecurrenceStartDate(ByVal recurrenceInfo As RecurrenceInfo, Optional ByVal iYear As Integer = 0) As Object
        ' When the series ended (UNTIL) before iYear, its end date is returned in place of a
        ' computed date. Type 5 takes nth from the BYDAY prefix and type 6 takes it from BYSETPOS.
        ' All other types return Date.MinValue. A month of 0 becomes January inside
        ' FindTheNthSpecificWeekday.
        If iYear = 0 Then iYear = Year(Now)
        Dim LastParse As Object = Nothing
        If recurrenceInfo.PatternEndDate IsNot Nothing AndAlso recurrenceInfo.PatternEndDate.value.Year < iYear Then
            Return recurrenceInfo.PatternEndDate.value
        Else
            Select Case recurrenceInfo.lRecurType
                Case 5 'VCAL_RECUR_YEARLY
                    ' Example: FREQ=YEARLY;BYMONTH=3;BYDAY=2WE gives the second Wednesday of March
                    ' in iYear.
                    LastParse = FindTheNthSpecificWeekday(iYear, CInt(recurrenceInfo.lMonthOfYear), recurrenceInfo.lNth, GetVCalDOWNumber(recurrenceInfo.sByDay))
                Case 6 'VCAL_RECUR_YEARLY_REL
                    ' Example: FREQ=YEARLY;BYMONTH=11;BYDAY=TH;BYSETPOS=4 gives the fourth
                    ' Thursday of November.
                    LastParse = FindTheNthSpecificWeekday(iYear, CInt(recurrenceInfo.lMonthOfYear), CInt(recurrenceInfo.lInstance), GetVCalDOWNumber(recurrenceInfo.sByDay))
                Case Else
                    LastParse = Date.MinValue
            End Select
            Return LastParse
        End If
    End Function

    ''' <summary>
    ''' This parses into a fresh RecurrenceInfo, so no earlier values carry over. An iYear of 0
    ''' means the current year by the local clock.
    ''' </summary>
    Public Shared Function GetRecurrenceStartDateFromRRule(ByVal RRule As String, Optional ByVal iYear As Integer = 0) As Date
        If iYear = 0 Then iYear = Year(Now)
        Dim recurInfo As New RecurrenceInfo
        GetRecurrenceFromRRule(RRule, recurInfo)
        Return CDate(GetRecurrenceStartDate(recurInfo, iYear))

    End Function

#End Region


End Class

<CLSCompliant(True)>
Public Enum ValueMatchType
    LabelOnly = 0
    AttributeMatch = 1
End Enum
