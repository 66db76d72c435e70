''' <summary>
''' A zone id paired with its bias in minutes.
''' </summary>
<System.CLSCompliant(True)> Public Class TimeBiasInfo
    Public TimeZoneId As String = ""
    Public Bias As Integer = 0
End Class

<System.CLSCompliant(True)> Public Class AppoiontmentBiasInfo
    Public StartTime As New TimeBiasInfo
    Public EndTime As New TimeBiasInfo

    ''' <summary>
    ''' Bias is the number of minutes added to local time to reach UTC, so it is subtracted here:
    ''' 17:00 with bias 300 gives 12:00. A TZOFFSETTO of -0500 has this sign only when read with
    ''' ParseBiasFromOffset(..., False). The input Kind is ignored and the result is always Local.
    ''' </summary>
    Public Shared Function ToLocalTime(ByVal GMTTime As DateTime, ByVal LocalTimeZoneBias As Integer) As DateTime
        Return DateTime.SpecifyKind(GMTTime.AddMinutes(LocalTimeZoneBias * -1), DateTimeKind.Local)
    End Function

    ''' <summary>
    ''' Inverse of ToLocalTime: 12:00 with bias 300 gives 17:00, always marked Utc.
    ''' </summary>
    Public Shared Function ToUniversalTime(ByVal LocalTime As DateTime, ByVal LocalTimeZoneBias As Integer) As DateTime
        Return DateTime.SpecifyKind(LocalTime.AddMinutes(LocalTimeZoneBias), DateTimeKind.Utc)
    End Function

End Class

''' <summary>
''' Splits a date string into its date-time part and its offset, carrying the offset's meaning in
''' value.Kind.
''' </summary>
<System.CLSCompliant(True)> Public Class DateElements

    Public sDateTimePart As String 'The date value time portion (i.e. before any offset or UTC specification)
    Public sOffset As String 'The date time offset for the xyz
    Public value As DateTime 'Computed date object - set needs to be used to setup object members

    'Zone info - not really used internally
    Public TimeZoneBias As Integer
    Public TimeZoneId As String
    Public IsAllDay As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal sDate As String)
        Parse(sDate)
    End Sub

    ''' <summary>
    ''' Uses the same sign rule as AppoiontmentBiasInfo.ToUniversalTime. TimeZoneBias is 0 unless a
    ''' caller sets it, so a Local or Unspecified value changes only its Kind.
    ''' </summary>
    Public Function GetUniversalTime() As DateTime
        If value.Kind <> DateTimeKind.Utc Then
            Return DateTime.SpecifyKind(value.AddMinutes(TimeZoneBias), DateTimeKind.Utc)
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Returns all text after the first "TZID=" with quotes removed, e.g. TZID="Europe/London"
    ''' gives Europe/London. Any parameters after it stay in the result.
    ''' </summary>
    Public Shared Function GetTimeZoneAttribute(ByVal sAttributes As String) As String
        Dim sTZ As String = ""
        If Not String.IsNullOrEmpty(sAttributes) Then
            Dim iPos As Integer = sAttributes.IndexOf("TZID=")
            If iPos >= 0 Then
                sTZ = sAttributes.Substring(iPos + 5).Replace("""", "")
            End If
        End If

        Return sTZ
    End Function


    ''' <summary>
    ''' ParseOffset must run first because it sets value.Kind, which ParseDate keeps. Nothing or
    ''' empty input leaves all fields as they were.
    ''' </summary>
    Public Sub Parse(ByVal sDate As String)
        If Not String.IsNullOrEmpty(sDate) Then
            ParseOffset(sDate)
            ParseDate()
        End If
    End Sub

    Public Sub ParseOffset(ByVal sDate As String)
        'Parses xyz...
        'Where xyz may be of the forms: XXXXXXXX / XXXXXXXXZ / XXXXXXXX+0530 / XXXXXXXX-05:30 / XXXXXXXXEST
        'Parsing defines dateTimePart which containes the portions withou the offset / gmt "z", the offset portion - which is "" if the "z" or gmt is appended
        'and finally it defines a value object which an unparsed date value with kind set to UTC for "Z" or GMT, or for EST+5EDT style offsets to LOCAL (as we need to convert it later otherwise) or
        'unspeified if no offset is defined or it is of the smEST+HHMM or EST-HHMM forms

        If Not String.IsNullOrEmpty(sDate) Then

            If sDate.EndsWith("Z") Then
                ' Replace removes every "Z", not only the trailing one.
                sDateTimePart = sDate.Replace("Z", "")
                sOffset = "Z"

                'Date is a UTC Date - needs handling accordingly upon conversion - becomes converted immediately for display purposes
                value = DateTime.SpecifyKind(value, DateTimeKind.Utc)

            ElseIf sDate.EndsWith("GMT") Then
                sDateTimePart = sDate.Replace("GMT", "")
                sOffset = "Z"

                'Date is a UTC date - needs handling accordingly upon conversion - becomes converted immediately for dispay purposes
                value = DateTime.SpecifyKind(value, DateTimeKind.Utc)
            Else
                ' Only a sign after index 10 counts as an offset, so the hyphens of an extended
                ' date are not mistaken for one. "20110506T120000+0530" splits at index 15 into
                ' "20110506T120000" and "+0530", while "2011-05-06" (last hyphen at index 7) has
                ' no offset.
                Dim iPos As Integer = sDate.LastIndexOfAny(New Char() {"+"c, "-"c})

                If iPos > 0 And iPos > 10 Then
                    sDateTimePart = sDate.Substring(0, iPos)
                    sOffset = sDate.Substring(iPos)

                    'This date is timezone specific - we don't know what the rules are so we must take it as local - it will be treated as Durration from epoch
                    value = DateTime.SpecifyKind(value, DateTimeKind.Local)
                Else
                    sDateTimePart = sDate
                    value = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The format is chosen from the shape. Eight characters is yyyyMMdd. With "-" or ":", 10
    ''' characters is a date, 16 runs to minutes and anything else to seconds. Otherwise it is
    ''' yyyyMMddTHHmmss, read with the Gregorian calendar and ":" whatever the culture. The Kind
    ''' already on value is kept. A failed parse resets value to DateTime.MinValue and returns
    ''' False. A Nothing input throws before the Try.
    ''' </summary>
    Public Shared Function ParseDate(ByVal sDateTimePart As String, ByRef value As DateTime) As Boolean
        Dim tmpResult As Boolean = True
        Dim sFormatString As String = ""
        Dim dtFormatInfo As New Globalization.DateTimeFormatInfo

        If (sDateTimePart.Length = 8) Then
            sFormatString = "yyyyMMdd"
        ElseIf ((sDateTimePart.Contains("-")) Or (sDateTimePart.Contains(":"))) Then
            'Means it may have minutes - calcs wont effect
            If sDateTimePart.Length = 10 Then
                sFormatString = "yyyy-MM-dd"
            ElseIf sDateTimePart.Length = 16 Then
                sFormatString = "yyyy-MM-ddTHH:mm"
            Else
                sFormatString = "yyyy-MM-ddTHH:mm:ss"
            End If
        Else
            sFormatString = "yyyyMMddTHHmmss"
        End If

        Try

            Dim dtKind As DateTimeKind = value.Kind
            value = DateTime.ParseExact(sDateTimePart, sFormatString, dtFormatInfo)
            value = DateTime.SpecifyKind(value, dtKind)
        Catch ex As Exception
            value = Nothing
            tmpResult = False
        End Try

        Return tmpResult
    End Function

    Public Function ParseDate() As Boolean
        Return ParseDate(sDateTimePart, value)
    End Function
