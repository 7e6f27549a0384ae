' Part of the stand-in for the SuccessFactors OData server: $batch. The request is multipart/mixed;
' each part is a changeset (multipart/mixed holding application/http operations) or a single
' application/http operation. Operations, applied to the kept records in order:
'   POST upsert[?purgeType=full]   body: {"__metadata":{"uri":"Set" or "Set(key)","type":"SFOData.Set"}, props...}
'                                  inserts the record, or updates the record with the same key:
'                                  incremental merges the given properties, purgeType=full (here or
'                                  on the $batch URL) replaces the record with just the given ones
'   POST {Set}                     creates the record (error when the key exists)
'   DELETE {Set}[(key)]            deletes by the key in the path, else the key properties of the body
'   (a GET inside $batch is answered 501: queries go as plain GETs)
' The answer is 202 multipart/mixed with one batch part per request part (a changeset part per
' changeset), each HTTP answer carrying the SuccessFactors upsert status JSON written one member a
' line ("status" : "OK", / "ERROR"), which is what the program's ProcessResponse reads.
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Parses a multipart/mixed $batch body, runs each upsert, create or delete against the records
''' that the owning ODataServer's store keeps, and writes a multipart answer. Each operation of a
''' changeset is loaded, applied and saved on its own, so one that fails leaves the earlier ones in
''' place. The OData protocol treats a changeset as one unit that succeeds or fails as a whole.
''' </summary>
Public Class ODataBatch

    Private ReadOnly Server As ODataServer
    Private ReadOnly IsV4 As Boolean
    Private ReadOnly BaseUrl As String
    Private ReadOnly Output As New StringBuilder
    Private ReadOnly Boundary As String = "batch_" & Guid.NewGuid().ToString()

    Public Sub New(server As ODataServer, isV4 As Boolean, baseUrl As String)
        Me.Server = server
        Me.IsV4 = isV4
        Me.BaseUrl = baseUrl
    End Sub

    Public Function Run(contentType As String, body As String, query As List(Of KeyValuePair(Of String, String))) As Reply
        Dim requestBoundary = BoundaryOf(contentType)
        If requestBoundary Is Nothing OrElse Not contentType.StartsWith("multipart/mixed", StringComparison.OrdinalIgnoreCase) Then
            Return ODataServer.ErrorReply(IsV4, 400, "BAD_REQUEST", "$batch needs Content-Type multipart/mixed with a boundary")
        End If
        Dim purgeFull = query.Any(Function(q) q.Key = "purgeType" AndAlso q.Value.ToLowerInvariant() = "full")
        Dim parts = SplitParts(body, requestBoundary)
        If parts Is Nothing Then Return ODataServer.ErrorReply(IsV4, 400, "BAD_REQUEST", $"The body has no closing --{requestBoundary}-- line")

        For Each part In parts
            Dim headers As Dictionary(Of String, String) = Nothing
            Dim content = SplitHeaders(part, headers)
            Dim partType = If(headers.ContainsKey("content-type"), headers("content-type"), "")
            Output.Append("--").Append(Boundary).Append(vbCrLf)
            If partType.StartsWith("multipart/mixed", StringComparison.OrdinalIgnoreCase) Then
                Dim changesetBoundary = BoundaryOf(partType)
                Dim operations = If(changesetBoundary Is Nothing, Nothing, SplitParts(content, changesetBoundary))
                Dim answerBoundary = "changeset_" & Guid.NewGuid().ToString()
                Output.Append("Content-Type: multipart/mixed; boundary=").Append(answerBoundary).Append(vbCrLf).Append(vbCrLf)
                If operations Is Nothing Then
                    WriteHttpPart(answerBoundary, 400, "Bad Request", ErrorText("BAD_REQUEST", "The changeset has no boundary or no closing line"))
                Else
                    For Each operation In operations
                        Dim operationHeaders As Dictionary(Of String, String) = Nothing
                        Dim http = SplitHeaders(operation, operationHeaders)
                        Dim result = Execute(http, purgeFull)
                        WriteHttpPart(answerBoundary, result.Item1, result.Item2, result.Item3)
                    Next
                End If
                Output.Append("--").Append(answerBoundary).Append("--").Append(vbCrLf).Append(vbCrLf)
            Else
                Dim result = Execute(content, purgeFull)
                WriteHttp(result.Item1, result.Item2, result.Item3)
            End If
        Next
        Output.Append("--").Append(Boundary).Append("--").Append(vbCrLf)
        Return Reply.Text(202, Output.ToString(), $"multipart/mixed; boundary={Boundary}")
    End Function

    Private Sub WriteHttpPart(changesetBoundary As String, status As Integer, reason As String, json As String)
        Output.Append("--").Append(changesetBoundary).Append(vbCrLf)
        WriteHttp(status, reason, json)
    End Sub

    Private Sub WriteHttp(status As Integer, reason As String, json As String)
        Output.Append("Content-Type: application/http").Append(vbCrLf)
        Output.Append("Content-Transfer-Encoding: binary").Append(vbCrLf).Append(vbCrLf)
        Output.Append($"HTTP/1.1 {status} {reason}").Append(vbCrLf)
        Output.Append("Content-Type: application/json;charset=utf-8").Append(vbCrLf).Append(vbCrLf)
        Output.Append(json).Append(vbCrLf)
    End Sub

    Private Shared Function BoundaryOf(contentType As String) As String
        If contentType Is Nothing Then Return Nothing
        For Each parameter In contentType.Split(";"c)
            Dim p = parameter.Trim()
            If p.StartsWith("boundary=", StringComparison.OrdinalIgnoreCase) Then Return p.Substring(9).Trim().Trim(""""c)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The parts between "--boundary" lines, up to the "--boundary--" line; Nothing when that
    ''' closing line is missing.
    ''' </summary>
    Private Shared Function SplitParts(text As String, boundary As String) As List(Of String)
        Dim lines = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
        Dim parts As New List(Of String)
        Dim current As List(Of String) = Nothing
        For Each line In lines
            Dim trimmed = line.TrimEnd()
            If trimmed = "--" & boundary & "--" Then
                If current IsNot Nothing Then parts.Add(String.Join(vbCrLf, current))
                Return parts
            ElseIf trimmed = "--" & boundary Then
                If current IsNot Nothing Then parts.Add(String.Join(vbCrLf, current))
                current = New List(Of String)
            ElseIf current IsNot Nothing Then
                current.Add(line)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits "headers, blank line, content"; header names are returned lower-case. The content
    ''' keeps its line breaks, less the ones at its end.
    ''' </summary>
    Private Shared Function SplitHeaders(text As String, ByRef headers As Dictionary(Of String, String)) As String
        headers = New Dictionary(Of String, String)
        Dim lines = text.Replace(vbCrLf, vbLf).Split(ChrW(10)).ToList()
        Dim i = 0
        Do While i < lines.Count AndAlso lines(i).Trim() = ""
            i += 1
        Loop
        Do While i < lines.Count AndAlso lines(i).Trim() <> ""
            Dim colon = lines(i).IndexOf(":"c)
            If colon > 0 Then headers(lines(i).Substring(0, colon).Trim().ToLowerInvariant()) = lines(i).Substring(colon + 1).Trim()
            i += 1
        Loop
        Return String.Join(vbCrLf, lines.Skip(i + 1)).TrimEnd(ChrW(13), ChrW(10))
    End Function

    ''' <summary>
    ''' Runs one "METHOD target HTTP/1.1 / headers / body" request: status, reason and JSON answer.
    ''' </summary>
    Private Function Execute(http As String, purgeFull As Boolean) As Tuple(Of Integer, String, String)
        Dim lines = http.Replace(vbCrLf, vbLf).Split(ChrW(10)).ToList()
        Dim first = lines.FindIndex(Function(x) x.Trim() <> "")
        If first < 0 Then Return Tuple.Create(400, "Bad Request", ErrorText("BAD_REQUEST", "Empty operation"))
        Dim requestLine = lines(first).Trim().Split(" "c)
        If requestLine.Length < 2 Then Return Tuple.Create(400, "Bad Request", ErrorText("BAD_REQUEST", $"Invalid request line {lines(first)}"))
        Dim method = requestLine(0).ToUpperInvariant()
        Dim target = requestLine(1)
        Dim headers As Dictionary(Of String, String) = Nothing
        Dim body = SplitHeaders(String.Join(vbCrLf, lines.Skip(first + 1)), headers)

        Dim path = target
        Dim targetQuery = ""
        Dim question = target.IndexOf("?"c)
        If question >= 0 Then
            path = target.Substring(0, question)
            targetQuery = target.Substring(question + 1)
        End If
        If path.Contains("://") Then path = New Uri(path).AbsolutePath
        Dim resource = Uri.UnescapeDataString(path.TrimEnd("/"c).Split("/"c).Last())
        Dim queryPairs = targetQuery.Split("&"c).Where(Function(x) x <> "").Select(Function(x)
                                                                                       Dim equals = x.IndexOf("="c)
                                                                                       Return New KeyValuePair(Of String, String)(Uri.UnescapeDataString(If(equals < 0, x, x.Substring(0, equals))), Uri.UnescapeDataString(If(equals < 0, "", x.Substring(equals + 1))))
                                                                                   End Function).ToList()

        Try
            Select Case True
                Case method = "POST" AndAlso resource.ToLowerInvariant() = "upsert"
                    Dim full = purgeFull OrElse queryPairs.Any(Function(q) q.Key = "purgeType" AndAlso q.Value.ToLowerInvariant() = "full")
                    Return Upsert(body, full)
                Case method = "POST"
                    Return Create(resource, body)
                Case method = "DELETE"
                    Return Delete(resource, body)
                Case method = "GET"
                    Dim request = New Uri(New Uri(BaseUrl), target)
                    Return Tuple.Create(501, "Not Implemented", ErrorText("NOT_IMPLEMENTED", $"GET {request} inside $batch is not served; send it as a plain GET"))
            End Select
            Return Tuple.Create(405, "Method Not Allowed", ErrorText("METHOD_NOT_ALLOWED", $"{method} is not supported in $batch"))
        Catch ex As ODataException
            Return Tuple.Create(ex.Status, ReasonOf(ex.Status), ErrorText(ex.Code, ex.Message))
        End Try
    End Function

    Private Shared Function ReasonOf(status As Integer) As String
        Select Case status
            Case 400 : Return "Bad Request"
            Case 404 : Return "Not Found"
            Case 409 : Return "Conflict"
            Case Else : Return "Error"
        End Select
    End Function

    ''' <summary>
    ''' The record's entity set and key from __metadata (uri "Set", "Set(key)" or a full URL; else
    ''' type "Namespace.Set") and its typed values from the other members.
    ''' </summary>
    Private Function ReadRecord(body As String, entitySetFromPath As ODataEntitySet, ByRef given As Dictionary(Of String, Object), ByRef keyCondition As Condition) As ODataEntitySet
        Dim json As JsonObject
        Try
            json = TryCast(JsonNode.Parse(body), JsonObject)
        Catch ex As JsonException
            Throw New ODataException(400, "BAD_REQUEST", $"The body is not JSON: {ex.Message}")
        End Try
        ' A JSON array of records is refused here, so each upsert carries exactly one record, and
        ' that is why the status answer's index is always 0. A SuccessFactors upsert also accepts
        ' an array and answers one status entry per record.
        If json Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", "The body must be a JSON object")
        Dim entitySet = entitySetFromPath
        keyCondition = Nothing
        Dim metadata = TryCast(json("__metadata"), JsonObject)
        If entitySet Is Nothing AndAlso metadata IsNot Nothing Then
            Dim uri = metadata("uri")?.GetValue(Of String)()
            If Not String.IsNullOrEmpty(uri) Then
                Dim resource = If(uri.Contains("://"), New Uri(uri).AbsolutePath, uri).TrimEnd("/"c).Split("/"c).Last()
                entitySet = Server.ResolveResource(Global.System.Uri.UnescapeDataString(resource), keyCondition)
            Else
                Dim typeName = metadata("type")?.GetValue(Of String)()
                If typeName IsNot Nothing Then entitySet = Server.ResolveResource(typeName.Split("."c).Last(), keyCondition)
            End If
        End If
        If entitySet Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", "The body names no entity set in __metadata uri or type")
        given = New Dictionary(Of String, Object)
        For Each pair In json
            If pair.Key = "__metadata" Then Continue For
            Dim p = entitySet.FindProperty(pair.Key)
            If p Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid property name {pair.Key} for {entitySet.Name}")
            Try
                given(p.Name) = p.FromJson(pair.Value)
            Catch ex As FormatException
                Throw New ODataException(400, "BAD_REQUEST", ex.Message)
            End Try
        Next
        Return entitySet
    End Function

    Private Function Upsert(body As String, full As Boolean) As Tuple(Of Integer, String, String)
        Dim given As Dictionary(Of String, Object) = Nothing
        Dim keyCondition As Condition = Nothing
        Dim entitySet As ODataEntitySet = Nothing
        Try
            entitySet = ReadRecord(body, Nothing, given, keyCondition)
            For Each name In given.Keys
                If Not entitySet.FindProperty(name).Upsertable Then Throw New ODataException(400, "BAD_REQUEST", $"Property {name} of {entitySet.Name} is not upsertable")
            Next
            Dim records = Server.Store.Load(entitySet)
            Dim existing = FindExisting(entitySet, records, given, keyCondition)
            Dim editStatus As String
            Dim record As Dictionary(Of String, Object)
            If existing Is Nothing Then
                record = entitySet.Properties.ToDictionary(Function(p) p.Name, Function(p) If(given.ContainsKey(p.Name), given(p.Name), Nothing))
                CheckRequired(entitySet, record)
                records.Add(record)
                editStatus = "INSERTED"
            Else
                record = existing
                For Each p In entitySet.Properties
                    If given.ContainsKey(p.Name) Then
                        record(p.Name) = given(p.Name)
                    ElseIf full AndAlso Not entitySet.Key.Contains(p.Name) Then
                        record(p.Name) = Nothing
                    End If
                Next
                CheckRequired(entitySet, record)
                editStatus = "UPDATED"
            End If
            Server.Store.Save(entitySet, records)
            Return Tuple.Create(200, "OK", StatusText(entitySet.KeyText(record), "OK", editStatus, Nothing, If(existing Is Nothing, 201, 204)))
        Catch ex As ODataException
            Dim keyText = If(entitySet IsNot Nothing AndAlso given IsNot Nothing, entitySet.KeyText(given), Nothing)
            Return Tuple.Create(200, "OK", StatusText(keyText, "ERROR", Nothing, ex.Message, ex.Status))
        End Try
    End Function

    Private Function Create(resource As String, body As String) As Tuple(Of Integer, String, String)
        Dim pathKey As Condition = Nothing
        Dim entitySet = Server.ResolveResource(resource, pathKey)
        Dim given As Dictionary(Of String, Object) = Nothing
        Dim bodyKey As Condition = Nothing
        ReadRecord(body, entitySet, given, bodyKey)
        Dim records = Server.Store.Load(entitySet)
        If FindExisting(entitySet, records, given, Nothing) IsNot Nothing Then Throw New ODataException(409, "CONFLICT", $"{entitySet.KeyText(given)} already exists")
        Dim record = entitySet.Properties.ToDictionary(Function(p) p.Name, Function(p) If(given.ContainsKey(p.Name), given(p.Name), Nothing))
        CheckRequired(entitySet, record)
        records.Add(record)
        Server.Store.Save(entitySet, records)
        Dim json = Server.RecordJson(entitySet, record, IsV4, BaseUrl, entitySet.Properties)
        If IsV4 Then Return Tuple.Create(201, "Created", Lines(json, 0))
        Return Tuple.Create(201, "Created", "{" & vbCrLf & """d"" : " & Lines(json, 0) & vbCrLf & "}")
    End Function

    Private Function Delete(resource As String, body As String) As Tuple(Of Integer, String, String)
        Dim keyCondition As Condition = Nothing
        Dim entitySet = Server.ResolveResource(resource, keyCondition)
        Dim given As New Dictionary(Of String, Object)
        If keyCondition Is Nothing Then
            If body.Trim() = "" Then Throw New ODataException(400, "BAD_REQUEST", $"DELETE {resource} needs a key in the path or in the body")
            Dim bodyKey As Condition = Nothing
            ReadRecord(body, entitySet, given, bodyKey)
        End If
        Dim records = Server.Store.Load(entitySet)
        Dim existing = FindExisting(entitySet, records, given, keyCondition)
        If existing Is Nothing Then
            Dim keyText = If(keyCondition Is Nothing, entitySet.KeyText(given), resource)
            ' A DELETE of a key that does not exist answers 200 with an upsert status body whose
            ' httpCode is 404. An OData service such as SuccessFactors answers such a DELETE with
            ' a 404 status and an error body.
            Return Tuple.Create(200, "OK", StatusText(keyText, "ERROR", Nothing, $"{keyText} does not exist", 404))
        End If
        records.Remove(existing)
        Server.Store.Save(entitySet, records)
        ' A successful DELETE answers 200 with an upsert status body. An OData service answers a
        ' successful DELETE with 204 No Content and no body.
        Return Tuple.Create(200, "OK", StatusText(entitySet.KeyText(existing), "OK", "DELETED", Nothing, 204))
    End Function

    Private Shared Function FindExisting(entitySet As ODataEntitySet, records As List(Of Dictionary(Of String, Object)), given As Dictionary(Of String, Object), keyCondition As Condition) As Dictionary(Of String, Object)
        If keyCondition IsNot Nothing Then
            Dim found = records.FirstOrDefault(Function(r) keyCondition.Matches(Function(n) r(n)))
            ' The key in the uri also fills key properties the body leaves out.
            If found IsNot Nothing Then
                For Each k In entitySet.Key
                    If Not given.ContainsKey(k) Then given(k) = found(k)
                Next
            End If
            Return found
        End If
        For Each k In entitySet.Key
            If Not given.ContainsKey(k) OrElse given(k) Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"Key property {k} of {entitySet.Name} is missing")
        Next
        Return records.FirstOrDefault(Function(r) entitySet.SameKey(r, given))
    End Function

    Private Shared Sub CheckRequired(entitySet As ODataEntitySet, record As Dictionary(Of String, Object))
        For Each p In entitySet.Properties.Where(Function(x) x.Required OrElse entitySet.Key.Contains(x.Name))
            If record(p.Name) Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"Required property {p.Name} of {entitySet.Name} has no value")
        Next
    End Sub

    ''' <summary>
    ''' The SuccessFactors upsert answer, one member a line:
    ''' {"d" : [{"key" : ..., "status" : "OK", "editStatus" : ..., "message" : ..., "index" : 0,
    ''' "httpCode" : ..., "inlineResults" : null}]}
    ''' </summary>
    Private Shared Function StatusText(key As String, status As String, editStatus As String, message As String, httpCode As Integer) As String
        Dim q = Function(text As String) If(text Is Nothing, "null", JsonValue.Create(text).ToJsonString(Relaxed))
        Return String.Join(vbCrLf, {
            "{",
            """d"" : [",
            "{",
            $"""key"" : {q(key)},",
            $"""status"" : {q(status)},",
            $"""editStatus"" : {q(editStatus)},",
            $"""message"" : {q(message)},",
            """index"" : 0,",
            $"""httpCode"" : {httpCode},",
            """inlineResults"" : null",
            "}",
            "]",
            "}"})
    End Function

    Private Function ErrorText(code As String, message As String) As String
        Return Lines(ODataServer.ErrorJson(IsV4, code, message), 0)
    End Function

    ''' <summary>
    ''' A JSON object written one member a line as "name" : value, nested objects the same way.
    ''' </summary>
    Private Shared Function Lines(obj As JsonObject, depth As Integer) As String
        Dim members = obj.Select(Function(pair)
                                     Dim value = If(TypeOf pair.Value Is JsonObject, Lines(CType(pair.Value, JsonObject), depth + 1), If(pair.Value Is Nothing, "null", pair.Value.ToJsonString(Relaxed)))
                                     Return JsonValue.Create(pair.Key).ToJsonString(Relaxed) & " : " & value
                                 End Function).ToList()
        Return "{" & vbCrLf & String.Join("," & vbCrLf, members) & vbCrLf & "}"
    End Function

End Class
