' Part of the stand-in for the SuccessFactors OData server: the entity definitions it keeps
' (DATAFOLDER/schema.json) and the records of each entity set (DATAFOLDER/<EntitySet>.json), with
' the conversions between stored JSON, typed values and the V2 / V4 wire forms.
' schema.json: {"namespace": "SFOData", "entitySets": [{"name": "User", "label": "User",
'   "key": ["userId"], "properties": [{"name": "userId", "type": "Edm.String", "maxLength": 100,
'   "label": "User ID", "required": true, "upsertable": true}, ...]}]}
' Types: Edm.String, Edm.Boolean, Edm.Byte/Int16/Int32/Int64, Edm.Decimal (precision, scale),
' Edm.Double, Edm.DateTime, Edm.DateTimeOffset, Edm.Date; anything else is kept as text.
' Record files hold a JSON array of objects; dates are stored as ISO 8601 text (UTC).
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Class ODataProperty
    Public Name As String
    Public Type As String
    Public Label As String
    Public MaxLength As Integer?
    Public Precision As Integer?
    Public Scale As Integer?
    Public Required As Boolean
    Public Upsertable As Boolean = True
    Public Filterable As Boolean = True

    Public ReadOnly Property IsDate As Boolean
        Get
            Return Type = "Edm.DateTime" OrElse Type = "Edm.DateTimeOffset" OrElse Type = "Edm.Date"
        End Get
    End Property

    Public ReadOnly Property IsInteger As Boolean
        Get
            Return Type = "Edm.Byte" OrElse Type = "Edm.Int16" OrElse Type = "Edm.Int32" OrElse Type = "Edm.Int64"
        End Get
    End Property

    ''' <summary>
    ''' A value as the record keeps it (String, Long, Decimal, Double, Boolean, UTC DateTime or
    ''' Nothing) from JSON; text is read the way FromText reads it.
    ''' </summary>
    Public Function FromJson(node As JsonNode) As Object
        If node Is Nothing Then Return Nothing
        Select Case node.GetValueKind()
            Case JsonValueKind.Null : Return Nothing
            Case JsonValueKind.String : Return FromText(node.GetValue(Of String)())
            Case JsonValueKind.True, JsonValueKind.False : Return FromText(If(node.GetValue(Of Boolean)(), "true", "false"))
            Case JsonValueKind.Number : Return FromText(node.ToJsonString(Relaxed))
        End Select
        Throw New FormatException($"Property {Name} takes a single value, not {node.GetValueKind()}")
    End Function

    ''' <summary>
    ''' Throws FormatException when the text is not a value of the property's type.
    ''' </summary>
    Public Function FromText(text As String) As Object
        If text Is Nothing Then Return Nothing
        If IsDate Then
            If text.Trim() = "" Then Return Nothing
            Dim parsed = Condition.ParseDate(text)
            If Not parsed.HasValue Then Throw New FormatException($"'{text}' is not a date for property {Name}")
            Return parsed.Value
        End If
        If IsInteger Then
            If text.Trim() = "" Then Return Nothing
            Dim number As Long
            If Not Long.TryParse(text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then Throw New FormatException($"'{text}' is not a whole number for property {Name}")
            Return number
        End If
        Select Case Type
            Case "Edm.Decimal"
                If text.Trim() = "" Then Return Nothing
                Dim number As Decimal
                If Not Decimal.TryParse(text.Trim().TrimEnd("M"c, "m"c), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Throw New FormatException($"'{text}' is not a number for property {Name}")
                Return number
            Case "Edm.Double", "Edm.Single"
                If text.Trim() = "" Then Return Nothing
                Dim number As Double
                If Not Double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Throw New FormatException($"'{text}' is not a number for property {Name}")
                Return number
            Case "Edm.Boolean"
                Select Case text.Trim().ToLowerInvariant()
                    Case "true", "1", "x" : Return True
                    Case "false", "0" : Return False
                    Case "" : Return Nothing
                End Select
                Throw New FormatException($"'{text}' is not true or false for property {Name}")
        End Select
        If MaxLength.HasValue AndAlso text.Length > MaxLength.Value Then Throw New FormatException($"Property {Name} takes at most {MaxLength.Value} characters")
        Return text
    End Function

    ''' <summary>
    ''' The stored JSON form: dates as ISO 8601 UTC text, numbers and booleans as JSON.
    ''' </summary>
    Public Function ToStored(value As Object) As JsonNode
        If value Is Nothing Then Return Nothing
        If TypeOf value Is DateTime Then Return JsonValue.Create(CDate(value).ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture))
        Return ToV4(value)
    End Function

    ''' <summary>
    ''' OData V2 JSON: Int64 and Decimal as text, dates as "/Date(ms)/" ("/Date(ms+0000)/" for
    ''' DateTimeOffset).
    ''' </summary>
    Public Function ToV2(value As Object) As JsonNode
        If value Is Nothing Then Return Nothing
        If TypeOf value Is DateTime Then
            Dim ms = CLng((CDate(value) - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds)
            Return JsonValue.Create($"/Date({ms}{If(Type = "Edm.DateTimeOffset", "+0000", "")})/")
        End If
        If Type = "Edm.Int64" OrElse TypeOf value Is Decimal Then Return JsonValue.Create(Condition.AsText(value))
        Return ToV4(value)
    End Function

    ''' <summary>
    ''' OData V4 JSON: numbers as JSON numbers, Edm.Date as yyyy-MM-dd, other dates as ISO 8601 UTC.
    ''' </summary>
    Public Function ToV4(value As Object) As JsonNode
        If value Is Nothing Then Return Nothing
        If TypeOf value Is DateTime Then
            If Type = "Edm.Date" Then Return JsonValue.Create(CDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            Return JsonValue.Create(CDate(value).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture))
        End If
        If TypeOf value Is Long Then Return JsonValue.Create(CLng(value))
        If TypeOf value Is Decimal Then Return JsonValue.Create(CDec(value))
        ' From its shortest round-trip text: System.Text.Json on .NET Framework writes a Double
        ' with 17 digits (0.8 as 0.80000000000000004).
        If TypeOf value Is Double Then Return JsonNode.Parse(CDbl(value).ToString("R", CultureInfo.InvariantCulture))
        If TypeOf value Is Boolean Then Return JsonValue.Create(CBool(value))
        Return JsonValue.Create(CStr(value))
    End Function
End Class

Public Class ODataEntitySet
    Public Name As String
    Public Label As String
    Public Key As New List(Of String)
    Public Properties As New List(Of ODataProperty)

    Public Function FindProperty(name As String) As ODataProperty
        Return Properties.FirstOrDefault(Function(x) x.Name = name)
    End Function

    ''' <summary>
    ''' "User/userId=u1" (several key values joined with commas), the form of an upsert answer's key.
    ''' </summary>
    Public Function KeyText(record As Dictionary(Of String, Object)) As String
        Return Name & "/" & String.Join(",", Key.Select(Function(k) k & "=" & Condition.AsText(If(record.ContainsKey(k), record(k), Nothing))))
    End Function

    Public Function SameKey(a As Dictionary(Of String, Object), b As Dictionary(Of String, Object)) As Boolean
        Return Key.All(Function(k) a.ContainsKey(k) AndAlso b.ContainsKey(k) AndAlso a(k) IsNot Nothing AndAlso b(k) IsNot Nothing AndAlso Condition.CompareValues(a(k), b(k)) = 0)
    End Function
End Class

Public Class ODataStore

    Public ReadOnly [Namespace] As String
    Public ReadOnly EntitySets As New List(Of ODataEntitySet)
    Private ReadOnly DataFolder As String

    Public Sub New(dataFolder As String)
        Me.DataFolder = dataFolder
        Dim schemaFile = Path.Combine(dataFolder, "schema.json")
        If Not File.Exists(schemaFile) Then Throw New FileNotFoundException($"No schema.json in {dataFolder}")
        Dim schema = CType(JsonNode.Parse(File.ReadAllText(schemaFile)), JsonObject)
        [Namespace] = If(schema("namespace")?.GetValue(Of String)(), "SFOData")
        For Each setNode In CType(schema("entitySets"), JsonArray)
            Dim entitySet As New ODataEntitySet With {
                .Name = setNode("name").GetValue(Of String)(),
                .Label = setNode("label")?.GetValue(Of String)()}
            For Each k In CType(setNode("key"), JsonArray)
                entitySet.Key.Add(k.GetValue(Of String)())
            Next
            For Each p In CType(setNode("properties"), JsonArray)
                entitySet.Properties.Add(New ODataProperty With {
                    .Name = p("name").GetValue(Of String)(),
                    .Type = If(p("type")?.GetValue(Of String)(), "Edm.String"),
                    .Label = p("label")?.GetValue(Of String)(),
                    .MaxLength = p("maxLength")?.GetValue(Of Integer)(),
                    .Precision = p("precision")?.GetValue(Of Integer)(),
                    .Scale = p("scale")?.GetValue(Of Integer)(),
                    .Required = If(p("required")?.GetValue(Of Boolean)(), False),
                    .Upsertable = If(p("upsertable")?.GetValue(Of Boolean)(), True),
                    .Filterable = If(p("filterable")?.GetValue(Of Boolean)(), True)})
            Next
            If entitySet.Key.Count = 0 OrElse entitySet.Key.Any(Function(k) entitySet.FindProperty(k) Is Nothing) Then Throw New InvalidDataException($"Entity set {entitySet.Name} needs key properties that it declares")
            EntitySets.Add(entitySet)
        Next
    End Sub

    Public Function FindSet(name As String) As ODataEntitySet
        Return EntitySets.FirstOrDefault(Function(x) x.Name = name)
    End Function

    Public Function Load(entitySet As ODataEntitySet) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Dim file = Path.Combine(DataFolder, entitySet.Name & ".json")
        If Not IO.File.Exists(file) Then Return result
        For Each node In CType(JsonNode.Parse(IO.File.ReadAllText(file)), JsonArray)
            Dim record As New Dictionary(Of String, Object)
            For Each p In entitySet.Properties
                record(p.Name) = p.FromJson(node(p.Name))
            Next
            result.Add(record)
        Next
        Return result
    End Function

    Public Sub Save(entitySet As ODataEntitySet, records As List(Of Dictionary(Of String, Object)))
        Dim array As New JsonArray
        For Each record In records
            Dim obj As New JsonObject
            For Each p In entitySet.Properties
                obj(p.Name) = p.ToStored(If(record.ContainsKey(p.Name), record(p.Name), Nothing))
            Next
            array.Add(obj)
        Next
        IO.File.WriteAllText(Path.Combine(DataFolder, entitySet.Name & ".json"), array.ToJsonString(Indented))
    End Sub

End Class
