' Part of the stand-in for the program's cloud API: the filter language of the Query header of
' /list, as the program builds it (View_Base.GetSSObjectKeysAsync and its callers), e.g.
'   "status" IN ['Active'] AND "PK" IN ['Org#1'] AND ( begins_with("SK", 'PTM') )
'   AND (  "owner" = 'u' OR "lastModifiedBy" = 'u'  ) AND "lastModifiedAt" >= '2024-01-01T00:00:00Z'
'   AND (contains("name", 'abc') or contains("name", 'ABC'))
'   AND contains("referencedObjects"."ssObjectKey", 'PTM#1')
' Grammar: expr := and {OR and}; and := not {AND not}; not := NOT not | primary;
' primary := '(' expr ')' | begins_with(path, value) | contains(path, value)
'          | value op value (op: = <> != < <= > >=) | value IN '[' value {, value} ']'.
' A path is one or more "double-quoted" (or bare) names joined by '.'; names match properties
' without regard to case. A value is a path, a 'single-quoted' string ('' for a quote), a number,
' true, false or null. A comparison with a missing attribute is false.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Turns a query string into a test over one stored item in two passes. Tokenize splits the text
''' into names, words, strings, numbers and symbols. A recursive-descent parser then walks that list
''' through the shared Position field, going from ParseOr through ParseAnd, ParseNot and
''' ParsePrimary down to ParseValue and ParsePath. Each parse step returns a closure rather than a
''' value, so no part of an item is read until the returned test runs, and OR and AND fold to the
''' left, so "a AND b AND c" becomes (a AND b) AND c. When the test runs, a path closure follows
''' properties through Resolve, and Compare decides how two values meet: two numbers compare
''' numerically, two date-shaped strings compare as instants only under an ordering operator, and
''' values of mixed kinds can only test equal or unequal. Parse throws FormatException when tokens
''' remain after the outer expression, and an IN list accepts parentheses as well as brackets.
''' </summary>
Public Class QueryFilter

    Private Enum Kind
        Name
        Word
        Text
        Number
        Symbol
    End Enum

    Private Class Token
        Public Property Kind As Kind
        Public Property Text As String
    End Class

    Private ReadOnly Tokens As List(Of Token)
    Private Position As Integer

    Private Sub New(tokens As List(Of Token))
        Me.Tokens = tokens
    End Sub

    ''' <summary>
    ''' Builds the test for one item; an empty query lets every item through. Throws
    ''' FormatException for text outside the grammar.
    ''' </summary>
    Public Shared Function Parse(query As String) As Func(Of JsonObject, Boolean)
        If String.IsNullOrWhiteSpace(query) Then Return Function(item) True
        Dim parser As New QueryFilter(Tokenize(query))
        Dim test = parser.ParseOr()
        If parser.Position < parser.Tokens.Count Then Throw New FormatException($"Unexpected '{parser.Tokens(parser.Position).Text}'")
        Return test
    End Function

