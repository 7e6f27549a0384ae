''' <summary>
''' Small value and text helpers used all over the program; as a Module its members can be called
''' with or without the DXC prefix.
''' </summary>
Public Module DXC

    ''' <summary>
    ''' Nothing (or an empty Nullable) gives DefaultValue, otherwise Value itself. The generic form
    ''' keeps the type of the arguments, e.g. NZ(x.Filter, "") is a String and NZ(Long?, 0) a Long?.
    ''' </summary>
    Public Function NZ(Of T)(Value As T, DefaultValue As T) As T
        If CObj(Value) Is Nothing OrElse TypeOf CObj(Value) Is DBNull Then Return DefaultValue
        Return Value
    End Function

    ''' <summary>
    ''' For arguments of unrelated types, e.g. a DataRow cell. Nothing and DBNull give DefaultValue.
    ''' </summary>
    Public Function NZ(Value As Object, DefaultValue As Object) As Object
        If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return DefaultValue
        Return Value
    End Function

    ''' <summary>
    ''' Removes line breaks and tabs, so text typed over several lines becomes one line. Plain
    ''' spaces stay, as OData filters such as "(Amount gt 10) and (Status eq 'A')" need them.
    ''' </summary>
    Public Function RemoveWhiteSpace(Text As String) As String
        If Text Is Nothing Then Return Nothing
        Return Text.Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")
    End Function

    ''' <summary>
    ''' Same rule as DXStatement.UnQuote: text wrapped in QuoteType loses the outer quotes and
    ''' doubled quotes become single; other text comes back unchanged.
    ''' </summary>
    Public Function UnQuote(Text As String, Optional QuoteType As String = """") As String
        Return DXStatement.UnQuote(Text, QuoteType)
    End Function

    ''' <summary>
    ''' A short, human-readable age of a point in time: "just now", "5 minutes ago", "3 hours ago",
    ''' "2 days ago", or the local date for anything older than a week or in the future. Dates that
    ''' are not marked Local are taken as UTC, as the program stores them. Nothing gives "".
    ''' </summary>
    Public Function AIDate(TimeStamp As Date?) As String
        If TimeStamp Is Nothing Then Return ""
        Dim Utc As Date = If(TimeStamp.Value.Kind = DateTimeKind.Local, TimeStamp.Value.ToUniversalTime, Date.SpecifyKind(TimeStamp.Value, DateTimeKind.Utc))
        Dim Age As TimeSpan = Date.UtcNow - Utc
        Select Case True
            Case Age.Ticks < 0 OrElse Age.TotalDays >= 7
                Return Utc.ToLocalTime.ToShortDateString
            Case Age.TotalMinutes < 1
                Return "just now"
            Case Age.TotalHours < 1
                Return PluralAgo(CInt(Math.Floor(Age.TotalMinutes)), "minute")
            Case Age.TotalDays < 1
                Return PluralAgo(CInt(Math.Floor(Age.TotalHours)), "hour")
            Case Else
                Return PluralAgo(CInt(Math.Floor(Age.TotalDays)), "day")
        End Select
    End Function

    Private Function PluralAgo(Count As Integer, Unit As String) As String
        Return $"{Count} {Unit}{If(Count = 1, "", "s")} ago"
    End Function

    ''' <summary>
    ''' Text longer than MaxLength is cut to MaxLength characters, the last three being "...".
    ''' </summary>
    Public Function ShortenText(Text As String, MaxLength As Integer) As String
        If Len(Text) <= MaxLength Then Return Text
        Return Left(Text, MaxLength - 3) & "..."
    End Function

    ''' <summary>
    ''' A byte count in the units SizetoBytes reads back (1024-based): 512 gives "512 B", 16777216
    ''' gives "16.00 MB". Nothing gives "-".
    ''' </summary>
    Public Function AISize(Bytes As Long?) As String
        If Bytes Is Nothing Then Return "-"
        Dim Units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim Size As Double = Bytes.Value
        Dim Unit As Integer = 0
        While Math.Abs(Size) >= 1024 AndAlso Unit < Units.Length - 1
            Size /= 1024
            Unit += 1
        End While
        Return If(Unit = 0, $"{Bytes.Value} B", $"{Size.ToString("0.00", Globalization.CultureInfo.InvariantCulture)} {Units(Unit)}")
    End Function

    ''' <summary>
    ''' The later of two dates.
    ''' </summary>
    Public Function MaxDate(Date1 As Date, Date2 As Date) As Date
        Return If(Date1 > Date2, Date1, Date2)
    End Function

End Module
