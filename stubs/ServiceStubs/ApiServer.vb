' Stand-in for the REST server behind the program's HTTP API connection (BLC_API, BLT_API): records
' kept per entity in DATAFOLDER/<entity>.json (a JSON array of objects).
'   GET  .../{entity}[?field=value...]   the records (those whose fields equal the given values)
'   GET  .../{entity}/{key}              the record with that key
'   POST .../{entity}                    body: one JSON object or an array of them; each is added
'   PUT  .../{entity}/{key}[?field=value...]  updates that record with the query values and with the
'                                        fields of a JSON object body, if one is sent
' Any path prefix (the connection's Preface) is allowed: the entity is the last path segment, or
' the one before it when that names a kept entity and the last is a key. Every answer is 200 with
' {"<array-root>": [records]} (a bare array when no --array-root is given), which is what BLT_API
' reads; errors are 4xx with {"error": text}. Each request needs Basic credentials equal to --user
' and --password and every --header Name:Value given at start; records get the --key field (default
' "id") as the next number when they come without one.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Class ApiServer
    Inherits StubServer

    Private ReadOnly ArrayRoot As String
    Private ReadOnly KeyField As String
    Private ReadOnly RequiredHeaders As New List(Of KeyValuePair(Of String, String))

    Public Sub New(dataFolder As String, options As StubOptions)
        MyBase.New(dataFolder, options)
        ArrayRoot = options.Value("array-root", "")
        KeyField = options.Value("key", "id")
        For Each header In options.All("header")
            Dim colon = header.IndexOf(":"c)
            If colon <= 0 Then Throw New ArgumentException($"--header needs Name:Value, got {header}")
            RequiredHeaders.Add(New KeyValuePair(Of String, String)(header.Substring(0, colon).Trim(), header.Substring(colon + 1).Trim()))
        Next
    End Sub

    Protected Overrides ReadOnly Property Name As String = "HTTP API"

    Protected Overrides Function Route(request As HttpListenerRequest, body As Byte()) As Reply
        Dim credentials = BasicCredentials(request)
        If credentials Is Nothing OrElse credentials.Item1 <> User OrElse credentials.Item2 <> Password Then
            Return ErrorReply(401, "Basic credentials are missing or wrong").WithHeader("WWW-Authenticate", "Basic realm=""api""")
        End If
        For Each header In RequiredHeaders
            If request.Headers(header.Key) <> header.Value Then Return ErrorReply(403, $"Header {header.Key} is missing or wrong")
        Next

        Dim segments = request.Url.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Uri.UnescapeDataString(x)).ToList()
        If segments.Count = 0 Then Return ErrorReply(404, "No entity in the path")
        Dim entity = segments.Last()
        Dim key As String = Nothing
        If segments.Count >= 2 AndAlso File.Exists(EntityFile(segments(segments.Count - 2))) AndAlso Not File.Exists(EntityFile(entity)) Then
            entity = segments(segments.Count - 2)
            key = segments.Last()
        End If
        If entity.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return ErrorReply(400, $"Invalid entity name {entity}")
        Dim query = QueryPairs(request.Url)

        Select Case request.HttpMethod
            Case "GET"
                If Not File.Exists(EntityFile(entity)) Then Return ErrorReply(404, $"Unknown entity {entity}")
                Dim records = Load(entity)
                Dim found = records.Where(Function(r) (key Is Nothing OrElse KeyOf(r) = key) AndAlso query.All(Function(q) FieldText(r, q.Key) = q.Value)).ToList()
                If key IsNot Nothing AndAlso found.Count = 0 Then Return ErrorReply(404, $"No {entity} with {KeyField} {key}")
                Return Answer(found)

            Case "POST"
                If key IsNot Nothing Then Return ErrorReply(405, "POST goes to the entity, not to one record")
                Dim parsed As JsonNode
                Try
                    parsed = JsonNode.Parse(Encoding.UTF8.GetString(body))
                Catch ex As Exception
                    Return ErrorReply(400, $"The body is not JSON: {ex.Message}")
                End Try
                Dim incoming As New List(Of JsonObject)
                If TypeOf parsed Is JsonObject Then
                    incoming.Add(CType(parsed, JsonObject))
                ElseIf TypeOf parsed Is JsonArray AndAlso CType(parsed, JsonArray).All(Function(x) TypeOf x Is JsonObject) Then
                    incoming.AddRange(CType(parsed, JsonArray).Select(Function(x) CType(x, JsonObject)))
                Else
                    Return ErrorReply(400, "The body must be a JSON object or an array of objects")
                End If
                Dim records = If(File.Exists(EntityFile(entity)), Load(entity), New List(Of JsonObject))
                Dim added As New List(Of JsonObject)
                For Each item In incoming
                    Dim record = CType(item.DeepClone(), JsonObject)
                    If Not record.ContainsKey(KeyField) OrElse record(KeyField) Is Nothing Then
                        record(KeyField) = NextKey(records)
                    ElseIf records.Any(Function(r) KeyOf(r) = KeyOf(record)) Then
                        Return ErrorReply(409, $"{entity} with {KeyField} {KeyOf(record)} already exists")
                    End If
                    records.Add(record)
                    added.Add(record)
                Next
                Save(entity, records)
                Return Answer(added)

            Case "PUT"
                If Not File.Exists(EntityFile(entity)) Then Return ErrorReply(404, $"Unknown entity {entity}")
                If key Is Nothing Then Return ErrorReply(405, "PUT needs the record's key as the last path segment")
                Dim records = Load(entity)
                Dim record = records.FirstOrDefault(Function(r) KeyOf(r) = key)
                If record Is Nothing Then Return ErrorReply(404, $"No {entity} with {KeyField} {key}")
                If body.Length > 0 Then
                    Dim parsed As JsonNode
                    Try
                        parsed = JsonNode.Parse(Encoding.UTF8.GetString(body))
                    Catch ex As Exception
                        Return ErrorReply(400, $"The body is not JSON: {ex.Message}")
                    End Try
                    If TypeOf parsed IsNot JsonObject Then Return ErrorReply(400, "The body must be a JSON object")
                    For Each pair In CType(parsed, JsonObject).ToList()
                        If pair.Key <> KeyField Then record(pair.Key) = If(pair.Value Is Nothing, Nothing, pair.Value.DeepClone())
                    Next
                End If
                ' A query value that reads as a JSON number, true, false or null is stored as that.
                For Each q In query
                    If q.Key = KeyField Then Continue For
                    Dim value As JsonNode
                    Try
                        value = JsonNode.Parse(q.Value)
                        If value IsNot Nothing AndAlso TypeOf value IsNot JsonValue Then value = JsonValue.Create(q.Value)
                    Catch ex As JsonException
                        value = JsonValue.Create(q.Value)
                    End Try
                    record(q.Key) = value
                Next
                Save(entity, records)
                Return Answer(New List(Of JsonObject) From {record})
        End Select
        Return ErrorReply(405, $"{request.HttpMethod} is not supported")
    End Function

    Private Function Answer(records As List(Of JsonObject)) As Reply
        Dim array As New JsonArray(records.Select(Function(x) CType(x.DeepClone(), JsonNode)).ToArray())
        Dim node As JsonNode = array
        If ArrayRoot <> "" Then node = New JsonObject From {{ArrayRoot, array}}
        Return Reply.Text(200, node.ToJsonString(Relaxed), "application/json; charset=utf-8")
    End Function

    Private Shared Function ErrorReply(status As Integer, message As String) As Reply
        Return Reply.Text(status, New JsonObject From {{"error", JsonValue.Create(message)}}.ToJsonString(Relaxed), "application/json; charset=utf-8")
    End Function

    Private Function KeyOf(record As JsonObject) As String
        Return FieldText(record, KeyField)
    End Function

    ''' <summary>
    ''' A field's value as text: strings without quotes, other values as JSON; Nothing when absent.
    ''' </summary>
    Private Shared Function FieldText(record As JsonObject, field As String) As String
        Dim node As JsonNode = Nothing
        If Not record.TryGetPropertyValue(field, node) Then Return Nothing
        If node Is Nothing Then Return "null"
        If TypeOf node Is JsonValue AndAlso node.GetValueKind() = JsonValueKind.String Then Return node.GetValue(Of String)()
        Return node.ToJsonString(Relaxed)
    End Function

    Private Function NextKey(records As List(Of JsonObject)) As JsonNode
        Dim numbers = records.Select(Function(r) KeyOf(r)).Select(Function(k)
                                                                      Dim n As Long
                                                                      Return If(k IsNot Nothing AndAlso Long.TryParse(k, n), n, 0L)
                                                                  End Function).ToList()
        Return JsonValue.Create(If(numbers.Count = 0, 0L, numbers.Max()) + 1)
    End Function

    Private Function EntityFile(entity As String) As String
        Return Path.Combine(DataFolder, entity & ".json")
    End Function

    Private Function Load(entity As String) As List(Of JsonObject)
        Dim node = JsonNode.Parse(File.ReadAllText(EntityFile(entity)))
        Return CType(node, JsonArray).Select(Function(x) CType(x, JsonObject)).ToList()
    End Function

    Private Sub Save(entity As String, records As List(Of JsonObject))
        Dim array As New JsonArray(records.Select(Function(x) CType(x.DeepClone(), JsonNode)).ToArray())
        File.WriteAllText(EntityFile(entity), array.ToJsonString(Indented))
    End Sub

End Class