#Region "Tokens"

    Private Shared Function Tokenize(text As String) As List(Of Token)
        Dim result As New List(Of Token)
        Dim i = 0
        While i < text.Length
            Dim c = text(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = """"c OrElse c = "'"c Then
                ' Quoted name or string; a doubled quote stands for one quote.
                Dim quote = c
                Dim sb As New StringBuilder
                i += 1
                Do
                    If i >= text.Length Then Throw New FormatException("Unterminated quote")
                    If text(i) = quote Then
                        If i + 1 < text.Length AndAlso text(i + 1) = quote Then
                            sb.Append(quote)
                            i += 2
                        Else
                            i += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(text(i))
                        i += 1
                    End If
                Loop
                result.Add(New Token With {.Kind = If(quote = """"c, Kind.Name, Kind.Text), .Text = sb.ToString()})
            ElseIf Char.IsDigit(c) OrElse (c = "-"c AndAlso i + 1 < text.Length AndAlso Char.IsDigit(text(i + 1))) Then
                Dim start = i
                i += 1
                While i < text.Length AndAlso (Char.IsDigit(text(i)) OrElse text(i) = "."c)
                    i += 1
                End While
                result.Add(New Token With {.Kind = Kind.Number, .Text = text.Substring(start, i - start)})
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                Dim start = i
                While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c)
                    i += 1
                End While
                result.Add(New Token With {.Kind = Kind.Word, .Text = text.Substring(start, i - start)})
            Else
                Dim two = If(i + 1 < text.Length, text.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" Then
                    result.Add(New Token With {.Kind = Kind.Symbol, .Text = two})
                    i += 2
                ElseIf "()[],.=<>".IndexOf(c) >= 0 Then
                    result.Add(New Token With {.Kind = Kind.Symbol, .Text = c.ToString()})
                    i += 1
                Else
                    Throw New FormatException($"Unexpected character '{c}'")
                End If
            End If
        End While
        Return result
    End Function

    Private Function Peek(Optional ahead As Integer = 0) As Token
        If Position + ahead < Tokens.Count Then Return Tokens(Position + ahead)
        Return Nothing
    End Function

    Private Function IsWord(word As String, Optional ahead As Integer = 0) As Boolean
        Dim t = Peek(ahead)
        Return t IsNot Nothing AndAlso t.Kind = Kind.Word AndAlso String.Equals(t.Text, word, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsSymbol(symbol As String, Optional ahead As Integer = 0) As Boolean
        Dim t = Peek(ahead)
        Return t IsNot Nothing AndAlso t.Kind = Kind.Symbol AndAlso t.Text = symbol
    End Function

    Private Sub Expect(symbol As String)
        If Not IsSymbol(symbol) Then Throw New FormatException($"Expected '{symbol}'")
        Position += 1
    End Sub

#End Region

#Region "Parser"

    Private Function ParseOr() As Func(Of JsonObject, Boolean)
        Dim left = ParseAnd()
        While IsWord("OR")
            Position += 1
            Dim a = left
            Dim b = ParseAnd()
            left = Function(item) a(item) OrElse b(item)
        End While
        Return left
    End Function

    Private Function ParseAnd() As Func(Of JsonObject, Boolean)
        Dim left = ParseNot()
        While IsWord("AND")
            Position += 1
            Dim a = left
            Dim b = ParseNot()
            left = Function(item) a(item) AndAlso b(item)
        End While
        Return left
    End Function

    Private Function ParseNot() As Func(Of JsonObject, Boolean)
        If IsWord("NOT") Then
            Position += 1
            Dim inner = ParseNot()
            Return Function(item) Not inner(item)
        End If
        Return ParsePrimary()
    End Function

    Private Function ParsePrimary() As Func(Of JsonObject, Boolean)
        If IsSymbol("(") Then
            Position += 1
            Dim inner = ParseOr()
            Expect(")")
            Return inner
        End If
        If (IsWord("begins_with") OrElse IsWord("contains")) AndAlso IsSymbol("(", 1) Then
            Dim name = Peek().Text.ToLowerInvariant()
            Position += 2
            Dim subject = ParseValue()
            Expect(",")
            Dim operand = ParseValue()
            Expect(")")
            If name = "begins_with" Then
                Return Function(item) BeginsWith(subject(item), operand(item))
            Else
                Return Function(item) Contains(subject(item), operand(item))
            End If
        End If
        Dim left = ParseValue()
        If IsWord("IN") Then
            Position += 1
            Dim closing As String
            If IsSymbol("[") Then
                closing = "]"
            ElseIf IsSymbol("(") Then
                closing = ")"
            Else
                Throw New FormatException("Expected '[' after IN")
            End If
            Position += 1
            Dim members As New List(Of Func(Of JsonObject, JsonNode))
            If Not IsSymbol(closing) Then
                members.Add(ParseValue())
                While IsSymbol(",")
                    Position += 1
                    members.Add(ParseValue())
                End While
            End If
            Expect(closing)
            Return Function(item)
                       Dim value = left(item)
                       Return members.Any(Function(m) Compare(value, m(item), "="))
                   End Function
        End If
        Dim t = Peek()
        If t Is Nothing OrElse t.Kind <> Kind.Symbol OrElse Not {"=", "<>", "!=", "<", "<=", ">", ">="}.Contains(t.Text) Then
            Throw New FormatException("Expected a comparison")
        End If
        Position += 1
        Dim op = t.Text
        Dim right = ParseValue()
        Return Function(item) Compare(left(item), right(item), op)
    End Function

    Private Function ParseValue() As Func(Of JsonObject, JsonNode)
        Dim t = Peek()
        If t Is Nothing Then Throw New FormatException("Unexpected end of query")
        Select Case t.Kind
            Case Kind.Text
                Position += 1
                Dim literal As JsonNode = JsonValue.Create(t.Text)
                Return Function(item) literal
            Case Kind.Number
                Position += 1
                Dim number = Double.Parse(t.Text, CultureInfo.InvariantCulture)
                Dim literal As JsonNode = JsonValue.Create(number)
                Return Function(item) literal
            Case Kind.Word
                Select Case t.Text.ToLowerInvariant()
                    Case "true", "false"
                        Position += 1
                        Dim literal As JsonNode = JsonValue.Create(t.Text.ToLowerInvariant() = "true")
                        Return Function(item) literal
                    Case "null"
                        Position += 1
                        Return Function(item) Nothing
                    Case "and", "or", "not", "in"
                        Throw New FormatException($"Unexpected '{t.Text}'")
                End Select
                Return ParsePath()
            Case Kind.Name
                Return ParsePath()
            Case Else
                Throw New FormatException($"Unexpected '{t.Text}'")
        End Select
    End Function

    Private Function ParsePath() As Func(Of JsonObject, JsonNode)
        Dim names As New List(Of String) From {Peek().Text}
        Position += 1
        While IsSymbol(".") AndAlso Peek(1) IsNot Nothing AndAlso (Peek(1).Kind = Kind.Name OrElse Peek(1).Kind = Kind.Word)
            names.Add(Peek(1).Text)
            Position += 2
        End While
        Return Function(item) Resolve(item, names)
    End Function

#End Region

#Region "Evaluation"

    ''' <summary>
    ''' Follows the names from the item. The program keeps a key reference as {"kdv": "key"}, and
    ''' the query asks for it as "ssObjectKey": that name reads the kdv text.
    ''' </summary>
    Private Shared Function Resolve(item As JsonObject, names As List(Of String)) As JsonNode
        Dim node As JsonNode = item
        For Each name In names
            Dim obj = TryCast(node, JsonObject)
            If obj Is Nothing Then Return Nothing
            Dim child = GetNode(obj, name)
            If child Is Nothing AndAlso String.Equals(name, "ssObjectKey", StringComparison.OrdinalIgnoreCase) Then child = GetNode(obj, "kdv")
            node = child
        Next
        Return node
    End Function

    Private Shared Function StringOf(node As JsonNode) As String
        If TypeOf node IsNot JsonValue Then Return Nothing
        Dim text As String = Nothing
        If node.AsValue().TryGetValue(Of String)(text) Then Return text
        Return Nothing
    End Function

    Private Shared Function NumberOf(node As JsonNode, ByRef number As Double) As Boolean
        If TypeOf node IsNot JsonValue Then Return False
        Return node.AsValue().TryGetValue(Of Double)(number)
    End Function

    Private Shared Function BeginsWith(subject As JsonNode, operand As JsonNode) As Boolean
        Dim s = StringOf(subject)
        Dim p = StringOf(operand)
        Return s IsNot Nothing AndAlso p IsNot Nothing AndAlso s.StartsWith(p, StringComparison.Ordinal)
    End Function

    Private Shared Function Contains(subject As JsonNode, operand As JsonNode) As Boolean
        If TypeOf subject Is JsonArray Then
            Return CType(subject, JsonArray).Any(Function(element) Compare(element, operand, "="))
        End If
        Dim s = StringOf(subject)
        Dim p = StringOf(operand)
        Return s IsNot Nothing AndAlso p IsNot Nothing AndAlso s.IndexOf(p, StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>
    ''' Numbers compare as numbers, strings that both read as dates compare as instants, other
    ''' strings compare ordinally; anything missing compares false.
    ''' </summary>
    Private Shared Function Compare(a As JsonNode, b As JsonNode, op As String) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Dim order As Integer
        Dim x, y As Double
        Dim sa = StringOf(a)
        Dim sb = StringOf(b)
        If sa Is Nothing AndAlso sb Is Nothing AndAlso NumberOf(a, x) AndAlso NumberOf(b, y) Then
            order = x.CompareTo(y)
        ElseIf sa IsNot Nothing AndAlso sb IsNot Nothing Then
            Dim da, db As DateTimeOffset
            If op <> "=" AndAlso op <> "<>" AndAlso op <> "!=" AndAlso LooksLikeDate(sa) AndAlso LooksLikeDate(sb) AndAlso TryParseDate(sa, da) AndAlso TryParseDate(sb, db) Then
                order = da.CompareTo(db)
            Else
                order = String.CompareOrdinal(sa, sb)
            End If
        Else
            order = If(ToJson(a) = ToJson(b), 0, 1)
            If op <> "=" AndAlso op <> "<>" AndAlso op <> "!=" Then Return False
        End If
        Select Case op
            Case "=" : Return order = 0
            Case "<>", "!=" : Return order <> 0
            Case "<" : Return order < 0
            Case "<=" : Return order <= 0
            Case ">" : Return order > 0
            Case ">=" : Return order >= 0
        End Select
        Return False
    End Function

    Private Shared Function LooksLikeDate(text As String) As Boolean
        Return text.Length >= 10 AndAlso Char.IsDigit(text(0)) AndAlso Char.IsDigit(text(3)) AndAlso text(4) = "-"c
    End Function

#End Region

End Class
