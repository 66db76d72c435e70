Imports System
Imports System.Text

''' <summary>
''' A named node holding labelled values and child sections. Labels may repeat, and Serialise writes
''' values in list order and then sections in list order.
''' </summary>
<CLSCompliant(True)> _
Public Class VDataSection

    Public Name As String
    ''' <summary>
    ''' This is a list of pairs rather than a dictionary, so repeated labels such as several ATTACH
    ''' values can coexist and their order is kept.
    ''' </summary>
    Private Values As New List(Of KeyValuePair(Of String, VDataValue))
    Private Sections As New List(Of KeyValuePair(Of String, VDataSection))

    Public Sub New(ByVal sLabel As String)
        Name = sLabel
    End Sub

#Region " Section Management "

    ''' <summary>
    ''' Add a section with the given value label
    ''' </summary>
    ''' <remarks>Adds at the end of the list, so will not preserve order. This meethod not suitable for VJournal object.</remarks>
    Public Function AddSection(ByVal sLabel As String, Optional ByVal Index As Integer = -1) As VDataSection
        Dim vSection As New VDataSection(sLabel)
        ' A non-negative Index must not exceed the current count. A negative Index appends.
        If Index >= 0 Then
            Sections.Insert(Index, New KeyValuePair(Of String, VDataSection)(sLabel, vSection))
        Else
            Sections.Add(New KeyValuePair(Of String, VDataSection)(sLabel, vSection))
        End If
        Return vSection
    End Function

    ''' <summary>
    ''' Remove the given section
    ''' </summary>
    ''' <param name="sKey">The text label</param>
    ''' <param name="vdVal">The section object</param>
    ''' <returns>TRUE if successful, FALSE if not found</returns>
    Public Function RemoveSection(ByVal sKey As String, ByVal vdVal As VDataSection) As Boolean
        ' Pairs compare by label and by section reference, and only the first equal pair is
        ' removed.
        Return RemoveSection(New KeyValuePair(Of String, VDataSection)(sKey, vdVal))
    End Function

    ''' <summary>
    ''' Remove the given section
    ''' </summary>
    ''' <param name="kpv">The section key/value pair</param>
    ''' <returns>TRUE if successful, FALSE if not found</returns>
    Public Function RemoveSection(ByVal kpv As KeyValuePair(Of String, VDataSection)) As Boolean
        Return Sections.Remove(kpv)
    End Function

#End Region

#Region " Value Management "

    ''' <summary>
    ''' Add a value with the given value label
    ''' </summary>
    ''' <remarks>Adds at the end of the list, so will not preserve order.</remarks>
    Public Sub AddValue(ByVal sLabel As String, ByVal vdValue As VDataValue)
        Values.Add(New KeyValuePair(Of String, VDataValue)(sLabel, vdValue))
    End Sub

    Public Function GetSections() As List(Of KeyValuePair(Of String, VDataSection))
        ' This returns the live list, so changes made by the caller change this section.
        Return Sections
    End Function

    Public Function GetSectionsMatching(ByVal sLabelCriteria As String) As List(Of KeyValuePair(Of String, VDataSection))

        Dim rtnArray As New List(Of KeyValuePair(Of String, VDataSection))()
        For Each kv As KeyValuePair(Of String, VDataSection) In Sections

            ' The match is a case-sensitive substring test, and an empty criterion matches every
            ' section.
            If kv.Key.Contains(sLabelCriteria) Then
                rtnArray.Add(kv)
            End If

        Next

        Return rtnArray

    End Function

    Public Function GetValues() As List(Of KeyValuePair(Of String, VDataValue))
        Return Values
    End Function

    ''' <summary>
    ''' Get a list of values matching optional criteria
    ''' </summary>
    ''' <param name="sLabelCriteria">The label or parti of a label to search for</param>
    ''' <param name="sAttributeCriteria">The attribute or part of an attribute to search for</param>
    Public Function GetValuesMatching(ByVal sLabelCriteria As String, Optional ByVal sAttributeCriteria As String = Nothing) As List(Of KeyValuePair(Of String, VDataValue))

        Dim rtnArray As New List(Of KeyValuePair(Of String, VDataValue))()
        Dim bMatch As Boolean
        For Each kv As KeyValuePair(Of String, VDataValue) In Values

            bMatch = True
            ' A null or empty criterion switches that filter off. Both filters are case-sensitive
            ' substring tests.
            If Not String.IsNullOrEmpty(sLabelCriteria) AndAlso Not kv.Key.Contains(sLabelCriteria) Then bMatch = False

            If bMatch Then

                If Not String.IsNullOrEmpty(sAttributeCriteria) AndAlso Not kv.Value.Attributes.Contains(sAttributeCriteria) Then bMatch = False

            End If

            If bMatch Then rtnArray.Add(kv)

        Next

        Return rtnArray

    End Function

    ''' <summary>
    ''' Add a value with the given value label and optional attributes
    ''' </summary>
    ''' <param name="sLabelAndAttributes">The value label - if the attributes are provided inline then add them here (semi-colon delimited. E.g. DATE:TYPE=CREATED)</param>
    ''' <remarks>Adds at the end of the list, so will not preserve order.</remarks>
    Public Sub AddValue(ByVal sLabelAndAttributes As String, ByVal sValue As String)

        ' This splits at the first semicolon only, so "X-FOO;TYPE=A;B=C" gives the label "X-FOO"
        ' and the attributes "TYPE=A;B=C".
        Dim arrSplit() As String = sLabelAndAttributes.Split(";", 2, StringSplitOptions.RemoveEmptyEntries)
        If arrSplit.Length <= 1 Then
            Values.Add(New KeyValuePair(Of String, VDataValue)(sLabelAndAttributes, New VDataValue(sValue)))
        Else
            Values.Add(New KeyValuePair(Of String, VDataValue)(arrSplit(0), New VDataValue(sValue, arrSplit(1))))
        End If

    End Sub

    Public Sub AddValue(ByVal sLabel As String, ByVal NameValue As VCardNameProperty, Optional ByVal sAttributes As String = "")
        AddValue(sLabel, New VDataValue(NameValue.Serialise(), sAttributes))
    End Sub

    ''' <summary>
    ''' Add a value with the given value label
    ''' </summary>
    ''' <remarks>Adds at the end of the list, so will not preserve order.</remarks>
    Public Sub AddValue(ByVal sLabel As String, ByVal sValue As String, ByVal sAttributes As String)
        AddValue(sLabel, New VDataValue(sValue, sAttributes))
    End Sub

    ''' <summary>
    ''' Append text to the last value
    ''' </summary>
    ''' <param name="sData">The text content to append. No encoding search is performed. No CR-LF is added.</param>
    ''' <remarks>Only used in loading a VDATA text stream, where the last value could span multiple lines. When the value consumes all lines that start with a white-space character</remarks>
    Public Sub AppendToLastValue(ByVal sData As String)

        ' At least one value must exist, otherwise the index is out of range.
        Dim kv As KeyValuePair(Of String, VDataValue) = Values(Values.Count - 1)
        Values.Remove(Values(Values.Count - 1))
        Dim kv2 As New KeyValuePair(Of String, VDataValue)(kv.Key, New VDataValue(kv.Value.Value & sData, kv.Value.Attributes))
        Values.Add(kv2)

    End Sub

    Public Sub RemoveValue(ByVal sLabel As String, ByVal Index As Integer, Optional ByVal bSetAsBlank As Boolean = False)

        Dim arrValues As List(Of KeyValuePair(Of String, VDataValue)) = GetValuesMatching(sLabel)
        ' Index counts only the values whose label contains sLabel. An Index at or beyond that
        ' count changes nothing.
        If arrValues.Count > Index Then

            If bSetAsBlank Then
                ' The pair holds a reference to the stored object, so this clears the text in
                ' place and keeps the entry's position.
                arrValues(Index).Value.Value = Nothing
            Else
                Values.Remove(arrValues(Index))
            End If

        End If

    End Sub

    Public Sub RemoveValue(ByVal sLabel As String, ByVal sAttributeStringMatch As String)

        ' Attributes are upper-cased on both sides, so the attribute match ignores case. The label
        ' must match exactly.
        If Not String.IsNullOrEmpty(sAttributeStringMatch) Then sAttributeStringMatch = sAttributeStringMatch.ToUpper()

        ' An empty attribute match removes every value with this label.
        Values.RemoveAll(Function(item As KeyValuePair(Of String, VDataValue)) (item.Key.Equals(sLabel)) And (String.IsNullOrEmpty(sAttributeStringMatch) OrElse ((item.Value.Attributes IsNot Nothing) AndAlso (item.Value.Attributes.ToUpper().Contains(sAttributeStringMatch)))))

    End Sub

    ''' <summary>
    ''' Remove values that match the given criteria
    ''' </summary>
    ''' <param name="match">Predicate(Of KeyValuePair(Of String, VDataValue))</param>
    Public Sub RemoveValues(ByVal match As Predicate(Of KeyValuePair(Of String, VDataValue)))
        Values.RemoveAll(match)
    End Sub


    ''' <summary>
    ''' Replaces "\" by "\\" and CR-LF by \n
    ''' </summary>
    Public Overloads Shared Function EscapeVDataValue(ByVal sVal As String) As String

        If sVal Is Nothing Then Return sVal

        ' Backslashes are doubled first, so the backslash introduced by "\n" is not doubled. "a\b"
        ' CR-LF "c" becomes "a\\b\nc". A lone LF or CR is left as it is.
        Return sVal.Replace("\", "\\").Replace(vbCrLf, "\n")

    End Function


    ''' <summary>
    ''' Set the value, given the label (qualified as label.subLabel.property)
    ''' </summary>
    ''' <param name="sLabelQualifier">The path to the value as "label.subLabel.subLabel.property". If the label is not encountered, then it will be added.</param>
    ''' <param name="sValue">The value to have.</param>
    ''' <param name="sAttributes">The attributes of the value.</param>
    Public Sub SetValue(ByVal sLabelQualifier As String, ByVal sValue As String, Optional ByVal sAttributes As String = "", Optional ByVal bEscapeLineFeeds As Boolean = True, Optional ByVal bMatchAttributes As Boolean = True)

        ' Every element except the last names a section, and the last names the value. The first
        ' child with an exactly equal name is followed, and a missing one is appended.
        Dim arrLabels As String() = Split(sLabelQualifier, ".")
        Dim vdSection As VDataSection = Me
        For i As Integer = 0 To arrLabels.Length - 2

            Dim idx As Integer = i
            Dim vdSectionList As List(Of KeyValuePair(Of String, VDataSection)) = vdSection.Sections.FindAll(Function(item As KeyValuePair(Of String, VDataSection)) (item.Key.Equals(arrLabels(idx))))
            If vdSectionList.Count > 0 Then
                vdSection = vdSectionList(0).Value
            Else
                vdSection = vdSection.AddSection(arrLabels(i))
            End If

        Next

        ' When True, only values whose attributes contain sAttributes (ignoring case) are removed,
        ' and an empty sAttributes still removes them all. When False, every value with this label
        ' is removed whatever its attributes.
        If bMatchAttributes Then
            'When adding an ATTACH, we can have multiple ATTACH values, so need to be able to specify attributes as a match filter.
            'But attributes are also used to deciide the correct value
            vdSection.RemoveValue(arrLabels(arrLabels.GetUpperBound(0)), sAttributes)
        Else
            vdSection.RemoveValue(arrLabels(arrLabels.GetUpperBound(0)), "")
        End If

        'Escape line-feeds
        If bEscapeLineFeeds Then sValue = EscapeVDataValue(sValue)

        ' The stored text is the escaped form when bEscapeLineFeeds is set.
        vdSection.AddValue(arrLabels(arrLabels.GetUpperBound(0)), sValue, sAttributes)

    End Sub

    Public Sub SetValue(ByVal sLabelQualifier As String, ByVal vdValue As VDataValue, Optional ByVal vMatchType As ValueMatchType = ValueMatchType.LabelOnly)

        Dim arrLabels As String() = Split(sLabelQualifier, ".")
        Dim vdSection As VDataSection = Me
        For i As Integer = 0 To arrLabels.Length - 2

            Dim idx As Integer = i
            Dim vdSectionList As List(Of KeyValuePair(Of String, VDataSection)) = vdSection.Sections.FindAll(Function(item As KeyValuePair(Of String, VDataSection)) (item.Key.Equals(arrLabels(idx))))
            If vdSectionList.Count > 0 Then
                vdSection = vdSectionList(0).Value
            Else
                vdSection = vdSection.AddSection(arrLabels(i))
            End If

        Next

        ' With a match type other than LabelOnly, only the old values whose attributes contain
        ' these attributes are replaced.
        If vMatchType = ValueMatchType.LabelOnly Then
            'Always match by label only when removing the old value
            vdSection.RemoveValue(arrLabels(arrLabels.GetUpperBound(0)), "")
        Else
            vdSection.RemoveValue(arrLabels(arrLabels.GetUpperBound(0)), vdValue.Attributes)
        End If
        vdSection.AddValue(arrLabels(arrLabels.GetUpperBound(0)), vdValue)

    End Sub

    Public Function GetValue(ByVal sLabel As String, Optional ByVal vMatchType As ValueMatchType = ValueMatchType.LabelOnly, Optional ByVal sAttributeStringMatch As String = Nothing) As VDataValue

        Dim vdValue As VDataValue = Nothing

        ' Attributes are upper-cased before Contains below, so the criterion must be upper-cased
        ' too.
        If vMatchType = ValueMatchType.AttributeMatch AndAlso Not String.IsNullOrEmpty(sAttributeStringMatch) Then sAttributeStringMatch = sAttributeStringMatch.ToUpper()

        Dim arrLabels As String() = Split(sLabel, ".")

        ' Each path element but the last selects a section inside the one before. The value is
        ' then looked up in the last of them by the last element.
        If arrLabels.Length > 1 Then

            Dim vdSection As VDataSection = Me
            For i As Integer = 0 To arrLabels.Length - 2

                Dim idx As Integer = i
                Dim vdSectionList As List(Of KeyValuePair(Of String, VDataSection)) = vdSection.Sections.FindAll(Function(item As KeyValuePair(Of String, VDataSection)) (item.Key.Equals(arrLabels(idx))))

                If vdSectionList.Count <= 0 Then
                    Exit For 'section not found
                ElseIf i < arrLabels.Length - 2 Then
                    vdSection = vdSectionList(0).Value
                Else
                    Try
                        ' When nothing matches, Find returns a default pair whose Value is
                        ' Nothing. An exception raised during the search is also treated as not
                        ' found.
                        Dim kpItem As KeyValuePair(Of String, VDataValue) = vdSectionList(0).Value.Values.Find(Function(item As KeyValuePair(Of String, VDataValue)) (item.Key.Equals(arrLabels(arrLabels.GetUpperBound(0)))) AndAlso ((vMatchType = ValueMatchType.LabelOnly) OrElse ((vMatchType = ValueMatchType.AttributeMatch) AndAlso (item.Value.Attributes.ToUpper().Contains(sAttributeStringMatch)))))
                        vdValue = kpItem.Value 'value found in sub section
                    Catch ex As Exception
                        'not found
                    End Try
                    Exit For
                End If

            Next

        Else
            'search values at present level
            Dim kpItem As KeyValuePair(Of String, VDataValue) = Me.Values.Find(Function(item As KeyValuePair(Of String, VDataValue)) (item.Key.Equals(sLabel)) AndAlso ((vMatchType = ValueMatchType.LabelOnly) OrElse ((vMatchType = ValueMatchType.AttributeMatch) AndAlso (item.Value.Attributes.ToUpper().Contains(sAttributeStringMatch)))))
            ' With no match, the result is Nothing.
            vdValue = kpItem.Value
        End If

        Return vdValue

    End Function

    ''' <summary>
    ''' Replaces "\n" by CR-LF, "\," by "," and "\\" by "\"
    ''' </summary>
    Public Overloads Shared Function UnEscapeVDataValue(ByVal sVal As String) As String
        ' One pass, so an escaped backslash is not read again: "x\ny\,z" becomes "x" CR-LF "y,z",
        ' and "c:\\new" becomes "c:\new".
        If sVal Is Nothing Then Return sVal
        Return RegularExpressions.Regex.Replace(sVal, "\\([\\,n])", Function(m) If(m.Groups(1).Value = "n", vbCrLf, m.Groups(1).Value))
    End Function

    Public Function GetStringValue(ByVal sLabel As String, Optional ByVal vMatchType As ValueMatchType = ValueMatchType.LabelOnly, Optional ByVal sAttributeStringMatch As String = Nothing, Optional ByVal bDecode As Boolean = True) As String

        Dim vdVal As VDataValue = GetValue(sLabel, vMatchType, sAttributeStringMatch)
        Dim sValue As String = ""
        If vdVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(vdVal.Value) Then

            ' The attribute test ignores case. Decoded bytes are read as UTF-8, and an empty
            ' decode gives "".
            If bDecode AndAlso (vdVal.Attributes IsNot Nothing) AndAlso (vdVal.Attributes.ToLowerInvariant().Contains("quoted-printable")) Then

                Dim arrB As Byte() = VDataUtility.QuotedPrintable.Decode(vdVal.Value)
                If arrB.Length > 0 Then sValue = System.Text.Encoding.UTF8.GetString(arrB)

            Else
                sValue = vdVal.Value
            End If

        End If

        ' This also runs after quoted-printable decoding. A missing value yields "", never
        ' Nothing.
        If bDecode Then sValue = UnEscapeVDataValue(sValue)

        Return sValue


    End Function

    Public Function TryGetDateValue(ByVal sLabel As String, ByRef dateElements As DateElements, Optional ByVal vMatchType As ValueMatchType = ValueMatchType.LabelOnly, Optional ByVal sAttributeStringMatch As String = Nothing) As Boolean

        dateElements = Nothing
        Dim bRtn As Boolean = False

        Dim vdVal As VDataValue = GetValue(sLabel, vMatchType, sAttributeStringMatch)
        ' True only means that a non-empty value was handed to Parse. The outcome of Parse is not
        ' reported.
        If vdVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(vdVal.Value) Then
            dateElements = New DateElements()
            dateElements.Parse(vdVal.Value)
            bRtn = True
        End If

        Return bRtn

    End Function

