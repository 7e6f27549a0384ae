' Part of the stand-in for the SAP SOAP connector: the tables, batch-input recordings and batch
' sessions it keeps in DATAFOLDER/sap.json:
'   {"tables": {"ZDX_EMPLOYEE": {"fields": [{"Fieldname": "PERNR", "Type": "N", "Length": 8,
'      "Fieldtext": "Personnel number", "Key": true, "Decimals": 0}, ...], "rows": [{"PERNR": "00000001", ...}]}},
'    "recordings": {"ZDXEMP": [{"Command": "TRANSACTION", "Argument1": "ZDXEMP"}, {"Command": "SCREEN",
'      "Argument1": "SAPMZDXEMP", "Argument2": "0100"}, {"Command": "FIELD", "Argument1": "ZDX_EMPLOYEE-PERNR",
'      "Argument2": "[PERNR]"}, ...]},
'    "sessions": [...]}
' Types: C text, N digits (zero-padded), D date yyyyMMdd, T time HHmmss, P packed number (Decimals
' places), I integer. Length is the width of the field in a downloaded record; offsets follow the
' field order. Rows keep each value as its internal text (N padded, D yyyyMMdd, P "1234.50").
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' SapStore loads sap.json from the data folder and builds a SapTable for each table. Each field of
''' each row goes through Normalize, so a value that does not fit its field makes the constructor
''' throw. Recordings and sessions stay as JSON nodes. SapField turns text into its stored form
''' (Normalize), pads it to Length (Layout), or gives a Decimal for P and I (Typed). SapTable
''' matches field names ignoring case and anything up to a "~", and finds the first row that is
''' equal on all key fields. Save rewrites the whole file from the tables and copies of the
''' recordings and sessions.
''' </summary>
Public Class SapField
    Public Fieldname As String
    Public Type As String
    Public Length As Integer
    Public Decimals As Integer
    Public Fieldtext As String
    Public Key As Boolean

    Public ReadOnly Property IsNumeric As Boolean
        Get
            Return Type = "P" OrElse Type = "I"
        End Get
    End Property

    ''' <summary>
    ''' The internal text of a value sent by the program (a DataRow value as text, so dates and
    ''' numbers may come in the sender's culture). Throws FormatException when it does not fit.
    ''' </summary>
    Public Function Normalize(text As String) As String
        text = If(text, "")
        Select Case Type
            Case "N"
                Dim digits = text.Trim()
                If digits = "" Then Return New String("0"c, Length)
                If Not digits.All(Function(c) Char.IsDigit(c)) OrElse digits.TrimStart("0"c).Length > Length Then Throw New FormatException($"'{text}' is not a number of at most {Length} digits for {Fieldname}")
                Return digits.TrimStart("0"c).PadLeft(Length, "0"c)
            Case "D"
                Dim trimmed = text.Trim()
                If trimmed = "" OrElse trimmed = "00000000" Then Return "00000000"
                Dim parsed = Condition.ParseDate(trimmed)
                If parsed.HasValue Then Return parsed.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                Dim value As DateTime
                If DateTime.TryParse(trimmed, CultureInfo.InvariantCulture, DateTimeStyles.None, value) OrElse DateTime.TryParse(trimmed, CultureInfo.CurrentCulture, DateTimeStyles.None, value) Then Return value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                Throw New FormatException($"'{text}' is not a date for {Fieldname}")
            Case "T"
                Dim trimmed = text.Trim()
                If trimmed = "" Then Return "000000"
                Dim value As DateTime
                If DateTime.TryParseExact(trimmed, {"HHmmss", "HH:mm:ss", "HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Return value.ToString("HHmmss", CultureInfo.InvariantCulture)
                Throw New FormatException($"'{text}' is not a time for {Fieldname}")
            Case "P", "I"
                Dim trimmed = text.Trim()
                If trimmed = "" Then trimmed = "0"
                Dim number As Decimal
                If Not (Decimal.TryParse(trimmed, NumberStyles.Number, CultureInfo.InvariantCulture, number) OrElse Decimal.TryParse(trimmed, NumberStyles.Number, CultureInfo.CurrentCulture, number)) Then Throw New FormatException($"'{text}' is not a number for {Fieldname}")
                Dim result = If(Type = "I", Math.Round(number).ToString("0", CultureInfo.InvariantCulture), Math.Round(number, Decimals).ToString("F" & Decimals, CultureInfo.InvariantCulture))
                If result.Length > Length Then Throw New FormatException($"{text} does not fit the {Length} places of {Fieldname}")
                Return result
            Case Else
                If text.Length > Length Then Throw New FormatException($"'{text}' is longer than the {Length} characters of {Fieldname}")
                Return text
        End Select
    End Function

    ''' <summary>
    ''' The value laid out in its Length characters: text left-aligned, numbers right-aligned.
    ''' </summary>
    Public Function Layout(value As String) As String
        value = If(value, "")
        Select Case Type
            Case "P", "I" : value = If(value = "", "0", value).PadLeft(Length)
            Case "N" : value = value.PadLeft(Length, "0"c)
            Case "D" : If value = "" Then value = "00000000"
            Case "T" : If value = "" Then value = "000000"
        End Select
        Return value.PadRight(Length).Substring(0, Length)
    End Function

    ''' <summary>
    ''' The value for conditions: numbers for P and I, the internal text otherwise.
    ''' </summary>
    Public Function Typed(value As String) As Object
        If IsNumeric Then
            Dim number As Decimal
            If Decimal.TryParse(If(value, "0"), NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Return number
            Return 0D
        End If
        Return If(value, "")
    End Function
End Class

Public Class SapTable
    Public Name As String
    Public Fields As New List(Of SapField)
    Public Rows As New List(Of Dictionary(Of String, String))

    Public Function FindField(name As String) As SapField
        Dim bare = name.Trim()
        If bare.Contains("~") Then bare = bare.Substring(bare.IndexOf("~"c) + 1)
        Return Fields.FirstOrDefault(Function(f) String.Equals(f.Fieldname, bare, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function FindRow(values As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Return Rows.FirstOrDefault(Function(r) Fields.Where(Function(f) f.Key).All(Function(f) r(f.Fieldname) = values(f.Fieldname)))
    End Function

    Public Function KeyText(values As Dictionary(Of String, String)) As String
        Return String.Join(" ", Fields.Where(Function(f) f.Key).Select(Function(f) $"{f.Fieldname}={values(f.Fieldname)}"))
    End Function
End Class

Public Class SapStore

    Public ReadOnly Tables As New Dictionary(Of String, SapTable)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Recordings As JsonObject
    Public ReadOnly Sessions As JsonArray
    Private ReadOnly FilePath As String

    Public Sub New(dataFolder As String)
        FilePath = Path.Combine(dataFolder, "sap.json")
        If Not File.Exists(FilePath) Then Throw New FileNotFoundException($"No sap.json in {dataFolder}")
        Dim root = CType(JsonNode.Parse(File.ReadAllText(FilePath)), JsonObject)
        For Each pair In If(CType(root("tables"), JsonObject), New JsonObject)
            Dim table As New SapTable With {.Name = pair.Key.ToUpperInvariant()}
            For Each f In CType(pair.Value("fields"), JsonArray)
                table.Fields.Add(New SapField With {
                    .Fieldname = f("Fieldname").GetValue(Of String)().ToUpperInvariant(),
                    .Type = If(f("Type")?.GetValue(Of String)(), "C"),
                    .Length = f("Length").GetValue(Of Integer)(),
                    .Decimals = If(f("Decimals")?.GetValue(Of Integer)(), 0),
                    .Fieldtext = If(f("Fieldtext")?.GetValue(Of String)(), ""),
                    .Key = If(f("Key")?.GetValue(Of Boolean)(), False)})
            Next
            For Each r In If(CType(pair.Value("rows"), JsonArray), New JsonArray)
                Dim row As New Dictionary(Of String, String)
                For Each f In table.Fields
                    Dim node = r(f.Fieldname)
                    row(f.Fieldname) = f.Normalize(If(node Is Nothing, "", If(node.GetValueKind() = JsonValueKind.String, node.GetValue(Of String)(), node.ToJsonString())))
                Next
                table.Rows.Add(row)
            Next
            Tables(table.Name) = table
        Next
        Recordings = If(CType(root("recordings"), JsonObject), New JsonObject)
        Sessions = If(CType(root("sessions"), JsonArray), New JsonArray)
        root.Remove("recordings")
        root.Remove("sessions")
    End Sub

    Public Sub Save()
        Dim tables As New JsonObject
        For Each table In Me.Tables.Values
            Dim fields As New JsonArray
            For Each f In table.Fields
                fields.Add(New JsonObject From {
                    {"Fieldname", JsonValue.Create(f.Fieldname)}, {"Type", JsonValue.Create(f.Type)},
                    {"Length", JsonValue.Create(f.Length)}, {"Decimals", JsonValue.Create(f.Decimals)},
                    {"Fieldtext", JsonValue.Create(f.Fieldtext)}, {"Key", JsonValue.Create(f.Key)}})
            Next
            Dim rows As New JsonArray
            For Each r In table.Rows
                Dim row As New JsonObject
                For Each f In table.Fields
                    row(f.Fieldname) = r(f.Fieldname)
                Next
                rows.Add(row)
            Next
            tables(table.Name) = New JsonObject From {{"fields", fields}, {"rows", rows}}
        Next
        Dim root As New JsonObject From {
            {"tables", tables},
            {"recordings", Recordings.DeepClone()},
            {"sessions", Sessions.DeepClone()}}
        File.WriteAllText(FilePath, root.ToJsonString(Indented))
    End Sub

End Class
