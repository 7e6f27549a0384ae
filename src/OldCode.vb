Imports System.Globalization
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports System.Xml
Imports DocumentFormat.OpenXml.ExtendedProperties


Public Class JsonToXmlConverter
    ''' <summary>
    ''' MainSign accepts any run of signs, but only a single "-" makes the timestamp negative. The
    ''' optional sign and up to four offset digits are read later as HHMM.
    ''' </summary>
    Private Shared s_regex As New Regex("^/Date\((?<MainSign>[+-]*)(?<timestamp>\d+)(?<sign>[+-])?(?<offset>\d{0,4})?\)/$", RegexOptions.CultureInvariant)
    Public Shared Function ConvertJsonToXml(json As String, rootElementName As String) As String
        Using jsonDoc As JsonDocument = JsonDocument.Parse(json)

            Dim xmlDoc As New XDocument()
            Dim rootElement As New XElement(rootElementName)
            xmlDoc.Add(rootElement)
            JsonToXml(xmlDoc, jsonDoc.RootElement, rootElement)


            ' Only the root element is serialized, so the result carries no XML declaration.
            Return rootElement.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Each call has its own Try block, so a failure deep in the tree only affects the element
    ''' being filled at that level. SetValue in the Catch replaces any children already added to
    ''' parent with the error text.
    ''' </summary>
    Public Shared Sub JsonToXml(xmldoc As XDocument, element As JsonElement, parent As XElement)
        Try
            Select Case element.ValueKind
                Case JsonValueKind.Object
                    For Each prop As JsonProperty In element.EnumerateObject
                        ' Properties whose names end in "/__deferred" are dropped entirely,
                        ' together with their values.
                        If prop.Name.EndsWith("/__deferred") Then Continue For
                        ' The name is trimmed, control characters U+0002 and U+000B are removed,
                        ' and XmlConvert.EncodeName escapes characters that are not allowed in XML
                        ' names. A name that still cannot form an XName throws here and sends this
                        ' level into the Catch.
                        Dim child As New XElement(XmlConvert.EncodeName(prop.Name.Trim().Replace(ChrW(&H2), "").Replace(ChrW(&HB), "")))
                        parent.Add(child)
                        JsonToXml(xmldoc, prop.Value, child)
                    Next
                Case JsonValueKind.Array
                    For Each jsonElement As JsonElement In element.EnumerateArray
                        Dim child As New XElement("item")
                        parent.Add(child)
                        JsonToXml(xmldoc, jsonElement, child)
                    Next
                Case JsonValueKind.String
                    Dim stringdata As String = element.GetString
                    ' Only strings that begin with "/Date" get timestamp handling; all others are
                    ' written with U+0002 and U+000B removed.
                    If Not stringdata.StartsWith("/Date", StringComparison.InvariantCulture) Then
                        parent.SetValue(stringdata.Replace(ChrW(&H2), "").Replace(ChrW(&HB), ""))
                    Else
                        Dim match As Match = s_regex.Match(stringdata)

                        If match.Success Then
                            Dim timestamp As Long
                            If match.Groups("MainSign").Success AndAlso match.Groups("MainSign").Value = "-" Then
                                ' The regex captures only digits, so the sign is applied by hand;
                                ' a timestamp too large for Long throws and ends in the Catch.
                                timestamp = - Long.Parse(match.Groups("timestamp").Value)
                            Else
                                timestamp = Long.Parse(match.Groups("timestamp").Value)
                            End If

                            Dim offset As New TimeSpan(hours:=0, minutes:=0, seconds:=0)

                            If match.Groups("sign").Success AndAlso match.Groups("offset").Success Then
                                Dim sign As String = match.Groups("sign").Value
                                ' The offset is read as HHMM, so integer division by 100 gives
                                ' hours and Mod gives minutes, both taking the sign. For example,
                                ' "-0130" gives -1 hour and -30 minutes, an offset of -01:30.
                                Dim hoursOffset As Integer = ((Integer.Parse(match.Groups("offset").Value) \ 100) * If(sign = "+", 1, -1))
                                Dim minutesOffset As Integer = ((Integer.Parse(match.Groups("offset").Value) Mod 100) * If(sign = "+", 1, -1))
                                offset = TimeSpan.FromHours(hoursOffset).Add(TimeSpan.FromMinutes(minutesOffset))

                                ' For "/Date(0+0130)/", the epoch instant is shifted to +01:30 and
                                ' written as 01:30:00.000 with a "+01:30" suffix. An offset with
                                ' no digits makes Integer.Parse throw, and an offset beyond ±14
                                ' hours makes ToOffset throw; both end in the Catch.
                                parent.SetValue((DateTimeOffset.FromUnixTimeMilliseconds(timestamp)).ToOffset(offset).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz"))
                            Else
                                ' When there is no sign the offset stays zero, and XElement
                                ' formats the UTC DateTime itself instead of using the explicit
                                ' pattern above.
                                parent.SetValue((DateTimeOffset.FromUnixTimeMilliseconds(timestamp).ToOffset(offset)).UtcDateTime)
                            End If
                        Else
                            ' A "/Date" string that fails the regex is kept as text; here only
                            ' U+0002 is removed.
                            parent.SetValue(stringdata.Replace(ChrW(&H2), ""))
                        End If
                    End If

                Case JsonValueKind.Number
                    ' GetDecimal throws for numbers outside Decimal's range, such as 1e300, which
                    ' ends in the Catch.
                    Dim value As Decimal = element.GetDecimal()
                    parent.Attributes().Append(New XAttribute("type", "decimal"))
                    parent.SetValue(value)
                ' JSON null leaves the element empty.
                Case JsonValueKind.Null
                Case JsonValueKind.True
                    parent.SetValue(True)
                Case JsonValueKind.False
                    parent.SetValue(False)
                Case Else
                    parent.SetValue("error converting datatype")
            End Select
        Catch ex As Exception
            parent.SetValue("error converting datatype")
        End Try
    End Sub

    ''' <summary>
    ''' Checks if a string is formatted as an OData JSON date.
    ''' </summary>
    Public Shared Function IsODataDate(value As String) As Boolean
        ' Accepts only a bare millisecond count with an optional sign; a form carrying an offset,
        ' such as "/Date(0+0100)/", returns False.
        Dim regex As New System.Text.RegularExpressions.Regex("^/Date\(([-+]?\d+)\)/$")
        Return regex.IsMatch(value)
    End Function


    ''' <summary>
    ''' Converts a JsonElement to an XElement or a typed value,
    ''' turning date strings into DateTime values.
    ''' </summary>
    Private Shared Function ConvertJsonElement(element As JsonElement, level As Integer) As Object
        ' Builds a nested value instead of filling an existing element. Containers are wrapped in
        ' "Object{level}" or "Array{level}" elements, where level counts the depth starting from
        ' the caller's value.
        Select Case element.ValueKind
            Case JsonValueKind.Object
                Dim parent As New XElement($"Object{level}")
                For Each prop As JsonProperty In element.EnumerateObject()
                    ' The property name is used as the element name without encoding, so a name
                    ' that is not a valid XML name throws.
                    parent.Add(New XElement(prop.Name, ConvertJsonElement(prop.Value, level + 1)))
                Next
                Return parent

            Case JsonValueKind.Array
                Dim parent As New XElement($"Array{level}")
                For Each jsonElement As JsonElement In element.EnumerateArray()
                    parent.Add(New XElement("Item", ConvertJsonElement(jsonElement, level + 1)))
                Next
                Return parent

            Case JsonValueKind.String
                Dim rawValue As String = element.GetString()

                Dim dateTime1 As DateTime
                Dim unixSeconds As Long
                ' Culture-dependent parsing is accepted only when the text contains "T", ":" or
                ' "-", which keeps plain digit strings for the Unix-seconds branch below.
                If DateTime.TryParse(rawValue, dateTime1) AndAlso (
                    rawValue.Contains("T") OrElse rawValue.Contains(":") OrElse rawValue.Contains("-")) Then
                    Return dateTime1
                ElseIf Long.TryParse(rawValue, unixSeconds) AndAlso unixSeconds >= 0 Then
                    ' Handle Unix timestamp in seconds
                    Dim dateTime As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(unixSeconds)
                    Return dateTime.DateTime
                Else
                    ' Handle /Date() format
                    Dim pattern As String = "^/Date\((-?\d+)(?:[+-]\d+)?\)/$|^/Date\((-?\d+)\)/$"
                    Dim regex As New Regex(pattern)
                    Dim match As Match = regex.Match(rawValue)

                    If match.Success Then
                        Dim unixMilliseconds As Long = Long.Parse(match.Groups(1).Value)
                        Dim dateTime As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(unixMilliseconds)
                        ' DateTimeOffset.DateTime returns the UTC clock time with Unspecified
                        ' kind.
                        Return dateTime.DateTime
                    End If
                End If
                Return rawValue

            Case JsonValueKind.Number
                Return element.GetDecimal()

            Case JsonValueKind.True, JsonValueKind.False
                Return element.GetBoolean()

            Case JsonValueKind.Null
                Return Nothing

            Case Else
                ' Only JsonValueKind.Undefined reaches this case.
                Throw New InvalidOperationException($"Unsupported JSON value kind: {element.ValueKind.ToString()}")
        End Select
    End Function

    ''' <summary>
    ''' The DateTime tick count at which JavaScript time zero falls; the conversion methods below
    ''' add or subtract it alongside a factor of 10000 ticks per millisecond.
    ''' </summary>
    Private Shared ReadOnly InitialJavaScriptDateTicks As Long = 621355968000000000
    ''' <summary>
    ''' The FFFFFFF part allows zero to seven fractional digits, and K accepts "Z", an offset or
    ''' nothing.
    ''' </summary>
    Private Const IsoDateFormat As String = "yyyy-MM-ddTHH:mm:ss.FFFFFFFK"

    Private Const DaysPer100Years As Integer = 36524
    Private Const DaysPer400Years As Integer = 146097
    Private Const DaysPer4Years As Integer = 1461
    Private Const DaysPerYear As Integer = 365
    Private Const TicksPerDay As Long = 864000000000L


    ''' <summary>
    ''' Cumulative days before each month in a common year, ending with the length of the year; the
    ''' table below holds the same counts for a leap year.
    ''' </summary>
    Private Shared ReadOnly DaysToMonth365 As Integer() = {
0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334, DaysPerYear}
    Private Shared ReadOnly DaysToMonth366 As Integer() = {
    0, 31, 60, 91, 121, 152, 182, 213, 244, 274, 305, 335, 366}
    Public Enum DateTimeZoneHandling
        Local = 0
        Utc = 1
        Unspecified = 2
        RoundtripKind = 3
    End Enum
    ''' <summary>
    ''' Uses the machine's local zone, including daylight saving for the given date.
    ''' </summary>
    Public Function GetUtcOffset(d As DateTime) As TimeSpan
        Return TimeZoneInfo.Local.GetUtcOffset(d)
    End Function

    ''' <summary>
    ''' Maps each defined DateTimeKind to the matching XML serialization mode; any other value,
    ''' reachable only through a cast, throws.
    ''' </summary>
    Public Function ToSerializationMode(kind As DateTimeKind) As System.Xml.XmlDateTimeSerializationMode

        Select Case kind
            Case DateTimeKind.Local
                Return System.Xml.XmlDateTimeSerializationMode.Local
            Case DateTimeKind.Unspecified
                Return System.Xml.XmlDateTimeSerializationMode.Unspecified
            Case DateTimeKind.Utc
                Return System.Xml.XmlDateTimeSerializationMode.Utc
        End Select
        Throw New Exception("Unexpected DateTimeKind value.")
    End Function
#Region "oldcodejson"

    ''' <summary>
    ''' RoundtripKind returns the value unchanged, and Unspecified keeps the ticks while dropping
    ''' the kind. An enum value outside the four defined members throws.
    ''' </summary>
    Friend Function EnsureDateTime(ByVal value As DateTime, ByVal timeZone As DateTimeZoneHandling) As System.DateTime
        Select Case timeZone

            Case DateTimeZoneHandling.Local
                value = SwitchToLocalTime(value)
            Case DateTimeZoneHandling.Utc
                value = SwitchToUtcTime(value)
            Case DateTimeZoneHandling.Unspecified
                value = New DateTime(value.Ticks, DateTimeKind.Unspecified)
            Case DateTimeZoneHandling.RoundtripKind
            Case Else
                Throw New ArgumentException("Invalid date time handling value.")
        End Select
        Return value
    End Function

    ''' <summary>
    ''' An Unspecified value is relabelled as Local without shifting its clock time; only a UTC
    ''' value is actually converted.
    ''' </summary>
    Private Function SwitchToLocalTime(ByVal value As DateTime) As DateTime

        Select Case value.Kind
            Case DateTimeKind.Unspecified
                Return New DateTime(value.Ticks, DateTimeKind.Local)
            Case DateTimeKind.Utc
                Return value.ToLocalTime()
            Case DateTimeKind.Local
                Return value
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Mirrors SwitchToLocalTime: Unspecified values are relabelled as UTC, and only Local values
    ''' are shifted.
    ''' </summary>
    Private Function SwitchToUtcTime(ByVal value As DateTime) As DateTime
        Select Case value.Kind
            Case DateTimeKind.Unspecified
                Return New DateTime(value.Ticks, DateTimeKind.Utc)
            Case DateTimeKind.Utc
                Return value
            Case DateTimeKind.Local
                Return value.ToUniversalTime()
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Both Local and Unspecified values are treated as local time and shifted by the machine's
    ''' offset for that date.
    ''' </summary>
    Private Function ToUniversalTicks(ByVal dateTime As DateTime) As Long
        If dateTime.Kind = DateTimeKind.Utc Then
            Return dateTime.Ticks
        Else
            Return ToUniversalTicks(dateTime, TimeZoneInfo.Local.GetUtcOffset(dateTime))
        End If
    End Function

    ''' <summary>
    ''' DateTime.MinValue and MaxValue pass through unchanged. Other results are clamped to the
    ''' valid tick range, from 0 to the largest DateTime tick count. With an offset of +02:00,
    ''' 72,000,000,000 ticks are subtracted.
    ''' </summary>
    Private Function ToUniversalTicks(ByVal dateTime As DateTime, ByVal offset As TimeSpan) As Long
        If dateTime.Kind = DateTimeKind.Utc OrElse dateTime = DateTime.MaxValue OrElse dateTime = DateTime.MinValue Then
            Return dateTime.Ticks
        End If
        Dim num As Long = dateTime.Ticks - offset.Ticks
        If num > 3155378975999999999L Then
            Return 3155378975999999999L
        End If
        If num < 0 Then
            Return 0L
        End If
        Return num
    End Function

    Friend Function ConvertDateTimeToJavaScriptTicks(ByVal dateTime As DateTime, ByVal offset As TimeSpan) As Long
        Dim universialTicks As Long = ToUniversalTicks(dateTime, offset)
        Return UniversalTicksToJavaScriptTicks(universialTicks)
    End Function
    Friend Function ConvertDateTimeToJavaScriptTicks(ByVal dateTime As DateTime) As Long
        ' Defaults to converting to UTC first.
        Return ConvertDateTimeToJavaScriptTicks(dateTime, True)
    End Function
    Friend Function ConvertDateTimeToJavaScriptTicks(ByVal dateTime As DateTime, ByVal convertToUtc As Boolean) As Long
        Dim ticks As Long
        If convertToUtc Then
            ticks = Me.ToUniversalTicks(dateTime)
        Else
            ticks = dateTime.Ticks
        End If
        Return Me.UniversalTicksToJavaScriptTicks(ticks)
    End Function

    Private Function UniversalTicksToJavaScriptTicks(ByVal universalTicks As Long) As Long
        ' Dividing by 10000 turns ticks into milliseconds; CLng rounds halves to even. For
        ' example, 15000 ticks past the epoch give 1.5 and become 2, while 25000 give 2.5 and also
        ' become 2. Instants before the epoch come out negative.
        Dim javaScriptTicks As Long = CLng(((universalTicks - JsonToXmlConverter.InitialJavaScriptDateTicks) / 10000.0))
        Return javaScriptTicks
    End Function

    Friend Function ConvertJavaScriptTicksToDateTime(ByVal javaScriptTicks As Long) As DateTime
        ' Inverse of UniversalTicksToJavaScriptTicks; a millisecond count outside DateTime's range
        ' makes the constructor throw.
        Dim dateTime As New DateTime(javaScriptTicks * 10000L + JsonToXmlConverter.InitialJavaScriptDateTicks, DateTimeKind.Utc)
        Return dateTime
    End Function

    ''' <summary>
    ''' The parser supplies the date fields and a zone. The fields are first built as a zone-less
    ''' DateTime, then moved into local time according to the zone, and finally adjusted by
    ''' EnsureDateTime.
    ''' </summary>
    Friend Function TryParseDateTimeIso(ByVal text As String, ByVal dateTimeZoneHandling As DateTimeZoneHandling, ByRef dt As DateTime) As Boolean
        Dim dateTimeParser As New DateTimeParser
        If Not dateTimeParser.Parse(text.ToArray, 0, text.Length) Then
            dt = New Date()
            Return False
        End If

        Dim parsedDateTime As DateTime = Me.CreateDateTime(dateTimeParser)
        Dim tz As TimeSpan
        Dim ticks As Long

        Select Case dateTimeParser.Zone
            Case ParserTimeZone.Utc
                parsedDateTime = New DateTime(parsedDateTime.Ticks, DateTimeKind.Utc)
            ' West of UTC, adding the zone offset gives UTC; for example, 10:00 at -05:00 becomes
            ' 15:00 UTC before conversion to local time. If that would pass DateTime.MaxValue, the
            ' local offset is added instead and the result is clamped and labelled Local.
            Case ParserTimeZone.LocalWestOfUtc
                tz = New TimeSpan(dateTimeParser.ZoneHour, dateTimeParser.ZoneMinute, 0)
                ticks = parsedDateTime.Ticks + tz.Ticks
                If ticks > DateTime.MaxValue.Ticks Then
                    ticks += TimeZoneInfo.Local.GetUtcOffset(parsedDateTime).Ticks
                    If ticks > DateTime.MaxValue.Ticks Then
                        ticks = DateTime.MaxValue.Ticks
                    End If
                    parsedDateTime = New DateTime(ticks, DateTimeKind.Local)
                Else
                    parsedDateTime = (New DateTime(ticks, DateTimeKind.Utc)).ToLocalTime()
                End If
            ' East of UTC the offset is subtracted, with the same fallback and clamping applied at
            ' DateTime.MinValue.
            Case ParserTimeZone.LocalEastOfUtc
                Dim ts2 = New TimeSpan(dateTimeParser.ZoneHour, dateTimeParser.ZoneMinute, 0)
                ticks = parsedDateTime.Ticks - ts2.Ticks
                If ticks < DateTime.MinValue.Ticks Then
                    ticks += TimeZoneInfo.Local.GetUtcOffset(parsedDateTime).Ticks
                    If ticks < DateTime.MinValue.Ticks Then
                        ticks = DateTime.MinValue.Ticks
                    End If
                    parsedDateTime = New DateTime(ticks, DateTimeKind.Local)
                Else
                    parsedDateTime = (New DateTime(ticks, DateTimeKind.Utc)).ToLocalTime()
                End If

        End Select

        ' A zone not handled above keeps the Unspecified kind from CreateDateTime.
        dt = Me.EnsureDateTime(parsedDateTime, dateTimeZoneHandling)
        Return True
    End Function
    ''' <summary>
    ''' An hour of 24 is treated as midnight of the following day. This also rewrites the parser's
    ''' Hour to 0, so the parser should not be reused afterwards.
    ''' </summary>
    Private Function CreateDateTime(ByVal dateTimeParser As DateTimeParser) As System.DateTime
        Dim leapSecond As Boolean
        If dateTimeParser.Hour = 24 Then
            leapSecond = True
            dateTimeParser.Hour = 0
        Else
            leapSecond = False
        End If

        Dim dateTime = New DateTime(dateTimeParser.Year, dateTimeParser.Month, dateTimeParser.Day, dateTimeParser.Hour, dateTimeParser.Minute, dateTimeParser.Second)
        ' Fraction is added directly as ticks.
        dateTime = dateTime.AddTicks(dateTimeParser.Fraction)
        If leapSecond Then
            dateTime = dateTime.AddDays(1)
        End If
        Return dateTime
    End Function
    ''' <summary>
    ''' Tries the "/Date(...)/" form first, then ISO text, and then the caller's format, if one is
    ''' given. An empty string returns False with a default date.
    ''' </summary>
    Friend Function TryParseDateTime(ByVal s As String, ByVal dateTimeZoneHandling As DateTimeZoneHandling, ByVal dateFormatString As String, ByVal culture As Globalization.CultureInfo, ByRef dt As DateTime) As Boolean
        If s.Length > 0 Then
            If s(0) = "/"c Then
                ' Nine characters is the length of the shortest form, "/Date(0)/".
                If s.Length >= 9 AndAlso s.StartsWith("/Date(", StringComparison.Ordinal) AndAlso s.EndsWith(")/", StringComparison.Ordinal) Then

                    If Me.TryParseDateTimeMicrosoft(New String(s.ToCharArray()), dateTimeZoneHandling, dt) Then
                        Return True
                    End If
                End If
            ElseIf s.Length >= 19 AndAlso s.Length <= 40 AndAlso [Char].IsDigit(s(0)) AndAlso s(10) = "T"c Then
                If DateTime.TryParseExact(s, IsoDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, dt) Then

                    dt = Me.EnsureDateTime(dt, dateTimeZoneHandling)
                    Return True

                End If
            End If

            If Not String.IsNullOrEmpty(dateFormatString) AndAlso Me.TryParseDateTimeExact(s, dateTimeZoneHandling, dateFormatString, culture, dt) Then
                Return True
            End If
        End If
        dt = New Date()
        Return False
    End Function

    Private Function TryParseMicrosoftDate(ByVal text As String, ByRef ticks As Long, ByRef offset As TimeSpan, ByRef kind As DateTimeKind) As Boolean
        kind = DateTimeKind.Utc

        ' The search starts at index 7 so that a leading minus sign on the milliseconds at index 6
        ' is not taken for an offset. It ends at the closing parenthesis. A "+" is looked for
        ' before a "-".
        Dim num As Integer = text.IndexOf("+"c, 7, text.Length - 8)
        If num = -1 Then
            num = text.IndexOf("-"c, 7, text.Length - 8)
        End If

        If num <> -1 Then
            kind = DateTimeKind.Local

            ' Any offset marks the value as Local; the offset's size is validated here but not
            ' used to compute the instant.
            If Not TryReadOffset(text, num, offset) Then
                ticks = 0
                Return False
            End If
        Else
            offset = TimeSpan.Zero
            ' Without an offset, the number runs up to the ")" at Length-2. For example,
            ' "/Date(-500)/" yields "-500". With "/Date(1000+0200)/", the "+" at index 10 limits
            ' the number to "1000".
            num = text.Length - 2
        End If


        Dim test = System.Int64.TryParse(text.Substring(6, num - 6), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, ticks)

        Return test
    End Function

    ''' <summary>
    ''' The instant always comes from the milliseconds alone: UTC results stay UTC, and
    ''' offset-bearing text is converted to the machine's local time before EnsureDateTime runs.
    ''' </summary>
    Private Function TryParseDateTimeMicrosoft(ByVal text As String, ByVal dateTimeZoneHandling As DateTimeZoneHandling, ByRef dt As DateTime) As Boolean
        Dim javaScriptTicks As Long
        Dim kind As DateTimeKind
        Dim localdta As DateTime

        Dim offset1 As New TimeSpan(hours:=0, minutes:=0, seconds:=0)

        If Not Me.TryParseMicrosoftDate(text, javaScriptTicks, offset1, kind) Then
            dt = New Date
            Return False
        End If
        localdta = Me.ConvertJavaScriptTicksToDateTime(javaScriptTicks)

        Select Case kind
            Case DateTimeKind.Unspecified
                dt = DateTime.SpecifyKind(localdta.ToLocalTime, DateTimeKind.Unspecified)
            Case DateTimeKind.Local
                dt = localdta.ToLocalTime
            Case Else
                dt = localdta
        End Select
        dt = Me.EnsureDateTime(dt, dateTimeZoneHandling)
        Return True
    End Function

    Private Function TryParseDateTimeExact(ByVal text As String, ByVal dateTimeZoneHandling As DateTimeZoneHandling, ByVal dateFormatString As String, ByVal culture As Globalization.CultureInfo, ByRef dt As DateTime) As Boolean
        Dim date1 As New DateTime

        ' TryParseExact is shared, so calling it through date1 has the same effect as calling it
        ' on DateTime. RoundtripKind keeps any zone information in the text.
        If date1.TryParseExact(text, dateFormatString, culture, DateTimeStyles.RoundtripKind, date1) Then
            date1 = EnsureDateTime(date1, dateTimeZoneHandling)
            dt = date1

            Return True
        Else
            dt = New DateTime
            Return False
        End If

    End Function

    ''' <summary>
    ''' The sign is the character at startIndex, followed by two hour digits. Two minute digits are
    ''' read only when more than five characters remain from startIndex, which allows for the
    ''' trailing ")/". For example, "-0130)/" gives -01:30, and "+02)/" gives +02:00.
    ''' NumberStyles.None rejects signs and spaces inside the digits.
    ''' </summary>
    Private Function TryReadOffset(ByVal offsetText As String, ByVal startIndex As Integer, ByRef offset As TimeSpan) As Boolean
        Dim offsetSign As Boolean = offsetText(startIndex) = "-"c
        Dim hours As Integer
        Dim minutes As Integer

        If Not Int32.TryParse(offsetText.Substring(startIndex + 1, 2), NumberStyles.None, CultureInfo.InvariantCulture, hours) Then
            offset = New TimeSpan
            Return False
        End If
        If offsetText.Length - startIndex > 5 Then
            If Not Int32.TryParse(offsetText.Substring(startIndex + 3, 2), NumberStyles.None, CultureInfo.InvariantCulture, minutes) Then
                offset = New TimeSpan
                Return False
            End If
        End If

        offset = TimeSpan.FromHours(hours) + TimeSpan.FromMinutes(minutes)
        If offsetSign Then
            offset = offset.Negate()
        End If

        Return True

    End Function
#End Region

End Class


''' <summary>
''' Pairs a display name with any object; ToString returns ComboName, so anything that shows the
''' object as a string shows that name.
''' </summary>
Class CBI
    Property ComboName As String
    Property ComboObject As Object
    Overrides Function ToString() As String
        Return ComboName
    End Function
End Class