#End Region

    Public Function StringContainsExtendedCharacters(ByVal sInput As String) As Boolean

        Dim bRtn As Boolean = False
        For i As Integer = 1 To Len(sInput)

            ' This flags codes below 32 or above 128, except tab, LF and CR. Mid is 1-based, hence
            ' the loop from 1. An empty input returns False.
            If (AscW(Mid(sInput, i, 1)) > 128 Or AscW(Mid(sInput, i, 1)) < 32) And AscW(Mid(sInput, i, 1)) <> 10 And AscW(Mid(sInput, i, 1)) <> 13 And AscW(Mid(sInput, i, 1)) <> 9 Then
                bRtn = True
                Exit For
            End If

        Next
        Return bRtn

    End Function

#Region " Serialise / Un-serialise "

    ''' <summary>
    ''' nWrapAtPos must be greater than zero, otherwise n never advances. With 200 characters at 78
    ''' the pieces are 78, 78 and 44. An empty input gives an empty list.
    ''' </summary>
    Public Function SplitStringAt(ByVal sValue As String, Optional ByVal nWrapAtPos As Integer = 78) As List(Of String)

        Dim rtn As New List(Of String)()

        Dim n As Integer = 0
        While n < sValue.Length
            If n + nWrapAtPos < sValue.Length Then
                rtn.Add(sValue.Substring(n, nWrapAtPos))
            Else
                rtn.Add(sValue.Substring(n))
            End If
            n += nWrapAtPos
        End While

        Return rtn

    End Function

    Public Function FoldString(ByVal sValue As String, Optional ByVal nWrapAtPos As Integer = 78) As String

        Dim sb As New StringBuilder()
        Dim arrStrings As List(Of String) = SplitStringAt(sValue, nWrapAtPos)
        For Each sSplit As String In arrStrings
            ' Each continuation starts with CR-LF and a tab, which LoadSection treats as a
            ' continuation line and strips. The width counts value characters only, not the label
            ' written before them.
            If sb.Length > 0 Then sb.Append(vbCrLf & vbTab)
            sb.Append(sSplit)
        Next
        Return sb.ToString()

    End Function

    Public Function Serialise(Optional ByVal bEncodeFor8Bit As Boolean = False, Optional ByVal bWriteEmptyValues As Boolean = True) As String

        Dim sVData As String = ""
        sVData &= "BEGIN:" & Name & vbCrLf
        For Each kv As KeyValuePair(Of String, VDataValue) In Values

            ' Entries with an empty label are skipped. LoadSection creates such entries for lines
            ' that have neither ";" nor ":".
            If Not String.IsNullOrEmpty(kv.Key) Then
                Dim bEmpty As Boolean = String.IsNullOrEmpty(kv.Value.Value)

                If bWriteEmptyValues OrElse (Not bEmpty) Then

                    Dim bIsAttach As Boolean = (kv.Key = "ATTACH") 'Don't write an empty attachment

                    ' ATTACH values with empty text are never written.
                    If Not (bIsAttach And bEmpty) Then

                        sVData &= kv.Key
                        If Not String.IsNullOrEmpty(kv.Value.Attributes) Then sVData &= ";" & kv.Value.Attributes
                        ' The existing attributes come first, then the encoding attribute, then
                        ' the UTF-8 bytes as quoted-printable.
                        If bEncodeFor8Bit AndAlso StringContainsExtendedCharacters(kv.Value.Value) Then
                            sVData &= ";ENCODING=QUOTED-PRINTABLE"
                            sVData &= ":" & VDataUtility.QuotedPrintable.Encode(System.Text.Encoding.UTF8.GetBytes(kv.Value.Value), True) & vbCrLf
                        ElseIf Not bEmpty AndAlso kv.Value.Value.Contains(vbLf) Then
                            If String.IsNullOrEmpty(kv.Value.Attributes) OrElse Not kv.Value.Attributes.ToUpperInvariant.Contains("ENCODING=") Then
                                sVData &= ";ENCODING=QUOTED-PRINTABLE"
                                sVData &= ":" & VDataUtility.QuotedPrintable.Encode(System.Text.Encoding.UTF8.GetBytes(kv.Value.Value), True) & vbCrLf
                            Else
                                sVData &= ":" & kv.Value.Value & vbCrLf
                            End If
                        ElseIf bIsAttach Then
                            ' Only ATTACH values are folded.
                            sVData &= ":" & FoldString(kv.Value.Value) & vbCrLf
                        Else
                            sVData &= ":" & kv.Value.Value & vbCrLf
                        End If

                    End If

                End If

            End If

        Next

        ' Child sections always follow all of this section's values, whatever order they had when
        ' loaded.
        For Each kv As KeyValuePair(Of String, VDataSection) In Sections
            sVData &= kv.Value.Serialise(bEncodeFor8Bit, bWriteEmptyValues)
        Next

        sVData &= "END:" & Name & vbCrLf

        Return sVData

    End Function

    ''' <summary>
    ''' CurrentIndex is ByRef, so the caller resumes where the nested call stopped. PositionIndex
    ''' applies only to sections added at this level, because the recursive calls append.
    ''' </summary>
    Public Shared Sub LoadSection(ByRef CurrentSection As VDataSection, ByRef arrLines As String(), ByRef CurrentIndex As Integer, Optional ByVal PositionIndex As Integer = -1)

        Dim Context As New ValueParseContext()
        Dim dv As VDataValue = Nothing

        ' The last element is skipped, since text ending in CR-LF splits into a trailing empty
        ' element.
        While CurrentIndex < arrLines.Length - 1

            Dim bParse As Boolean = True
            ' A line starting with a space or tab continues the previous line. One character is
            ' stripped and the rest is appended to the context buffer.
            While arrLines(CurrentIndex).StartsWith(" ") Or arrLines(CurrentIndex).StartsWith(vbTab)
                Context.Append(arrLines(CurrentIndex).Substring(1))
                CurrentIndex += 1
                bParse = False
            End While
            ' This must run before Reset, because the context still holds the previous line's
            ' buffer and attribute flag. dv is the object already stored in Values, so the stored
            ' entry is updated.
            If Not bParse AndAlso (dv IsNot Nothing) Then VDataSection.ValueParseContext.UpdateVDataValue(dv, Context)

            If CurrentIndex < arrLines.Length - 1 Then

                Context.Reset()
                If String.IsNullOrEmpty(Context.Label) Then Context.AppendLine(arrLines(CurrentIndex))

                If Context.Label = "BEGIN" Then
                    ' For a BEGIN line the buffer holds the text after the colon, which is the
                    ' section name.
                    Dim newSection As VDataSection = CurrentSection.AddSection(Context.GetAttributeAndValueBuffer(), PositionIndex)
                    dv = Nothing
                    CurrentIndex += 1
                    ' The recursive call returns with CurrentIndex on its END line, and the
                    ' increment below steps past it.
                    LoadSection(newSection, arrLines, CurrentIndex)
                    Context.Reset()
                ElseIf Context.Label = "END" Then
                    'end of section found
                    dv = Nothing
                    ' CurrentIndex stays on the END line so that the caller's increment moves past
                    ' it.
                    Exit While
                Else

                    dv = Context.GetValue()
                    If dv IsNot Nothing Then CurrentSection.Values.Add(New KeyValuePair(Of String, VDataValue)(Context.Label, dv))

                End If

            End If

            CurrentIndex += 1

        End While

    End Sub

    Public Sub Load(ByVal sData As String)

        ' Removing every CR and then turning LF into CR-LF makes CR-LF and bare-LF input split
        ' alike: "A" CR-LF "B" LF "C" gives lines A, B, C.
        sData = sData.Replace(vbCr, "")
        sData = sData.Replace(vbLf, vbCrLf)

        Dim arrData As String() = sData.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim CurrentIndex As Integer
        For CurrentIndex = 0 To arrData.Length - 1

            ' This splits at the first colon only, so the value part keeps its own colons.
            Dim arrLine As String() = arrData(CurrentIndex).Split(New String() {":"}, 2, StringSplitOptions.None)
            If arrLine(0) = "BEGIN" Then
                'we are on the first line - expect this to be "BEGIN:VCALENDAR" or "BEGIN:VTIMEZONE" - after loading the current index will be the END:<name> line
                Name = arrLine(1)
                ' LoadSection starts at the first line inside the block. A later top-level BEGIN
                ' overwrites Name and loads into this same object.
                CurrentIndex += 1

                Dim vdSection As VDataSection = Me
                LoadSection(vdSection, arrData, CurrentIndex, -1)

            ElseIf Not String.IsNullOrEmpty(arrLine(0)) Then
                Continue For 'non-VDATA document start
            End If

        Next

    End Sub