End Class

<System.CLSCompliant(True)> Public Class VDataValue

    Public Value As String
    Public Attributes As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal sValue As String)
        Value = sValue
        Attributes = ""
    End Sub

    Public Sub New(ByVal sValue As String, ByVal sAttributes As String)
        Value = sValue
        Attributes = sAttributes
    End Sub

End Class

<System.CLSCompliant(True)> Public Class VCardNameProperty
    Public Property HonorificPrefixes As String
    Public Property GivenName As String
    Public Property FamilyName As String
    Public Property HonorificSuffixes As String
    Public Property AdditionalNames As String

    Public Sub New(ByVal sFamilyName As String, ByVal sGivenName As String, Optional ByVal sAdditionalNames As String = "", Optional ByVal sHonorificPrefixes As String = "", Optional ByVal sHonorificSuffixes As String = "")
        Me.HonorificPrefixes = sHonorificPrefixes
        Me.FamilyName = sFamilyName
        Me.GivenName = sGivenName
        Me.HonorificSuffixes = sHonorificSuffixes
        Me.AdditionalNames = sAdditionalNames
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are positional: family; given; additional; prefixes; suffixes. A shorter list stops
    ''' at the first missing index and leaves later properties unchanged.
    ''' </summary>
    Public Sub Load(ByVal sPropertyValue As String)

        Dim tmpList As List(Of String) = VDataUtility.EscapedSplit(sPropertyValue, ";", "\")

        Try
            Me.FamilyName = tmpList(0)
            Me.GivenName = tmpList(1)
            Me.AdditionalNames = tmpList(2)
            Me.HonorificPrefixes = tmpList(3)
            Me.HonorificSuffixes = tmpList(4)
        Catch ex As Exception
            'Full list not implemented
        End Try

    End Sub
    ''' <summary>
    ''' Always writes all five fields in Load order, escaping ";" inside a field as "\;", so "A;B"
    ''' becomes "A\;B".
    ''' </summary>
    Public Function Serialise() As String
        Return VDataUtility.EscapeDelimitedValue(Me.FamilyName, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.GivenName, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.AdditionalNames, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.HonorificPrefixes, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.HonorificSuffixes, ";", "\;")
    End Function

End Class

''' <summary>
''' ImageType and ImageEncoding are not read by this class. Only the loaded bytes are serialised.
''' </summary>
Public Class VDataInlineImageProperty
    Private Data() As Byte = Nothing
    Public Property ImageType As String = "JPEG"
    Public Property ImageEncoding As String = "BASE64"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The result of Load is discarded. A failed read leaves Data as Nothing, and Serialise then
    ''' returns "".
    ''' </summary>
    Public Sub New(ByVal FileName As String)
        MyBase.New()
        Load(FileName)
    End Sub

    ''' <summary>
    ''' Any read error gives False and leaves Data as it was.
    ''' </summary>
    Public Function Load(ByVal FileName As String) As Boolean
        Try
            Data = IO.File.ReadAllBytes(FileName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Serialise() As String
        If Data IsNot Nothing Then
            Dim b64 As String = System.Convert.ToBase64String(Data, Base64FormattingOptions.InsertLineBreaks)
            ' InsertLineBreaks breaks every 76 characters. The tab after each CRLF turns every
            ' following line into a folded continuation line.
            Return b64.Replace(vbCrLf, vbCrLf & vbTab)
        Else
            Return String.Empty
        End If
    End Function
End Class

Public Class VCardOrgProperty
    Public Property OrganisationalName As String
    Public Property OrganisationUnit As String

    Public Sub New(ByVal sOrganisationalName As String, ByVal sOrganisationUnit As String)
        Me.OrganisationalName = sOrganisationalName
        Me.OrganisationUnit = sOrganisationUnit
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are name; unit. Further parts are ignored, and a missing unit leaves OrganisationUnit
    ''' unchanged.
    ''' </summary>
    Public Sub Load(ByVal sPropertyValue As String)

        Dim tmpList As List(Of String) = VDataUtility.EscapedSplit(sPropertyValue, ";", "\")

        Try
            Me.OrganisationalName = tmpList(0)
            Me.OrganisationUnit = tmpList(1)
        Catch ex As Exception
            'Full list not implemented
        End Try

    End Sub
    Public Function Serialise() As String
        Return VDataUtility.EscapeDelimitedValue(Me.OrganisationalName, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.OrganisationUnit, ";", "\;")
    End Function

End Class

'This is a simplified Address handler. It does not actually implement the full used on varios mobile phones - it just provides a simple structure and does it 95% of the time
Public Class VCardAddressProperty
    Public Property PostOfficeBox As String
    Public Property ExtendedAddress As String
    Public Property StreetAddress As String
    Public Property Locality As String
    Public Property Region As String
    Public Property PostCode As String
    Public Property Country As String

    Public Sub New(ByVal sPostOfficeBox As String, ByVal sExtendedAddress As String, ByVal sStreetAddress As String, ByVal sLocality As String, ByVal sRegion As String, ByVal sPostCode As String, ByVal sCountry As String)
        Me.PostOfficeBox = sPostOfficeBox
        Me.ExtendedAddress = sExtendedAddress
        Me.StreetAddress = sStreetAddress
        Me.Locality = sLocality
        Me.Region = sRegion
        Me.PostCode = sPostCode
        Me.Country = sCountry
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' There are seven positional fields: post office box; extended; street; locality; region; post
    ''' code; country. Reading stops at the first missing one and leaves the rest unchanged.
    ''' </summary>
    Public Sub Load(ByVal sPropertyValue As String)

        Dim tmpList As List(Of String) = VDataUtility.EscapedSplit(sPropertyValue, ";", "\")

        Try
            Me.PostOfficeBox = tmpList(0)
            Me.ExtendedAddress = tmpList(1)
            Me.StreetAddress = tmpList(2)
            Me.Locality = tmpList(3)
            Me.Region = tmpList(4)
            Me.PostCode = tmpList(5)
            Me.Country = tmpList(6)

        Catch ex As Exception
            'Full list not implemented
        End Try

    End Sub

    ''' <summary>
    ''' Writes all seven fields in Load order, so a round trip keeps every field in its position.
    ''' </summary>
    Public Function Serialise() As String
        Return VDataUtility.EscapeDelimitedValue(Me.PostOfficeBox, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.ExtendedAddress, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.StreetAddress, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.Locality, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.Region, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.PostCode, ";", "\;") & ";" & VDataUtility.EscapeDelimitedValue(Me.Country, ";", "\;")
    End Function
End Class
