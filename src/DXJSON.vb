Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization.Metadata

''' <summary>
''' JSON helpers on System.Text.Json. Every object of the program is written and read with the
''' same options: camelCase property names (read back in any casing, as the cloud answers with
''' "name", "lastModifiedAt", ...), and the JsonPolymorphic/JsonDerivedType classes carry a "$type"
''' discriminator for every concrete subclass, named after the class as the listed entries are.
''' </summary>
Public Module DXJSON

    Private ReadOnly Options As JsonSerializerOptions = CreateOptions()

    Private Function CreateOptions() As JsonSerializerOptions
        Dim Resolver As New DefaultJsonTypeInfoResolver()
        Resolver.Modifiers.Add(AddressOf AddAllDerivedTypes)
        Return New JsonSerializerOptions With {
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .PropertyNameCaseInsensitive = True,
            .TypeInfoResolver = Resolver
        }
    End Function

    ''' <summary>
    ''' A base class marked with JsonPolymorphic or JsonDerivedType gets every concrete subclass in
    ''' its assembly as a derived type, with the class name as discriminator, e.g. BLT_Excel in a
    ''' List(Of _BL_GENERICITem_BaseClass) is written with "$type":"BLT_Excel".
    ''' </summary>
    Private Sub AddAllDerivedTypes(Info As JsonTypeInfo)
        If Info.PolymorphismOptions Is Nothing Then Return
        Info.PolymorphismOptions.DerivedTypes.Clear()
        For Each SubType In Info.Type.Assembly.GetTypes().Where(Function(x) Info.Type.IsAssignableFrom(x) AndAlso Not x.IsAbstract AndAlso Not x.IsGenericTypeDefinition)
            Info.PolymorphismOptions.DerivedTypes.Add(New JsonDerivedType(SubType, SubType.Name))
        Next
    End Sub

    ''' <summary>
    ''' Serializes by the runtime type of the object; Nothing gives "null".
    ''' </summary>
    Public Function MSerialize(Obj As Object) As String
        Return JsonSerializer.Serialize(Obj, If(Obj Is Nothing, GetType(Object), Obj.GetType), Options)
    End Function

    Public Function MDeserialize(Of T)(JSON As String) As T
        Return JsonSerializer.Deserialize(Of T)(JSON, Options)
    End Function

    Public Function MDeserialize(JSON As String, ReturnType As Type) As Object
        Return JsonSerializer.Deserialize(JSON, ReturnType, Options)
    End Function

    ''' <summary>
    ''' Same as MSerialize.
    ''' </summary>
    Public Function SerializeToJSON(Obj As Object) As String
        Return MSerialize(Obj)
    End Function

    ''' <summary>
    ''' The value of a top-level property of a JSON object: a string as its text, any other value as
    ''' its JSON text. Nothing when the property is missing or null, or the JSON is not an object.
    ''' </summary>
    Public Function GetJSONParam(JSON As String, ParamName As String) As String
        Dim Node As JsonNode = JsonNode.Parse(JSON)
        Dim Value As JsonNode = Nothing
        If TypeOf Node IsNot JsonObject OrElse Not Node.AsObject.TryGetPropertyValue(ParamName, Value) OrElse Value Is Nothing Then Return Nothing
        If Value.GetValueKind = JsonValueKind.String Then Return Value.GetValue(Of String)
        Return Value.ToJsonString
    End Function

    ''' <summary>
    ''' Compares two JSON texts by structure, ignoring property order and formatting. Each
    ''' difference is one entry: the key is the JSON-pointer path plus what differs in brackets,
    ''' e.g. "/value (changed)", "/fields/3 (only in Object1)"; the value shows the values of both
    ''' sides, "Name1: ... | Name2: ...". No entries means the documents are equal.
    ''' </summary>
    Public Function CompareRecursive(Name1 As String, JSON1 As String, Name2 As String, JSON2 As String) As List(Of KeyValuePair(Of String, String))
        Dim Differences As New List(Of KeyValuePair(Of String, String))
        CompareNodes(Name1, JsonNode.Parse(JSON1), Name2, JsonNode.Parse(JSON2), "", Differences)
        Return Differences
    End Function

    Private Sub CompareNodes(Name1 As String, Node1 As JsonNode, Name2 As String, Node2 As JsonNode, Path As String, Differences As List(Of KeyValuePair(Of String, String)))
        If TypeOf Node1 Is JsonObject AndAlso TypeOf Node2 Is JsonObject Then
            Dim Object2 = Node2.AsObject
            For Each Item In Node1.AsObject
                Dim Value2 As JsonNode = Nothing
                If Object2.TryGetPropertyValue(Item.Key, Value2) Then
                    CompareNodes(Name1, Item.Value, Name2, Value2, $"{Path}/{Item.Key}", Differences)
                Else
                    Differences.Add(New KeyValuePair(Of String, String)($"{Path}/{Item.Key} (only in {Name1})", $"{Name1}: {NodeText(Item.Value)}"))
                End If
            Next
            For Each Item In Object2.Where(Function(x) Not Node1.AsObject.ContainsKey(x.Key))
                Differences.Add(New KeyValuePair(Of String, String)($"{Path}/{Item.Key} (only in {Name2})", $"{Name2}: {NodeText(Item.Value)}"))
            Next
        ElseIf TypeOf Node1 Is JsonArray AndAlso TypeOf Node2 Is JsonArray Then
            Dim Array1 = Node1.AsArray, Array2 = Node2.AsArray
            For i = 0 To Math.Max(Array1.Count, Array2.Count) - 1
                If i >= Array2.Count Then
                    Differences.Add(New KeyValuePair(Of String, String)($"{Path}/{i} (only in {Name1})", $"{Name1}: {NodeText(Array1(i))}"))
                ElseIf i >= Array1.Count Then
                    Differences.Add(New KeyValuePair(Of String, String)($"{Path}/{i} (only in {Name2})", $"{Name2}: {NodeText(Array2(i))}"))
                Else
                    CompareNodes(Name1, Array1(i), Name2, Array2(i), $"{Path}/{i}", Differences)
                End If
            Next
        ElseIf NodeText(Node1) <> NodeText(Node2) Then
            Differences.Add(New KeyValuePair(Of String, String)($"{If(Path = "", "/", Path)} (changed)", $"{Name1}: {NodeText(Node1)} | {Name2}: {NodeText(Node2)}"))
        End If
    End Sub

    Private Function NodeText(Node As JsonNode) As String
        Return If(Node Is Nothing, "null", Node.ToJsonString)
    End Function

End Module