#End Region

    ''' <summary>
    ''' Holds one logical line while parsing: the label, the text after the first ";" or ":", and
    ''' whether that delimiter was ";".
    ''' </summary>
    Public Class ValueParseContext

        Public Label As String = ""
        Private AttributeAndValueBuffer As New StringBuilder()
        Public bHasAttributes As Boolean = False

        Public Sub Append(ByVal sValue As String)
            AttributeAndValueBuffer.Append(sValue)
        End Sub

        Public Function GetAttributeAndValueBuffer() As String
            Return AttributeAndValueBuffer.ToString()
        End Function

        Public Sub Reset()
            Label = ""
            bHasAttributes = False
            AttributeAndValueBuffer.Length = 0
        End Sub

        Public Shared Function UpdateVDataValue(ByRef dv As VDataValue, ByVal Context As ValueParseContext) As Boolean
            Dim bRtn As Boolean = True

            If Context.bHasAttributes Then
                ' The attributes end at the first colon, so "X-FOO;TYPE=A:b:c" gives the
                ' attributes "TYPE=A" and the value "b:c". Without a colon, dv is left unchanged.
                Dim arrSplit() As String = Context.GetAttributeAndValueBuffer().Split(New Char() {":"c}, 2)
                If arrSplit.Length = 2 Then
                    dv.Attributes = arrSplit(0)
                    dv.Value = arrSplit(1)
                End If
            Else
                ' Without attributes the whole buffer is the value, and any earlier attributes are
                ' cleared.
                dv.Value = Context.GetAttributeAndValueBuffer()
                dv.Attributes = ""
            End If
            Return bRtn
        End Function

        Public Function GetValue() As VDataValue
            Dim dv As New VDataValue() 'the section creation should be done in calling code
            UpdateVDataValue(dv, Me)
            Return dv
        End Function

        Public Function AppendLine(ByVal sLine As String) As Boolean

            Dim bRtn As Boolean = True
            ' Whichever of ";" or ":" comes first ends the label.
            Dim idx As Integer = sLine.IndexOfAny(New Char() {";"c, ":"c})
            If idx >= 0 Then
                Label = sLine.Substring(0, idx)
                bHasAttributes = sLine(idx) = ";"
                AttributeAndValueBuffer.Length = 0
                AttributeAndValueBuffer.Append(sLine.Substring(idx + 1))
            Else
                ' A line with no delimiter is added to the current buffer, and the label is left
                ' unchanged.
                Append(sLine)
            End If

            Return bRtn

        End Function

    End Class

End Class
