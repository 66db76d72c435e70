''' <summary>
''' Unit tests for three text helpers: splitting on a delimiter while honouring backslash escapes,
''' parsing "KEY=value" attribute lists, and quoted-printable encoding and decoding of UTF-8 bytes,
''' with an optional flag that also encodes spaces and line breaks.
''' </summary>
Public Class VDataUtilityTests

    <Fact>
    Public Sub EscapedSplitAndEscapeDelimitedValue()
        Assert.Equal({"a;b", "c"}, VDataUtility.EscapedSplit("a\;b;c", ";"))
        ' A trailing backslash with nothing after it is kept as part of the last piece, not
        ' treated as an escape.
        Assert.Equal({"x", "y\"}, VDataUtility.EscapedSplit("x;y\", ";"))
        Assert.Equal("A\;B", VDataUtility.EscapeDelimitedValue("A;B"))
    End Sub

    <Fact>
    Public Sub ParseAttributesUnquotesValues()
        ' The quoted LABEL holds a backslash-escaped quote, and PREF has no "=", so it maps to an
        ' empty string.
        Dim attributes As Dictionary(Of String, String) = VDataUtility.ParseAttributes("TYPE=work;LABEL=""a\""b"";PREF")
        Assert.Equal("work", attributes("TYPE"))
        Assert.Equal("a""b", attributes("LABEL"))
        Assert.Equal("", attributes("PREF"))
        Assert.Empty(VDataUtility.ParseAttributes(Nothing))
    End Sub

    <Fact>
    Public Sub QuotedPrintableRoundTripsUtf8WithLineBreaks()
        Dim sText As String = "Grüße = 100%?" & vbCrLf & "zweite Zeile"
        Dim sEncoded As String = VDataUtility.QuotedPrintable.Encode(Text.Encoding.UTF8.GetBytes(sText), True)
        ' With the flag set, spaces and CR LF are hex-encoded, while "%" passes through unchanged.
        Assert.Equal("Gr=C3=BC=C3=9Fe=20=3D=20100%=3F=0D=0Azweite=20Zeile", sEncoded)
        Assert.Equal(sText, Text.Encoding.UTF8.GetString(VDataUtility.QuotedPrintable.Decode(sEncoded)))
        ' Without the flag, the space and the line break stay literal.
        Assert.Equal("a b" & vbCrLf, VDataUtility.QuotedPrintable.Encode(Text.Encoding.UTF8.GetBytes("a b" & vbCrLf)))
        Assert.Equal("plain", Text.Encoding.UTF8.GetString(VDataUtility.QuotedPrintable.Decode("plain")))
    End Sub

End Class
