' Helpers for delimited text, dates and bytes: they split text on a delimiter while honouring an
' escape character, escape delimiters, parse semicolon-separated name=value attribute lists,
' format dates as compact date or date-time stamps, and encode or decode quoted-printable bytes.
' ParseAttributes relies on EscapedSplit, so a delimiter escaped by EscapeDelimitedValue's
' defaults stays inside one attribute. FormatVDataDate calls RoundDate only for all-day values
' with rounding requested. The enums at the end hold result, poll-state and container-kind codes.
Imports System.Web

Public Module VDataUtility

    ''' <summary>
    ''' Splits on sToken, then joins each part that ends with the escape onto the next, dropping one
    ''' trailing character and putting the token back; "a\;b;c" gives "a\", "b", "c" and then "a;b",
    ''' "c". A final part is never joined, so a trailing escape is kept, and empty input yields one
    ''' empty item.
    ''' </summary>
    Public Function EscapedSplit(ByVal sPropertyValue As String, ByVal sToken As String, Optional ByVal sEscapeToken As String = "\") As List(Of String)
        Dim sParts() As String
        Dim i As Integer
        Dim lstResult As New List(Of String)
        sParts = Split(sPropertyValue, sToken)
        Dim sCurrent As String = ""
        For i = 0 To sParts.Length - 1
            If sParts(i).EndsWith(sEscapeToken) And i + 1 < sParts.Length Then
                sCurrent = sCurrent & Mid(sParts(i), 1, sParts(i).Length - 1) & sToken
            Else
                sCurrent &= sParts(i)
                lstResult.Add(sCurrent)
                sCurrent = ""
            End If
        Next
        Return lstResult
    End Function

    ''' <summary>
    ''' Replaces every delimiter with its escaped form; the defaults match EscapedSplit's ";" and
    ''' "\" so the value survives a later split.
    ''' </summary>
    Public Function EscapeDelimitedValue(ByVal sPropertyValue As String, Optional ByVal sDelimiter As String = ";", Optional ByVal EscapedDelimiter As String = "\;") As String
        Return sPropertyValue.Replace(sDelimiter, EscapedDelimiter)
    End Function

    ''' <summary>
    ''' Splits each item only at its first "=", so values may hold "="; an item with no "=" maps to
    ''' "". For example a=1;b="x\"y";c gives a→1, b→x"y, c→"". A repeated name makes Dictionary.Add
    ''' throw, and null or empty input returns an empty dictionary.
    ''' </summary>
    Public Function ParseAttributes(ByVal sAttributeList As String) As Dictionary(Of String, String)
        Dim dicAttributes As New Dictionary(Of String, String)
        Dim lstAttributes As List(Of String)
        Dim sPair() As String
        Dim sAttribute As String
        If Not String.IsNullOrEmpty(sAttributeList) Then
            lstAttributes = EscapedSplit(sAttributeList, ";", "\")
            For Each sAttribute In lstAttributes
                sPair = sAttribute.Split(New Char() {"="c}, 2)
                If sPair.Length = 1 Then
                    dicAttributes.Add(sPair(0), "")
                ElseIf sPair(1).Length > 1 And sPair(1).StartsWith("""") And sPair(1).EndsWith("""") Then
                    dicAttributes.Add(sPair(0), sPair(1).Substring(1, sPair(1).Length - 2).Replace("\""", """"))
                Else
                    dicAttributes.Add(sPair(0), sPair(1))
                End If
            Next
        End If
        Return dicAttributes
    End Function

    ''' <summary>
    ''' Drops the time; hours 13 to 23 move to the next day, while hours 0 to 12 keep the day
    ''' whatever the minutes, so 12:59 stays. DateSerial carries Day + 1 past the month end, turning
    ''' day 31 of January at 18:00 into 1 February.
    ''' </summary>
    Public Function RoundDate(ByVal dt As Date) As Date
        Dim dtResult As Date
        If dt.Hour <> 0 Then
            If dt.Hour > 12 Then
                dtResult = DateSerial(dt.Year, dt.Month, dt.Day + 1)
            Else
                dtResult = DateSerial(dt.Year, dt.Month, dt.Day)
            End If
        Else
            dtResult = DateSerial(dt.Year, dt.Month, dt.Day)
        End If
        Return dtResult
    End Function

    ''' <summary>
    ''' lOffset is in minutes and is added before formatting, so -60 moves the time back one hour.
    ''' The "T" in the pattern is copied literally, and "Z" is appended only when no offset was
    ''' applied and the value's Kind is Utc.
    ''' </summary>
    Public Function FormatVDataDate(ByVal dt As Date, Optional ByVal bIsAllDay As Boolean = False, Optional ByVal lOffset As Long = 0, Optional ByVal bRoundDate As Boolean = False) As String
        Dim sResult As String
        If lOffset <> 0 Then
            Dim tsOffset As New TimeSpan(0, CInt(lOffset), 0)
            dt = dt.Add(tsOffset)
        End If
        If bIsAllDay Then
            If bRoundDate Then
                dt = RoundDate(dt)
            End If
            sResult = dt.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        Else
            sResult = dt.ToString("yyyyMMddTHHmmss", Globalization.CultureInfo.InvariantCulture)
            If lOffset = 0 AndAlso dt.Kind = DateTimeKind.Utc Then
                sResult &= "Z"
            End If
        End If
        Return sResult
    End Function

    Public Class QuotedPrintable

        ''' <summary>
        ''' Bytes 0 to 32 and 127 to 255 become "=" plus two upper-case hex digits (10 → "=0A", 200
        ''' → "=C8"); the rest are written as their character.
        ''' </summary>
        Private Shared Sub AppendEncodedChar(ByVal sbTarget As System.Text.StringBuilder, ByVal bSourceByte As Byte)
            If bSourceByte <= 32 Or bSourceByte > 126 Then
                Dim sHex As String = Hex(bSourceByte)
                If Len(sHex) = 1 Then
                    sHex = "0" & sHex
                End If
                sbTarget.Append("=" & sHex)
            Else
                sbTarget.Append(Chr(bSourceByte))
            End If
        End Sub

        ''' <summary>
        ''' "=" (61) and "?" (63) are always escaped as =3D and =3F. Space, tab, LF and CR stay
        ''' literal unless EncodeCRLF is set. No soft line breaks are inserted, so output line
        ''' length is not limited.
        ''' </summary>
        Public Shared Function Encode(ByVal arrQPData() As Byte, Optional ByVal EncodeCRLF As Boolean = False) As String
            Dim sHex As String
            Dim i As Long
            Dim sbResult As New System.Text.StringBuilder
            Dim iLength As Integer = arrQPData.Length
            For i = 0 To iLength - 1
                Select Case arrQPData(i)
                    Case 61, 63
                        sHex = Hex(arrQPData(i))
                        If Len(sHex) = 1 Then
                            sHex = "0" & sHex
                        End If
                        sbResult.Append("=" & sHex)
                    Case 32, 9, 10, 13
                        If Not EncodeCRLF Then
                            sbResult.Append(Chr(arrQPData(i)))
                        Else
                            AppendEncodedChar(sbResult, arrQPData(i))
                        End If
                    Case Else
                        AppendEncodedChar(sbResult, arrQPData(i))
                End Select
            Next
            Return sbResult.ToString()
        End Function

        ''' <summary>
        ''' Strips one trailing "=", removes "=" + CRLF soft breaks, then turns each valid =XX into
        ''' one byte, with =00 becoming 32. Text between escapes is UTF-8 encoded and the text after
        ''' the last escape is copied one character at a time through Asc. An "=" not followed by
        ''' two hex digits stays as literal text, because iStart does not advance past it.
        ''' </summary>
        Public Shared Function Decode(ByVal sSource As String) As Byte()
            Dim iLength As Integer
            Dim lOutPos As Long, j As Long, lPos As Long
            Dim sHex As String
            Dim bValue As Byte
            Dim arrChunk() As Byte = Nothing, arrResult() As Byte = Nothing
            iLength = sSource.Length
            If iLength > 0 Then
                If sSource.EndsWith("=") Then
                    sSource = sSource.Substring(0, iLength - 1)
                End If
                sSource = sSource.Replace("=" & vbCrLf, "")
                sSource = sSource.Replace("=20" & vbCrLf, " " & vbCrLf)
                iLength = sSource.Length
                ReDim Preserve arrChunk(iLength)
                ReDim Preserve arrResult(iLength)
                Dim iStart As Integer = 1
                ' lPos is the 1-based position of "=", so Substring(lPos, 2) reads the two
                ' characters after it, and iStart is the 1-based start of pending literal text.
                lPos = sSource.IndexOf("=", 0) + 1
                If lPos > 0 Then
                    Do While lPos > 0
                        Try
                            sHex = sSource.Substring(CInt(lPos), 2)
                            If IsNumeric("&H" & sHex) Then
                                If CLng("&H" & sHex) >= 160 Then
                                    bValue = CByte("&H" & sHex)
                                Else
                                    Select Case CLng("&H" & sHex)
                                        Case 0
                                            bValue = 32
                                        Case Else
                                            bValue = CByte("&H" & sHex)
                                    End Select
                                End If
                                If lPos - iStart > 0 Then
                                    arrChunk = System.Text.Encoding.UTF8.GetBytes(sSource.Substring(iStart - 1, CInt(lPos - iStart)))
                                Else
                                    arrChunk = New Byte() {}
                                End If
                                ' Grows the buffer so the chunk and the decoded byte fit, with a
                                ' few spare slots.
                                If UBound(arrResult) < lOutPos + UBound(arrChunk) + 6 Then
                                    ReDim Preserve arrResult(UBound(arrResult) + UBound(arrChunk) + 6)
                                End If
                                For j = 0 To UBound(arrChunk)
                                    arrResult(lOutPos) = arrChunk(j)
                                    lOutPos = lOutPos + 1
                                Next
                                arrResult(lOutPos) = bValue
                                lOutPos = lOutPos + 1
                                ' Skips the "=" and its two hex digits, so literal text resumes
                                ' three characters on.
                                iStart = CInt(lPos + 3)
                            End If
                            ' Passing the 1-based lPos as a 0-based start index begins the search
                            ' just past the current "=". A Substring beyond the end throws and
                            ' ends the loop through the Catch.
                            lPos = sSource.IndexOf("=", CInt(lPos)) + 1
                        Catch ex As Exception
                            Exit Do
                        End Try
                    Loop
                    ' Copies the literal text left after the last escape, one 1-based character at
                    ' a time.
                    lPos = iStart
                    If lPos <= sSource.Length Then
                        If UBound(arrResult) < lOutPos + (sSource.Length - lPos) Then
                            ReDim Preserve arrResult(CInt(UBound(arrResult) + (sSource.Length - lPos) + 1))
                        End If
                        For j = lPos To sSource.Length
                            arrResult(lOutPos) = CByte(Asc(sSource.Substring(CInt(j - 1), 1)))
                            lOutPos = lOutPos + 1
                        Next
                    End If
                    ' Turns the written count into the upper bound that ReDim Preserve expects.
                    If lOutPos >= 1 Then
                        lOutPos = lOutPos - 1
                    End If
                    ReDim Preserve arrResult(CInt(lOutPos))
                    Return arrResult
                End If
                ' Reached only when no "=" remains; each character becomes one byte through Asc.
                For j = 1 To Len(sSource)
                    arrResult(j - 1) = CByte(Asc(Mid(sSource, CInt(j), 1)))
                Next
                If iLength > 0 Then
                    ReDim Preserve arrResult(iLength - 1)
                End If
                Return arrResult
            End If
            ' Empty input returns an empty array.
            Return New Byte() {}
        End Function
    End Class

End Module

Public Enum DAVResult
    Failure = 0
    Success = 1
End Enum

Public Enum DAVPollState
    Expired = 0
    Changed = 1
End Enum

''' <summary>
''' The values are explicit, so a stored or sent integer keeps its meaning even if members are
''' reordered.
''' </summary>
Public Enum DAVContainerType
    Undefined = 0
    Contacts = 1
    Calendar = 2
    Tasks = 3
    Directory = 4
    Folder = 5
End Enum
