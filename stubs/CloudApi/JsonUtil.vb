' Part of the stand-in for the program's cloud API: JSON helpers shared by the stores.
' Property names are looked up exactly first and then without regard to case, because the
' program's classes write PascalCase ("LastModifiedAt") while its queries use camelCase
' ("lastModifiedAt").
Imports System.Globalization
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Module JsonUtil

    ' The relaxed encoder leaves '&' and '+' as they are, so a URL sent back as a JSON string can
    ' be used after trimming its quotes, as the program does.
    Public ReadOnly CompactOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    Public ReadOnly IndentedOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping, .WriteIndented = True}

    Public Function ToJson(node As JsonNode) As String
        If node Is Nothing Then Return "null"
        Return node.ToJsonString(CompactOptions)
    End Function

    Public Function ToIndentedJson(node As JsonNode) As String
        If node Is Nothing Then Return "null"
        Return node.ToJsonString(IndentedOptions)
    End Function

    ''' <summary>
    ''' The actual name of the property, or Nothing when the object has no such property.
    ''' </summary>
    Public Function FindName(obj As JsonObject, name As String) As String
        If obj Is Nothing Then Return Nothing
        If obj.ContainsKey(name) Then Return name
        For Each pair In obj
            If String.Equals(pair.Key, name, StringComparison.OrdinalIgnoreCase) Then Return pair.Key
        Next
        Return Nothing
    End Function

    Public Function GetNode(obj As JsonObject, name As String) As JsonNode
        Dim actual = FindName(obj, name)
        If actual Is Nothing Then Return Nothing
        Return obj(actual)
    End Function

    ''' <summary>
    ''' The text of a JSON string, or the JSON text of any other value; Nothing for null or missing.
    ''' </summary>
    Public Function AsText(node As JsonNode) As String
        If node Is Nothing Then Return Nothing
        If TypeOf node Is JsonValue Then
            Dim text As String = Nothing
            If node.AsValue().TryGetValue(Of String)(text) Then Return text
        End If
        Return node.ToJsonString(CompactOptions)
    End Function

    Public Function GetText(obj As JsonObject, name As String) As String
        Return AsText(GetNode(obj, name))
    End Function

    ''' <summary>
    ''' Sets the property under the name the object already uses for it, else under the given name.
    ''' </summary>
    Public Sub SetNode(obj As JsonObject, name As String, value As JsonNode)
        Dim actual = FindName(obj, name)
        obj(If(actual, name)) = value
    End Sub

    Public Sub SetText(obj As JsonObject, name As String, value As String)
        SetNode(obj, name, If(value Is Nothing, Nothing, JsonValue.Create(value)))
    End Sub

    Public Function TryParseDate(text As String, ByRef result As DateTimeOffset) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, result)
    End Function

    ''' <summary>
    ''' The current UTC time in the round-trip form the program's serializer writes.
    ''' </summary>
    Public Function NowText() As String
        Return DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A key reference as the program writes an SSObjectKey: {"kdv": "P1#P2#Type#UID"}.
    ''' </summary>
    Public Function KeyReference(keyString As String) As JsonObject
        Return New JsonObject From {{"kdv", JsonValue.Create(keyString)}}
    End Function

    ''' <summary>
    ''' The key string held by a key reference, or Nothing.
    ''' </summary>
    Public Function KeyOf(reference As JsonNode) As String
        If TypeOf reference Is JsonObject Then Return GetText(CType(reference, JsonObject), "kdv")
        Return Nothing
    End Function

End Module
