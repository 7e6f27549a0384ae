' Part of the stand-ins for the SuccessFactors OData and SAP SOAP servers: the row conditions both
' take, an OData $filter ("(Amount gt 10) and (Status eq 'A')") and the WHERE text of an SAP read
' ("MATNR = 'X' AND ( WERKS LIKE '10%' )"). One grammar covers both:
'   condition := term (OR term)* ; term := factor (AND factor)* ; factor := NOT factor | ( condition ) | test
'   test := value op value | value [NOT] LIKE 'pattern' | value [NOT] IN ( value, ... )
'         | value [NOT] BETWEEN value AND value | value IS [NOT] NULL | function(value, ...)
'   op := eq ne gt ge lt le (any case) or = <> != > >= < <=
'   value := name | 'text' ('' for a quote) | number | true | false | null
'          | datetime'...' | datetimeoffset'...' | guid'...' | an unquoted ISO date
'   functions: startswith, endswith, contains, substringof, tolower, toupper, trim, length
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Condition

    Private ReadOnly Kind As String
    Private ReadOnly Text As String
    Private ReadOnly Literal As Object
    Private ReadOnly Parts As New List(Of Condition)

    Private Sub New(kind As String, Optional text As String = Nothing, Optional literal As Object = Nothing)
        Me.Kind = kind
        Me.Text = text
        Me.Literal = literal
    End Sub

    ''' <summary>
    ''' The names the condition reads, so a caller can reject unknown ones before evaluating.
    ''' </summary>
    Public Function Names() As List(Of String)
        Dim result As New List(Of String)
        If Kind = "name" Then result.Add(Text)
        For Each part In Parts
            result.AddRange(part.Names())
        Next
        Return result.Distinct().ToList()
    End Function

    ''' <summary>
    ''' Throws FormatException with a readable message when the text does not parse.
    ''' </summary>
    Public Shared Function Parse(text As String) As Condition
        Dim parser As New ConditionParser(Tokenize(text))
        Dim result = parser.ParseOr()
        If Not parser.AtEnd Then Throw New FormatException($"Unexpected '{parser.Peek().Text}' in condition: {text}")
        Return result
    End Function

    Public Function Matches(valueOf As Func(Of String, Object)) As Boolean
        Return AsBoolean(Evaluate(valueOf))
    End Function

    Private Function Evaluate(valueOf As Func(Of String, Object)) As Object
        Select Case Kind
            Case "literal" : Return Literal
            Case "name" : Return valueOf(Text)
            Case "or" : Return AsBoolean(Parts(0).Evaluate(valueOf)) OrElse AsBoolean(Parts(1).Evaluate(valueOf))
            Case "and" : Return AsBoolean(Parts(0).Evaluate(valueOf)) AndAlso AsBoolean(Parts(1).Evaluate(valueOf))
            Case "not" : Return Not AsBoolean(Parts(0).Evaluate(valueOf))
            Case "compare"
                Dim left = Parts(0).Evaluate(valueOf)
                Dim right = Parts(1).Evaluate(valueOf)
                If Text = "eq" OrElse Text = "ne" Then
                    Dim same = If(left Is Nothing OrElse right Is Nothing, left Is Nothing AndAlso right Is Nothing, CompareValues(left, right) = 0)
                    Return If(Text = "eq", same, Not same)
                End If
                If left Is Nothing OrElse right Is Nothing Then Return False
                Dim order = CompareValues(left, right)
                Select Case Text
                    Case "gt" : Return order > 0
                    Case "ge" : Return order >= 0
                    Case "lt" : Return order < 0
                    Case Else : Return order <= 0
                End Select
            Case "like"
                Dim value = Parts(0).Evaluate(valueOf)
                Dim pattern = AsText(Parts(1).Evaluate(valueOf))
                Dim expression = "^" & Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") & "$"
                Return value IsNot Nothing AndAlso Regex.IsMatch(AsText(value).TrimEnd(), expression, RegexOptions.Singleline)
            Case "in"
                Dim value = Parts(0).Evaluate(valueOf)
                Return Parts.Skip(1).Any(Function(x)
                                             Dim other = x.Evaluate(valueOf)
                                             Return value IsNot Nothing AndAlso other IsNot Nothing AndAlso CompareValues(value, other) = 0
                                         End Function)
            Case "between"
                Dim value = Parts(0).Evaluate(valueOf)
                Dim low = Parts(1).Evaluate(valueOf)
                Dim high = Parts(2).Evaluate(valueOf)
                If value Is Nothing OrElse low Is Nothing OrElse high Is Nothing Then Return False
                Return CompareValues(value, low) >= 0 AndAlso CompareValues(value, high) <= 0
            Case "isnull"
                Dim value = Parts(0).Evaluate(valueOf)
                ' Here a value that is empty or only blanks also counts as null, unlike SQL, where
                ' IS NULL holds only when the value is missing; a blank text field therefore
                ' matches IS NULL and fails IS NOT NULL.
                Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Trim() = "")
            Case "call"
                Dim args = Parts.Select(Function(x) x.Evaluate(valueOf)).ToList()
                Return CallFunction(Text, args)
        End Select
        Throw New InvalidOperationException(Kind)
    End Function

    Private Shared Function CallFunction(name As String, args As List(Of Object)) As Object
        Dim need = Sub(count As Integer)
                       If args.Count <> count Then Throw New FormatException($"{name} takes {count} argument(s)")
                   End Sub
        Select Case name
            Case "startswith" : need(2) : Return args(0) IsNot Nothing AndAlso AsText(args(0)).StartsWith(AsText(args(1)), StringComparison.Ordinal)
            Case "endswith" : need(2) : Return args(0) IsNot Nothing AndAlso AsText(args(0)).EndsWith(AsText(args(1)), StringComparison.Ordinal)
            Case "contains" : need(2) : Return args(0) IsNot Nothing AndAlso AsText(args(0)).Contains(AsText(args(1)))
            Case "substringof" : need(2) : Return args(1) IsNot Nothing AndAlso AsText(args(1)).Contains(AsText(args(0)))
            Case "tolower" : need(1) : Return If(args(0) Is Nothing, Nothing, AsText(args(0)).ToLowerInvariant())
            Case "toupper" : need(1) : Return If(args(0) Is Nothing, Nothing, AsText(args(0)).ToUpperInvariant())
            Case "trim" : need(1) : Return If(args(0) Is Nothing, Nothing, AsText(args(0)).Trim())
            ' The length is returned as a Decimal here, whereas OData's length function gives an
            ' Edm.Int32; because CompareValues turns both sides into Decimal, comparing it with a
            ' number literal gives the same result.
            Case "length" : need(1) : Return If(args(0) Is Nothing, Nothing, CType(CDec(AsText(args(0)).Length), Object))
        End Select
        Throw New FormatException($"Unknown function {name}")
    End Function

    Private Shared Function AsBoolean(value As Object) As Boolean
        If TypeOf value Is Boolean Then Return CBool(value)
        Throw New FormatException("The condition does not give true or false")
    End Function

    Public Shared Function AsText(value As Object) As String
        If value Is Nothing Then Return ""
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf value Is Decimal Then Return CDec(value).ToString(CultureInfo.InvariantCulture)
        If TypeOf value Is Double Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Dates with dates, numbers with numbers, booleans with booleans; a text side is converted to
    ''' the other side's kind when it can be, else both are compared as text (ordinal).
    ''' </summary>
    Public Shared Function CompareValues(left As Object, right As Object) As Integer
        If TypeOf left Is DateTime OrElse TypeOf right Is DateTime Then
            Dim l, r As DateTime
            If TryDate(left, l) AndAlso TryDate(right, r) Then Return l.CompareTo(r)
        End If
        If IsNumber(left) OrElse IsNumber(right) Then
            Dim l, r As Decimal
            If TryNumber(left, l) AndAlso TryNumber(right, r) Then Return l.CompareTo(r)
        End If
        If TypeOf left Is Boolean AndAlso TypeOf right Is Boolean Then Return CBool(left).CompareTo(CBool(right))
        Return String.CompareOrdinal(AsText(left), AsText(right))
    End Function

    Private Shared Function IsNumber(value As Object) As Boolean
        Return TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Long OrElse TypeOf value Is Integer
    End Function

    Private Shared Function TryNumber(value As Object, ByRef result As Decimal) As Boolean
        If IsNumber(value) Then result = Convert.ToDecimal(value) : Return True
        If TypeOf value Is String Then Return Decimal.TryParse(CStr(value).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result)
        Return False
    End Function

    Private Shared Function TryDate(value As Object, ByRef result As DateTime) As Boolean
        If TypeOf value Is DateTime Then result = CDate(value) : Return True
        If TypeOf value Is String Then
            Dim parsed = ParseDate(CStr(value))
            If parsed.HasValue Then result = parsed.Value : Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads "/Date(ms)/", "/Date(ms+0100)/", ISO 8601 with or without time and zone, and
    ''' yyyyMMdd; the result is UTC. Nothing when the text is none of these.
    ''' </summary>
    Public Shared Function ParseDate(text As String) As DateTime?
        If text Is Nothing Then Return Nothing
        text = text.Trim()
        Dim m = Regex.Match(text, "^/Date\((-?\d+)([+-]\d{4})?\)/$")
        If m.Success Then
            Return New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(Long.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture))
        End If
        Dim result As DateTime
        If Regex.IsMatch(text, "^\d{8}$") AndAlso DateTime.TryParseExact(text, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, result) Then Return result
        If Regex.IsMatch(text, "^\d{4}-\d{2}-\d{2}") AndAlso DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, result) Then Return result
        Return Nothing
    End Function

    Private Shared Function Tokenize(text As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i = 0
        Do While i < text.Length
            Dim c = text(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "'"c Then
                Dim value = ReadQuoted(text, i)
                tokens.Add(New Token With {.Kind = "literal", .Text = value, .Value = value})
            ElseIf "(),".Contains(c) Then
                tokens.Add(New Token With {.Kind = "symbol", .Text = c.ToString()})
                i += 1
            ElseIf "=<>!".Contains(c) Then
                Dim symbol = c.ToString()
                If i + 1 < text.Length AndAlso "=>".Contains(text(i + 1)) AndAlso c <> "="c Then symbol &= text(i + 1)
                i += symbol.Length
                Dim op = Select1(symbol)
                If op Is Nothing Then Throw New FormatException($"Unknown operator {symbol}")
                tokens.Add(New Token With {.Kind = "op", .Text = op})
            Else
                Dim start = i
                Dim dateMatch = Regex.Match(text.Substring(i), "^\d{4}-\d{2}-\d{2}(T[0-9:.]+(Z|[+-]\d{2}:\d{2})?)?")
                If dateMatch.Success Then
                    i += dateMatch.Length
                    tokens.Add(New Token With {.Kind = "literal", .Text = dateMatch.Value, .Value = ParseDate(dateMatch.Value).Value})
                    Continue Do
                End If
                If (c = "-"c OrElse c = "+"c) AndAlso i + 1 < text.Length AndAlso Char.IsDigit(text(i + 1)) Then i += 1
                Do While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse "_/~.$".Contains(text(i)))
                    i += 1
                Loop
                If i = start Then Throw New FormatException($"Unexpected character '{c}' in condition")
                Dim word = text.Substring(start, i - start)
                Dim lower = word.ToLowerInvariant()
                If i < text.Length AndAlso text(i) = "'"c AndAlso (lower = "datetime" OrElse lower = "datetimeoffset" OrElse lower = "guid" OrElse lower = "time") Then
                    Dim inner = ReadQuoted(text, i)
                    Dim value As Object = inner
                    If lower.StartsWith("datetime") Then
                        Dim parsed = ParseDate(inner)
                        If Not parsed.HasValue Then Throw New FormatException($"Invalid {word} literal '{inner}'")
                        value = parsed.Value
                    End If
                    tokens.Add(New Token With {.Kind = "literal", .Text = word & "'" & inner & "'", .Value = value})
                    Continue Do
                End If
                Dim number As Decimal
                If Char.IsDigit(word(0)) OrElse (word.Length > 1 AndAlso "-+".Contains(word(0))) Then
                    Dim digits = word.TrimEnd("M"c, "m"c, "L"c, "l"c, "D"c, "d"c, "F"c, "f"c)
                    If Decimal.TryParse(digits, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                        tokens.Add(New Token With {.Kind = "literal", .Text = word, .Value = number})
                        Continue Do
                    End If
                End If
                Select Case lower
                    Case "true", "false"
                        tokens.Add(New Token With {.Kind = "literal", .Text = word, .Value = (lower = "true")})
                    Case "null"
                        tokens.Add(New Token With {.Kind = "null", .Text = word})
                    Case "and", "or", "not", "like", "in", "between", "is"
                        tokens.Add(New Token With {.Kind = lower, .Text = word})
                    Case Else
                        Dim op = Select1(lower)
                        If op IsNot Nothing Then
                            tokens.Add(New Token With {.Kind = "op", .Text = op})
                        Else
                            tokens.Add(New Token With {.Kind = "name", .Text = word})
                        End If
                End Select
            End If
        Loop
        Return tokens
    End Function

    Private Shared Function Select1(op As String) As String
        Select Case op.ToLowerInvariant()
            Case "eq", "=" : Return "eq"
            Case "ne", "<>", "!=" : Return "ne"
            Case "gt", ">" : Return "gt"
            Case "ge", ">=" : Return "ge"
            Case "lt", "<" : Return "lt"
            Case "le", "<=" : Return "le"
        End Select
        Return Nothing
    End Function

    Private Shared Function ReadQuoted(text As String, ByRef i As Integer) As String
        Dim value As New StringBuilder
        i += 1
        Do
            If i >= text.Length Then Throw New FormatException("Unclosed quote in condition")
            If text(i) = "'"c Then
                If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                    value.Append("'"c)
                    i += 2
                Else
                    i += 1
                    Exit Do
                End If
            Else
                value.Append(text(i))
                i += 1
            End If
        Loop
        Return value.ToString()
    End Function

    Private Class Token
        Public Kind As String
        Public Text As String
        Public Value As Object
    End Class

    Private Class ConditionParser
        Private ReadOnly Tokens As List(Of Token)
        Private Position As Integer

        Public Sub New(tokens As List(Of Token))
            Me.Tokens = tokens
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return Position >= Tokens.Count
            End Get
        End Property

        Public Function Peek() As Token
            If AtEnd Then Return New Token With {.Kind = "end", .Text = "end of text"}
            Return Tokens(Position)
        End Function

        Private Function Take(kind As String, Optional text As String = Nothing) As Boolean
            Dim t = Peek()
            If t.Kind = kind AndAlso (text Is Nothing OrElse t.Text = text) Then
                Position += 1
                Return True
            End If
            Return False
        End Function

        Private Sub Expect(kind As String, Optional text As String = Nothing)
            If Not Take(kind, text) Then Throw New FormatException($"Expected {If(text, kind)} but found '{Peek().Text}'")
        End Sub

        Public Function ParseOr() As Condition
            Dim left = ParseAnd()
            Do While Take("or")
                Dim node As New Condition("or")
                node.Parts.Add(left)
                node.Parts.Add(ParseAnd())
                left = node
            Loop
            Return left
        End Function

        Private Function ParseAnd() As Condition
            Dim left = ParseFactor()
            Do While Take("and")
                Dim node As New Condition("and")
                node.Parts.Add(left)
                node.Parts.Add(ParseFactor())
                left = node
            Loop
            Return left
        End Function

        Private Function ParseFactor() As Condition
            If Take("not") Then
                Dim node As New Condition("not")
                node.Parts.Add(ParseFactor())
                Return node
            End If
            If Take("symbol", "(") Then
                Dim inner = ParseOr()
                Expect("symbol", ")")
                Return inner
            End If
            Return ParseTest()
        End Function

        Private Function ParseTest() As Condition
            Dim left = ParseValue()
            Dim negate = Take("not")
            Dim node As Condition
            Dim t = Peek()
            If t.Kind = "op" AndAlso Not negate Then
                Position += 1
                node = New Condition("compare", t.Text)
                node.Parts.Add(left)
                node.Parts.Add(ParseValue())
                Return node
            ElseIf Take("like") Then
                node = New Condition("like")
                node.Parts.Add(left)
                node.Parts.Add(ParseValue())
            ElseIf Take("in") Then
                node = New Condition("in")
                node.Parts.Add(left)
                Expect("symbol", "(")
                Do
                    node.Parts.Add(ParseValue())
                Loop While Take("symbol", ",")
                Expect("symbol", ")")
            ElseIf Take("between") Then
                node = New Condition("between")
                node.Parts.Add(left)
                node.Parts.Add(ParseValue())
                Expect("and")
                node.Parts.Add(ParseValue())
            ElseIf Not negate AndAlso Take("is") Then
                Dim negated = Take("not")
                Expect("null")
                node = New Condition("isnull")
                node.Parts.Add(left)
                If Not negated Then Return node
                Dim notNode As New Condition("not")
                notNode.Parts.Add(node)
                Return notNode
            ElseIf left.Kind = "call" AndAlso Not negate Then
                Return left
            Else
                Throw New FormatException($"Expected an operator after {left.Text} but found '{t.Text}'")
            End If
            If Not negate Then Return node
            Dim result As New Condition("not")
            result.Parts.Add(node)
            Return result
        End Function

        Private Function ParseValue() As Condition
            Dim t = Peek()
            Select Case t.Kind
                Case "literal"
                    Position += 1
                    Return New Condition("literal", t.Text, t.Value)
                Case "null"
                    Position += 1
                    Return New Condition("literal", "null", Nothing)
                Case "name"
                    Position += 1
                    If Take("symbol", "(") Then
                        Dim node As New Condition("call", t.Text.ToLowerInvariant())
                        If Not Take("symbol", ")") Then
                            Do
                                node.Parts.Add(ParseValue())
                            Loop While Take("symbol", ",")
                            Expect("symbol", ")")
                        End If
                        Return node
                    End If
                    Return New Condition("name", t.Text)
            End Select
            Throw New FormatException($"Expected a name or a value but found '{t.Text}'")
        End Function
    End Class

End Class
