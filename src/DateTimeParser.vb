''' <summary>
''' Reads an ISO 8601 date and time of the form yyyy-MM-ddTHH:mm:ss, optionally followed by a
''' fraction (.f up to .fffffff; further digits are read and dropped) and a zone: "Z", or "+" or
''' "-" with HH, HH:mm or HHmm. Nothing may follow except white space. Parse fills the fields;
''' the caller builds the DateTime from them. Hour 24 is accepted only as 24:00:00 with no
''' fraction. A "+" zone is east of UTC and a "-" zone west of it; ZoneHour and ZoneMinute are
''' always positive.
''' </summary>
Friend Structure DateTimeParser
    Public Year As Integer
    Public Month As Integer
    Public Day As Integer
    Public Hour As Integer
    Public Minute As Integer
    Public Second As Integer
    ''' <summary>
    ''' The fraction of a second in ticks (100 ns), so ".5" gives 5000000.
    ''' </summary>
    Public Fraction As Integer
    Public ZoneHour As Integer
    Public ZoneMinute As Integer
    Public Zone As ParserTimeZone

    Private _text As Char()
    Private _end As Integer

    ''' <summary>
    ''' Parses length characters of text from start. Returns False when the text does not have the
    ''' form above or a value is out of range (month 1-12, day within the month, minute and second
    ''' 0-59, zone minute 0-59).
    ''' </summary>
    Public Function Parse(text As Char(), start As Integer, length As Integer) As Boolean
        _text = text
        _end = start + length
        Year = 0 : Month = 0 : Day = 0 : Hour = 0 : Minute = 0 : Second = 0 : Fraction = 0
        ZoneHour = 0 : ZoneMinute = 0 : Zone = ParserTimeZone.Unspecified

        Dim pos As Integer = start

        ' Date part: yyyy-MM-dd
        If Not ReadDigits(pos, 4, Year) OrElse Year < 1 Then Return False
        If Not ReadChar(pos, "-"c) Then Return False
        If Not ReadDigits(pos, 2, Month) OrElse Month < 1 OrElse Month > 12 Then Return False
        If Not ReadChar(pos, "-"c) Then Return False
        If Not ReadDigits(pos, 2, Day) OrElse Day < 1 OrElse Day > DateTime.DaysInMonth(Year, Month) Then Return False

        If Not ReadChar(pos, "T"c) Then Return False

        ' Time part: HH:mm:ss
        If Not ReadDigits(pos, 2, Hour) OrElse Hour > 24 Then Return False
        If Not ReadChar(pos, ":"c) Then Return False
        If Not ReadDigits(pos, 2, Minute) OrElse Minute > 59 Then Return False
        If Not ReadChar(pos, ":"c) Then Return False
        If Not ReadDigits(pos, 2, Second) OrElse Second > 59 Then Return False

        ' Fraction: only the first seven digits count, as a tick has seven decimal places.
        If pos < _end AndAlso _text(pos) = "."c Then
            pos += 1
            Dim digits As Integer = 0
            Do While pos < _end AndAlso IsDigit(_text(pos))
                If digits < 7 Then
                    Fraction = Fraction * 10 + (AscW(_text(pos)) - AscW("0"c))
                End If
                digits += 1
                pos += 1
            Loop
            If digits = 0 Then Return False
            Do While digits < 7
                Fraction *= 10
                digits += 1
            Loop
        End If

        If Hour = 24 AndAlso (Minute <> 0 OrElse Second <> 0 OrElse Fraction <> 0) Then Return False

        ' Zone
        If pos < _end Then
            Select Case _text(pos)
                Case "Z"c, "z"c
                    Zone = ParserTimeZone.Utc
                    pos += 1
                Case "+"c, "-"c
                    Zone = If(_text(pos) = "+"c, ParserTimeZone.LocalEastOfUtc, ParserTimeZone.LocalWestOfUtc)
                    pos += 1
                    If Not ReadDigits(pos, 2, ZoneHour) Then Return False
                    If pos < _end AndAlso _text(pos) = ":"c Then
                        pos += 1
                        If Not ReadDigits(pos, 2, ZoneMinute) Then Return False
                    ElseIf pos < _end AndAlso IsDigit(_text(pos)) Then
                        If Not ReadDigits(pos, 2, ZoneMinute) Then Return False
                    End If
                    If ZoneMinute > 59 Then Return False
            End Select
        End If

        ' Only white space may follow.
        Do While pos < _end
            If Not Char.IsWhiteSpace(_text(pos)) Then Return False
            pos += 1
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Reads exactly count decimal digits at pos into value and moves pos past them.
    ''' </summary>
    Private Function ReadDigits(ByRef pos As Integer, count As Integer, ByRef value As Integer) As Boolean
        If pos + count > _end Then Return False
        Dim result As Integer = 0
        For i As Integer = pos To pos + count - 1
            If Not IsDigit(_text(i)) Then Return False
            result = result * 10 + (AscW(_text(i)) - AscW("0"c))
        Next
        value = result
        pos += count
        Return True
    End Function

    Private Shared Function IsDigit(c As Char) As Boolean
        Return c >= "0"c AndAlso c <= "9"c
    End Function

    Private Function ReadChar(ByRef pos As Integer, expected As Char) As Boolean
        If pos >= _end OrElse _text(pos) <> expected Then Return False
        pos += 1
        Return True
    End Function
End Structure
