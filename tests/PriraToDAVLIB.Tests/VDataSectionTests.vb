''' <summary>
''' Uses VDataSection as a general parser and writer for vCard and iCalendar text. Load reads nested
''' BEGIN/END sections, property attributes and folded lines. GetStringValue finds values by a
''' dotted path and decodes quoted-printable text and backslash escapes. AddValue, SetValue and
''' RemoveValue edit entries, and Serialise writes CRLF lines, folding long values and
''' quoted-printable encoding line feeds and non-ASCII text.
''' </summary>
Public Class VDataSectionTests

    Private Const Calendar As String =
        "BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf &
        "BEGIN:VTIMEZONE" & vbCrLf & "TZID:America/New_York" & vbCrLf & "END:VTIMEZONE" & vbCrLf &
        "BEGIN:VEVENT" & vbCrLf & "UID:e1" & vbCrLf &
        "DTSTART;TZID=America/New_York:20270110T100000" & vbCrLf &
        "DESCRIPTION:first part" & vbCrLf & "  and second" & vbCrLf &
        "END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf

    <Fact>
    Public Sub VCardRoundTripsThroughLoad()
        Dim sText As String = New VCard("Ada", "Lovelace", "Analytical Engines", "ada@example.net").Serialise()
        Dim vLoaded As New VDataSection("")
        vLoaded.Load(sText)
        ' A section created with "" takes its name from the BEGIN line it loads.
        Assert.Equal("VCARD", vLoaded.Name)
        Assert.Equal("Lovelace;Ada;;;", vLoaded.GetStringValue("N"))
        ' An ORG set from one name still serialises with a trailing empty component.
        Assert.Equal("Analytical Engines;", vLoaded.GetStringValue("ORG"))
        Assert.Equal("ada@example.net", vLoaded.GetStringValue("EMAIL"))
        Assert.Equal("TYPE=PREF,INTERNET", vLoaded.GetValue("EMAIL").Attributes)
    End Sub

    <Fact>
    Public Sub CalendarLoadsWithAttributesAndFoldedLinesAndSerialisesBack()
        Dim vLoaded As New VDataSection("")
        vLoaded.Load(Calendar)
        Dim dtStart As VDataValue = vLoaded.GetValue("VEVENT.DTSTART")
        Assert.Equal("TZID=America/New_York", dtStart.Attributes)
        Assert.Equal("20270110T100000", dtStart.Value)
        Assert.Equal("first part and second", vLoaded.GetStringValue("VEVENT.DESCRIPTION"))
        Assert.Equal("America/New_York", vLoaded.GetStringValue("VTIMEZONE.TZID"))
        ' The text written back is the input with the fold joined into one line.
        Assert.Equal(Calendar.Replace("first part" & vbCrLf & "  and", "first part and"), vLoaded.Serialise())
    End Sub

    <Fact>
    Public Sub GetStringValueDecodesQuotedPrintableAndUnescapes()
        Dim vCard As New VDataSection("")
        ' These lines end in LF only and must still load.
        vCard.Load("BEGIN:VCARD" & vbLf & "NOTE;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8:Caf=C3=A9 au lait" & vbLf &
                   "TITLE:a\nb\, c\\d" & vbLf & "TEL;TYPE=WORK:1" & vbLf & "TEL;TYPE=HOME:2" & vbLf & "END:VCARD" & vbLf)
        ' The quoted-printable bytes are decoded as UTF-8 following CHARSET, so =C3=A9 becomes
        ' "é".
        Assert.Equal("Café au lait", vCard.GetStringValue("NOTE"))
        ' "\n" becomes CRLF, "\," becomes "," and "\\" becomes a single backslash.
        Assert.Equal("a" & vbCrLf & "b, c\d", vCard.GetStringValue("TITLE"))
        Assert.Equal("a\nb\, c\\d", vCard.GetStringValue("TITLE", bDecode:=False))
        ' Attribute matching ignores case, so "home" picks out the TYPE=HOME entry from the two
        ' TEL values.
        Assert.Equal("2", Assert.Single(vCard.GetValuesMatching("TEL", "HOME")).Value.Value)
        Assert.Equal("2", vCard.GetStringValue("TEL", ValueMatchType.AttributeMatch, "home"))
        Assert.Equal(2, vCard.GetValuesMatching("TEL").Count)
        ' AppendToLastValue extends the last value loaded, the home TEL, so "2" becomes "23".
        vCard.AppendToLastValue("3")
        Assert.Equal("23", vCard.GetStringValue("TEL", ValueMatchType.AttributeMatch, "home"))
    End Sub

    <Fact>
    Public Sub SetValueCreatesTheSectionAndReplacesTheValue()
        Dim vCal As New VDataSection("VCALENDAR")
        vCal.SetValue("VEVENT.SUMMARY", "First")
        ' A second SetValue on the same path replaces the value and adds no second VEVENT. The
        ' CRLF is stored escaped as "\n" and decoded again on read.
        vCal.SetValue("VEVENT.SUMMARY", "Line1" & vbCrLf & "Line2")
        Assert.Single(vCal.GetSectionsMatching("VEVENT"))
        Assert.Equal("Line1\nLine2", Assert.Single(vCal.GetSectionsMatching("VEVENT")(0).Value.GetValues()).Value.Value)
        Assert.Equal("Line1" & vbCrLf & "Line2", vCal.GetStringValue("VEVENT.SUMMARY"))
        ' The backslash is stored escaped, so "C:\new" reads back as typed and not as a line
        ' break.
        vCal.SetValue("VEVENT.LOCATION", "C:\new")
        Assert.Equal("C:\new", vCal.GetStringValue("VEVENT.LOCATION"))
        ' A three-level path creates VALARM inside the existing VEVENT.
        vCal.SetValue("VEVENT.VALARM.TRIGGER", "-PT15M")
        Assert.Equal("-PT15M", vCal.GetStringValue("VEVENT.VALARM.TRIGGER"))
        vCal.SetValue("VEVENT.ATTACH", "a", "FMTTYPE=text/plain")
        vCal.SetValue("VEVENT.ATTACH", "b", "FMTTYPE=image/png")
        ' When the attributes differ, SetValue adds a second ATTACH instead of replacing the
        ' first.
        Assert.Equal(2, vCal.GetSectionsMatching("VEVENT")(0).Value.GetValuesMatching("ATTACH").Count)
    End Sub

    <Fact>
    Public Sub RemoveValueByAttributeAndByIndex()
        Dim vCard As New VDataSection("VCARD")
        vCard.AddValue("TEL", "1", "TYPE=WORK")
        vCard.AddValue("TEL", "2", "TYPE=HOME")
        vCard.AddValue("TEL", "3", "TYPE=CELL")
        ' The string argument removes the entry whose attributes match "home", ignoring case.
        vCard.RemoveValue("TEL", "home")
        Assert.Equal({"1", "3"}, vCard.GetValuesMatching("TEL").Select(Function(kv) kv.Value.Value))
        ' Passing True keeps the entry at index 1 but sets its value to Nothing, so the positions
        ' stay "1" and Nothing.
        vCard.RemoveValue("TEL", 1, True)
        Assert.Equal({"1", Nothing}, vCard.GetValuesMatching("TEL").Select(Function(kv) kv.Value.Value))
        ' Without True, the entry at index 0 is removed outright, which leaves the entry whose
        ' value was set to Nothing.
        vCard.RemoveValue("TEL", 0)
        Assert.Null(Assert.Single(vCard.GetValuesMatching("TEL")).Value.Value)
        ' Index 5 is out of range: nothing is removed and no exception is thrown.
        vCard.RemoveValue("TEL", 5)
        Assert.Single(vCard.GetValuesMatching("TEL"))
    End Sub

    <Fact>
    Public Sub TryGetDateValueParsesPresentDates()
        Dim vLoaded As New VDataSection("")
        vLoaded.Load(Calendar)
        Dim vEvent As VDataSection = vLoaded.GetSectionsMatching("VEVENT")(0).Value
        Dim dtStart As DateElements = Nothing
        Assert.True(vEvent.TryGetDateValue("DTSTART", dtStart))
        Assert.Equal(New DateTime(2027, 1, 10, 10, 0, 0), dtStart.value)
        ' A missing property returns False and sets the out argument to Nothing, clearing the
        ' result of the previous call.
        Assert.False(vEvent.TryGetDateValue("DTEND", dtStart))
        Assert.Null(dtStart)
    End Sub

    <Fact>
    Public Sub SerialiseFoldsLongAttachAndEncodesLineFeeds()
        ' The value is 88 characters: 78 'a' followed by 10 'b'.
        Dim sLong As String = New String("a"c, 78) & New String("b"c, 10)
        Dim vEvent As New VDataSection("VEVENT")
        vEvent.AddValue("ATTACH", sLong)
        vEvent.AddValue("ATTACH", "")
        vEvent.AddValue("LOCATION", "")
        vEvent.AddValue("DESCRIPTION", "one" & vbLf & "two")
        vEvent.AddValue("NOTE", "Grüße")
        Dim sText As String = vEvent.Serialise(True)
        ' The fold falls after the 78 'a's, with a tab opening the continuation line. The empty
        ' ATTACH is left out, while the empty LOCATION is written as "LOCATION:". The line feed
        ' becomes "=0A", and ü and ß become their UTF-8 bytes in quoted-printable form.
        Assert.Equal("BEGIN:VEVENT" & vbCrLf &
                     "ATTACH:" & New String("a"c, 78) & vbCrLf & vbTab & New String("b"c, 10) & vbCrLf &
                     "LOCATION:" & vbCrLf &
                     "DESCRIPTION;ENCODING=QUOTED-PRINTABLE:one=0Atwo" & vbCrLf &
                     "NOTE;ENCODING=QUOTED-PRINTABLE:Gr=C3=BC=C3=9Fe" & vbCrLf &
                     "END:VEVENT" & vbCrLf, sText)
        ' False as the second argument leaves out empty values, LOCATION included.
        Assert.DoesNotContain("LOCATION", vEvent.Serialise(True, False))
        Dim vLoaded As New VDataSection("")
        vLoaded.Load(sText)
        ' Loading the text back joins the tab-started continuation and decodes the
        ' quoted-printable values, giving back the original strings.
        Assert.Equal(sLong, vLoaded.GetStringValue("ATTACH"))
        Assert.Equal("one" & vbLf & "two", vLoaded.GetStringValue("DESCRIPTION"))
        Assert.Equal("Grüße", vLoaded.GetStringValue("NOTE"))
    End Sub

End Class
