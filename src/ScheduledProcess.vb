' Models a process scheduled to run from a rate, one-time or cron expression, and computes the
' next time that schedule fires. The start and finish of the schedule are stored as UTC strings;
' LocalStartDate and LocalFinishDate read and write those strings through the time zone in
' TimeZone. The object also keeps a key to its process type version, an image stored as base64
' JPEG, and parameter lists. GetNextScheduledDateAndTime reads the expression's prefix and hands
' it to the rate or cron calculator. GetComparableObjectWithName loads the linked version and its
' script asynchronously to build a flat snapshot.
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Public Class ScheduledProcess
    Inherits _SSObject
    Implements IExecutableSSObject
    Implements ISDWithParameters

    ''' <summary>
    ''' ObjectType returns this value, so every instance reports the same type string.
    ''' </summary>
    Public Const ConstObjectType As String = "ScheduledProcess"

    <System.ComponentModel.Browsable(False), JsonIgnore(), XmlIgnore>
    Public Overrides ReadOnly Property ObjectType As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Enum EnumScheduleAction
        GetSchedule
        CreateSchedule
        DisableSchedule
        EnableSchedule
        DeleteSchedule
    End Enum


    ''' <summary>
    ''' The expression's prefix picks the branch in GetNextScheduledDateAndTime: "rate(" and "cron("
    ''' are computed, while "at(" or any other text gives DateTime.MinValue.
    ''' </summary>
    <System.ComponentModel.Category("Scheduling"), System.ComponentModel.DisplayName("Schedule"), System.ComponentModel.Description("Rate base schedule : rate(<value> <minutes|hours|days>)  " & vbCrLf &
"One Time schedule  : at(yyyy-MM-ddTHH:mm:ss)" & vbCrLf &
"Cron schedules     : cron(<minutes> <hours> <day-of-month> <month> <day-of-week> <year>)" & vbCrLf &
"                     You may use: ',' for lists, '-' for ranges, '*' for all, '/' for fractions,  '?' for day-of fields, 'L' for last day of, 'W' for weekday, '#' specific instance'  ")>
    <System.ComponentModel.Editor(GetType(DropDownRateCron), GetType(System.Drawing.Design.UITypeEditor))>
    <JsonInclude()>
    Public Property ScheduleCron As String
        Get
            Return _ScheduleCron
        End Get
        Set(value As String)
            _ScheduleCron = value
        End Set
    End Property
    Private _ScheduleCron As String = ""

    <System.ComponentModel.Category("Scheduling"), System.ComponentModel.DisplayName("Flexible Mode"), System.ComponentModel.Description("Use the words 'FLEXIBLE' or 'OFF'")>
    Public Property FlexMode As String
        Get
            Return _FlexMode
        End Get
        Set(value As String)
            _FlexMode = value
        End Set
    End Property
    ''' <summary>
    ''' Free text with a default of "FLEXIBLE"; nothing in this class checks it against the two
    ''' words named in the description.
    ''' </summary>
    Private _FlexMode As String = "FLEXIBLE"

    <System.ComponentModel.Category("Scheduling"), System.ComponentModel.DisplayName("Flexible Window Minutes"), System.ComponentModel.Description("If Mode set to flexible, this is the window in  minutes")>
    Public Property FlexMinutes As Integer?
        Get
            Return _FlexMinutes
        End Get
        Set(value As Integer?)
            _FlexMinutes = value
        End Set
    End Property
    ''' <summary>
    ''' Nullable so the window can be left unset; it defaults to 15 minutes.
    ''' </summary>
    Private _FlexMinutes As Integer? = 15

    <System.ComponentModel.Category("Scheduling"), System.ComponentModel.Description("Event age in seconds")>
    Public Property MaximumEventAgeInSeconds As Integer
        Get
            Return _MaximumEventAgeInSeconds
        End Get
        Set(value As Integer)
            _MaximumEventAgeInSeconds = value
        End Set
    End Property
    ''' <summary>
    ''' The default of 900 seconds is 15 minutes.
    ''' </summary>
    Private _MaximumEventAgeInSeconds As Integer = 900

    <System.ComponentModel.Category("Scheduling"), System.ComponentModel.DisplayName("Retry Attempts"), System.ComponentModel.Description("Retry Attempts in case schedule cannot be started the first time")>
    Public Property MaximumRetryAttempts As Integer
        Get
            Return _MaximumRetryAttempts
        End Get
        Set(value As Integer)
            _MaximumRetryAttempts = value
        End Set
    End Property
    Private _MaximumRetryAttempts As Integer = 3


    ''' <summary>
    ''' Holds a zone id passed to TZConvert. While it is blank, both local date properties read as
    ''' Nothing.
    ''' </summary>
    <System.ComponentModel.Category("Scheduling")>
    <System.ComponentModel.DisplayName("Display Time Zone"), System.ComponentModel.Editor(GetType(DropDownTimeZones), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.Description("Helps with converting the UTC times to local times for ease of scheduling. Type in a fragment and click drop down to get a filtered list (e.g.  chicag")>
    Public Property TimeZone As String = Nothing

    ''' <summary>
    ''' Computed view over Start and not serialized. Reading it converts the stored UTC string into
    ''' TimeZone. Writing it replaces Start with the converted UTC string, or with Nothing when the
    ''' conversion fails.
    ''' </summary>
    <System.ComponentModel.Category("Scheduling")>
    <System.ComponentModel.DisplayName("Schedule Start (At TimeZone)"), JsonIgnore(), System.ComponentModel.Editor(GetType(TimePickerEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property LocalStartDate As Date?
        Get
            Return ConvertUtcStringToLocalDate(Start)
        End Get
        Set(value As Date?)
            Start = ConvertLocalDateToUtcString(value, "Invalid Date or Time Zone")
        End Set
    End Property

    ''' <summary>
    ''' Holds the start as "yyyy-MM-ddTHH:mm:ss" followed by "Z". It is read-only in the property
    ''' grid, so users edit it through LocalStartDate.
    ''' </summary>
    <System.ComponentModel.Category("Scheduling")>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.DisplayName("Schedule Start (UTC)")>
    <JsonInclude()>
    Public Property Start() As String
        Get
            Return _Start
        End Get
        Set(value As String)
            _Start = value
        End Set
    End Property
    Private _Start As String
    ''' <summary>
    ''' Works like LocalStartDate but writes Finish and uses its own error prefix.
    ''' </summary>
    <System.ComponentModel.Category("Scheduling")>
    <System.ComponentModel.DisplayName("Schedule Finish (At TimeZone)"), System.ComponentModel.Editor(GetType(TimePickerEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <JsonIgnore()>
    Public Property LocalFinishDate As Date?
        Get
            Return ConvertUtcStringToLocalDate(Finish)
        End Get
        Set(value As Date?)
            Finish = ConvertLocalDateToUtcString(value, "Invalid Time Zone")
        End Set
    End Property

    <System.ComponentModel.Category("Scheduling")>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.DisplayName("Schedule Finish (UTC)")>
    <JsonInclude()>
    Public Property Finish() As String
        Get
            Return _Finish
        End Get
        Set(value As String)
            _Finish = value
        End Set
    End Property
    Private _Finish As String
    ''' <summary>
    ''' Start and Finish both begin at the current UTC time, so a new schedule starts with an empty
    ''' window. The lists are created here so callers never get Nothing.
    ''' </summary>
    Public Sub New()
        Start = Now.ToUniversalTime.ToString("s") & "Z"
        Finish = Now.ToUniversalTime.ToString("s") & "Z"
        ImageJpgBase64 = Convert.ToBase64String(GetJpegBytes(My.Resources.SDResources.Script))
        InputParamaters = New List(Of ParameterKeyPair)
        OutputParameters = New List(Of ParameterKeyPair)
    End Sub

    ''' <summary>
    ''' The setter assigns only while ProcessTypeSSObjectKey is Nothing, so the first key set
    ''' through this property wins. Setting ProcessTypeSSObjectKey directly still replaces the key.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <JsonInclude()>
    Public Overrides Property ReferencedObjects() As SSObjectKey
        Get
            Return ProcessTypeSSObjectKey
        End Get
        Set(value As SSObjectKey)
            If ProcessTypeSSObjectKey Is Nothing Then
                ProcessTypeSSObjectKey = value
            End If

        End Set
    End Property
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.DisplayName("Script Version"), System.ComponentModel.Category("Process Type")>
    Public Property ProcessTypeSSObjectKey As SSObjectKey
        Get
            Return _ProcessTypeSSObjectKey
        End Get
        Set(value As SSObjectKey)
            _ProcessTypeSSObjectKey = value

        End Set
    End Property
    Private _ProcessTypeSSObjectKey As SSObjectKey

    ''' <summary>
    ''' Serialized form of the image; the Image property derives from this string on every read.
    ''' </summary>
    <System.ComponentModel.Browsable(False), JsonInclude()>
    Public Property ImageJpgBase64 As String
        Get
            Return _ImageJpgBase64
        End Get
        Set(value As String)
            _ImageJpgBase64 = value
        End Set
    End Property
    Private _ImageJpgBase64 As String
    ''' <summary>
    ''' Returns the built-in script resource when the string is blank or cannot be decoded. A
    ''' decoded image is cloned before its stream is disposed, because an image loaded from a stream
    ''' needs that stream to stay open.
    ''' </summary>
    <System.ComponentModel.Browsable(False), JsonIgnore(), XmlIgnore>
    Public Property Image As Image
        Get
            If String.IsNullOrWhiteSpace(ImageJpgBase64) Then Return My.Resources.SDResources.Script
            Try
                Using memoryStream As New IO.MemoryStream(Convert.FromBase64String(ImageJpgBase64))
                    Using decodedImage As Drawing.Image = Drawing.Image.FromStream(memoryStream)
                        Return CType(decodedImage.Clone(), Image)
                    End Using
                End Using
            Catch
                Return My.Resources.SDResources.Script
            End Try
        End Get
        Set(value As Image)
            ' Clearing the string makes later reads fall back to the default resource.
            If value Is Nothing Then
                ImageJpgBase64 = Nothing
            Else
                ImageJpgBase64 = Convert.ToBase64String(GetJpegBytes(value))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Re-encodes any image as JPEG. The format is lossy, so an image set and read back may differ
    ''' from the original.
    ''' </summary>
    Private Shared Function GetJpegBytes(imageValue As Image) As Byte()
        Using ms As New IO.MemoryStream()
            imageValue.Save(ms, Imaging.ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
    End Function
    ''' <summary>
    ''' Returns Nothing if the value or TimeZone is blank, or if parsing or zone lookup throws.
    ''' DateTimeOffset.Parse of a "Z" string has a zero offset, so its DateTime holds the UTC clock
    ''' time that ConvertTimeFromUtc expects.
    ''' </summary>
    Private Function ConvertUtcStringToLocalDate(utcValue As String) As Date?
        If String.IsNullOrWhiteSpace(utcValue) OrElse DXC.NZ(TimeZone, "").Trim = "" Then Return Nothing
        Try
            ' TimeZone holds an IANA id, e.g. "America/Chicago"; TZConvert maps it to a Windows id
            ' where the system needs one. An unknown id lands in the Catch and yields Nothing.
            Dim timeZoneInfo = TimeZoneConverter.TZConvert.GetTimeZoneInfo(TimeZone)
            Return TimeZoneInfo.ConvertTimeFromUtc(DateTimeOffset.Parse(utcValue).DateTime, timeZoneInfo)
        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Nothing or DateTime.MinValue both clear the stored string. The kind is forced to Unspecified
    ''' so ConvertTimeToUtc reads the value as wall-clock time in the given zone; a Local-kind value
    ''' would be rejected. For example, 09:00 in a zone at UTC-5 becomes "…T14:00:00Z".
    ''' </summary>
    Private Function ConvertLocalDateToUtcString(value As Date?, errorPrefix As String) As String
        If Not value.HasValue OrElse value = DateTime.MinValue Then Return Nothing
        Try
            Dim timeZoneInfo = TimeZoneConverter.TZConvert.GetTimeZoneInfo(TimeZone)
            Return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(value.Value, DateTimeKind.Unspecified), timeZoneInfo).ToString("s") & "Z"
        Catch ex As Exception
            ' Reports the failure with the caller's prefix and returns Nothing, so the backing UTC
            ' property is cleared rather than left at its old value.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, errorPrefix & ex.Message, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The member name follows the interface it implements.
    ''' </summary>
    <System.ComponentModel.Browsable(False), JsonInclude()>
    Public Property InputParamaters As List(Of ParameterKeyPair) Implements ISDWithParameters.InputParamaters

    Public Property OutputParameters As List(Of ParameterKeyPair) Implements IExecutableSSObject.OutputParameters
    ''' <summary>
    ''' Typed view over the Status string. If Status is not a valid name, TryParse leaves the
    ''' default enum value, and that is what is returned.
    ''' </summary>
    <System.ComponentModel.Category("General")>
    <System.ComponentModel.DisplayName("Status"),
System.ComponentModel.Browsable(True), JsonIgnore(), XmlIgnore>
    Public Property StatusEnum As EnumGenericStatus
        Get
            Dim StatusValue As EnumGenericStatus
            [Enum].TryParse(Of EnumGenericStatus)(Status, StatusValue)
            Return StatusValue
        End Get
        Set(value As EnumGenericStatus)
            Status = value.ToString()
        End Set
    End Property


    Public Overrides Function ToString() As String
        Return $"{Name}"
    End Function

    ''' <summary>
    ''' Replaces the deserialized key with whatever SSObjectKey.GetObjectKey returns for it.
    ''' </summary>
    Public Overrides Sub FollowUpDeserialization()
        ProcessTypeSSObjectKey = SSObjectKey.GetObjectKey(ProcessTypeSSObjectKey, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Flat snapshot of the fields used to compare two scheduled processes side by side.
    ''' </summary>
    Public Class Comparable
        Public Property Name As String
        Public Property Cron As String
        Public Property ScheduleStart As Date?
        Public Property ScheduleEnd As Date?
        Public Property ProcessTypeVersion As String
        Public Property ProcessTypeVersionScript As BL_Project
        Public Property DefaultParameters As List(Of ParameterKeyPair)

    End Class

    ''' <summary>
    ''' Finds the process type version from this object's key, loads that version, and then loads
    ''' its script, each time from local or cloud. Start and Finish are shown in the machine's local
    ''' time, not in TimeZone. DefaultParameters holds the same list instance as InputParamaters.
    ''' </summary>
    Public Overrides Async Function GetComparableObjectWithName() As Task(Of Object)
        Dim ptvKey As SSObjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(MyObjectKey, SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        Dim script As BL_Project = Await (Await ptvKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)).LoadScript()
        Dim comparableObject As New Comparable
        comparableObject.Name = $"SP {Name} with Script {ptvKey.KeyName}"
        comparableObject.Cron = ScheduleCron
        comparableObject.ScheduleStart = If(String.IsNullOrWhiteSpace(Start), CType(Nothing, Date?), CDate(Start).ToLocalTime())
        comparableObject.ScheduleEnd = If(String.IsNullOrWhiteSpace(Finish), CType(Nothing, Date?), CDate(Finish).ToLocalTime())
        comparableObject.ProcessTypeVersion = ptvKey.ToString()
        comparableObject.ProcessTypeVersionScript = script
        comparableObject.DefaultParameters = InputParamaters
        Return comparableObject
    End Function

    ''' <summary>
    ''' Strips "rate(" and ")" and expects exactly two space-separated tokens: a number and a unit.
    ''' Units are matched by prefix, so "minute" and "minutes" both work. Bad input returns Nothing.
    ''' </summary>
    Public Shared Function GetNextRateOccurrence(rateExpression As String, currentUtc As DateTime, startDate As DateTime) As DateTime?
        Dim trimmed As String = rateExpression.Replace("rate(", "").Replace(")", "").Trim()
        Dim parts As String() = trimmed.Split(" "c)
        Dim interval As Double

        If parts.Length <> 2 OrElse Not Double.TryParse(parts(0), interval) Then
            Return Nothing
        End If

        Dim unit As String = parts(1).ToLower()
        Dim span As TimeSpan

        If unit.StartsWith("minute") Then
            span = TimeSpan.FromMinutes(interval)
        ElseIf unit.StartsWith("hour") Then
            span = TimeSpan.FromHours(interval)
        ElseIf unit.StartsWith("day") Then
            span = TimeSpan.FromDays(interval)
        Else
            Return Nothing
        End If

        ' At or before the start, the start itself is the first occurrence.
        If currentUtc <= startDate Then
            Return startDate
        End If

        ' Example: start 10:00, rate(15 minutes), now 10:40. The elapsed time is 2400 s, and
        ' 2400/900 floors to 2, so the result is 10:00 + 3×900 s = 10:45. At exactly 10:30 the
        ' result is also 10:45, because a time on a boundary moves to the next one.
        Dim elapsed As TimeSpan = currentUtc - startDate
        Dim intervalsPassed As Long = CLng(Math.Floor(elapsed.TotalSeconds / span.TotalSeconds))
        Dim nextOccurrence As DateTime = startDate.AddSeconds((intervalsPassed + 1) * span.TotalSeconds)

        Return nextOccurrence
    End Function
    ''' <summary>
    ''' DateTime.MinValue means no next time: unparseable rates, one-time "at(" schedules, unknown
    ''' prefixes and cron errors all return it. The current time is DateTime.UtcNow, so StartTime
    ''' should be UTC.
    ''' </summary>
    Public Shared Function GetNextScheduledDateAndTime(RateExpression As String, StartTime As DateTime) As DateTime
        Dim now As DateTime = DateTime.UtcNow

        If RateExpression.StartsWith("rate(", StringComparison.OrdinalIgnoreCase) Then
            Dim nextRateDate = GetNextRateOccurrence(RateExpression, now, StartTime)
            Return If(nextRateDate.HasValue, nextRateDate.Value, DateTime.MinValue)

        ElseIf RateExpression.StartsWith("cron(", StringComparison.OrdinalIgnoreCase) Then
            Try
                Dim nextCronDate As DateTime = GetNextCronOccurrence(RateExpression, now, StartTime)
                Return nextCronDate
            Catch ex As Exception
                Return DateTime.MinValue
            End Try

        ElseIf RateExpression.StartsWith("at(", StringComparison.OrdinalIgnoreCase) Then
            Return DateTime.MinValue

        Else
            Return DateTime.MinValue ' Unknown expression type
        End If
    End Function

    ''' <summary>
    ''' Expects six space-separated fields in order: minute, hour, day of month, month, day of week,
    ''' year. The search begins from the later of now and the start date, then steps forward
    ''' checking every field, and throws if no time matches.
    ''' </summary>
    Public Shared Function GetNextCronOccurrence(cronExpression As String, currentUtc As DateTime, startDate As DateTime) As DateTime
        Dim trimmed As String = cronExpression.Replace("cron(", "").Replace(")", "").Trim()
        Dim parts As String() = trimmed.Split(" "c)

        If parts.Length < 6 Then
            Throw New ArgumentException("AWS Cron requires 6 fields.")
        End If

        Dim baseTime As DateTime = If(currentUtc > startDate, currentUtc, startDate)

        Dim minutePart As Integer = If(parts(0) = "*", baseTime.Minute, Integer.Parse(parts(0)))
        Dim hourPart As Integer = If(parts(1) = "*", baseTime.Hour, Integer.Parse(parts(1)))

        ' Start at the next whole minute after the base, so the base time itself is never returned.
        Dim checkTime As DateTime = New DateTime(baseTime.Year, baseTime.Month, baseTime.Day, baseTime.Hour, baseTime.Minute, 0, baseTime.Kind).AddMinutes(1)

        ' Up to 200001 steps. Minute steps alone cover about 139 days; hour skipping stretches
        ' that further.
        For i = 0 To 200000 ' Protect against infinite loop
            If MatchField(parts(0), checkTime.Minute) AndAlso MatchField(parts(1), checkTime.Hour) AndAlso
               MatchField(parts(2), checkTime.Day) AndAlso MatchField(parts(3), checkTime.Month) AndAlso
               MatchDayOfWeek(parts(4), checkTime.DayOfWeek) AndAlso MatchField(parts(5), checkTime.Year) Then
                Return checkTime
            End If

            ' With a fixed hour, a non-matching hour jumps straight to the next top of the hour,
            ' so each wrong hour costs one step. Example: for cron(0 12 * * ? *) with a base of
            ' 13:05, the scan checks 13:06, jumps to 14:00 and then moves hour by hour to 12:00
            ' the next day, where minute 0 matches.
            If checkTime.Hour <> hourPart AndAlso parts(1) <> "*" Then
                checkTime = New DateTime(checkTime.Year, checkTime.Month, checkTime.Day, checkTime.Hour, 0, 0).AddHours(1)
            Else
                checkTime = checkTime.AddMinutes(1)
            End If
        Next

        Throw New Exception("No schedule match found within the lookahead window.")
    End Function

    ''' <summary>
    ''' Accepts "*", "?", a single integer, or a comma list of integers. Any other syntax, such as
    ''' ranges, steps, L or W, never matches, so the scan runs out and throws.
    ''' </summary>
    Private Shared Function MatchField(field As String, value As Integer) As Boolean
        If field = "*" OrElse field = "?" Then Return True
        Dim result As Integer
        If Integer.TryParse(field, result) Then Return result = value
        If field.Contains(",") Then
            Dim options = field.Split(","c)
            For Each optionText As String In options
                Dim optionValue As Integer
                If Integer.TryParse(optionText, optionValue) AndAlso optionValue = value Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' .NET counts Sunday as 0, so adding 1 gives the 1–7 numbering in which Monday is 2. Only
    ''' wildcards or a single number are understood; lists and names never match.
    ''' </summary>
    Private Shared Function MatchDayOfWeek(field As String, value As DayOfWeek) As Boolean
        If field = "*" OrElse field = "?" Then Return True
        Dim cronDay As Integer = CInt(value) + 1 ' AWS cron: Sunday = 1
        Dim result As Integer
        If Integer.TryParse(field, result) Then Return result = cronDay
        Return False
    End Function
End Class
