' Stand-in for the program's cloud API (the gateway that SSAPI calls at My.Settings.SmartSuiteAPI):
' objects by key, key lists with the Query filter, conditional saves and deletes, documents with
' presigned URLs, schedules, process creation and submission, and a stand-in /AI route.
' Routes (all but /s3 need the Authorization header; object routes need the Partition header):
'   GET    /default/{type}/list                       key list (type may be *), headers Partition, Query
'   GET    /default/{type}/{uid}                      the object, as {"Items":[0 or 1 item]}
'   POST   /default/{type}/{uid}                      save, header LastModifiedCached ("new" or time)
'   DELETE /default/{type}/{uid}                      delete, header LastModifiedCached ("delete" or time)
'   GET    /default/{type}/{uid}/check                the object's key reference, as {"Items":[...]}
'   POST   /default/{type}/{uid}/scheduler            header ScheduleChange
'   GET    /default/{type}/{uid}/listDocuments        names of the object's documents
'   GET|POST|DELETE /default/{type}/{uid}/Document/{name}   GET/POST: presigned URL (JSON string)
'   POST   /default/{type}/{uid}/createProcess        answers "Process#<uid>"
'   POST   /default/{type}/{uid}/executeProcess       marks the Process Submitted
'   POST   /default/{type}/{uid}/AI                   stand-in answer (see AIStandIn.vb)
'   PUT|GET /s3/object?key=&expires=&signature=      the presigned document URLs
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Threading

Public Class CloudServer

    Private ReadOnly Port As Integer
    Private ReadOnly DataFolder As String
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Objects As ObjectStore
    Private ReadOnly Documents As DocumentStore
    Private ReadOnly Schedules As ScheduleStore

    Public Sub New(port As Integer, dataFolder As String)
        Me.Port = port
        Me.DataFolder = dataFolder
        Objects = New ObjectStore(dataFolder)
        Documents = New DocumentStore(dataFolder)
        Schedules = New ScheduleStore(dataFolder)
        Listener.Prefixes.Add($"http://127.0.0.1:{port}/")
    End Sub

    ''' <summary>
    ''' Serves until the process is ended; each request runs on a pool thread.
    ''' </summary>
    Public Sub Run()
        Listener.Start()
        Console.WriteLine($"Cloud API stand-in listening on http://127.0.0.1:{Port}/ (data: {DataFolder})")
        Do
            Dim context = Listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub(state) Handle(context))
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim answer As Reply
        Try
            answer = Route(request)
        Catch ex As Exception
            answer = Reply.Message(500, ex.Message)
        End Try
        Try
            Dim response = context.Response
            response.StatusCode = answer.StatusCode
            response.ContentType = answer.ContentType
            response.ContentLength64 = answer.Body.Length
            response.OutputStream.Write(answer.Body, 0, answer.Body.Length)
            response.OutputStream.Close()
        Catch ex As Exception
            Console.Error.WriteLine($"Cannot answer {request.HttpMethod} {request.Url.AbsolutePath}: {ex.Message}")
        End Try
        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {request.HttpMethod} {request.Url.AbsolutePath} -> {answer.StatusCode}")
    End Sub

    Private Shared Function ReadBody(request As HttpListenerRequest) As Byte()
        If Not request.HasEntityBody Then Return New Byte() {}
        Using buffer As New MemoryStream
            request.InputStream.CopyTo(buffer)
            Return buffer.ToArray()
        End Using
    End Function

    Private Shared Function BodyObject(body As Byte()) As JsonObject
        If body.Length = 0 Then Return Nothing
        Try
            Return TryCast(JsonNode.Parse(Encoding.UTF8.GetString(body)), JsonObject)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a key string P1#P2#Type#UID into PK (P1#P2) and SK (Type#UID); False otherwise.
    ''' </summary>
    Private Shared Function SplitKey(key As String, ByRef pk As String, ByRef sk As String) As Boolean
        If key Is Nothing Then Return False
        Dim parts = key.Split("#"c)
        If parts.Length <> 4 Then Return False
        pk = parts(0) & "#" & parts(1)
        sk = parts(2) & "#" & parts(3)
        Return True
    End Function

    Private Function Route(request As HttpListenerRequest) As Reply
        Dim method = request.HttpMethod.ToUpperInvariant()
        Dim segments = request.Url.AbsolutePath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
        Dim body = ReadBody(request)

        If segments.Length = 2 AndAlso segments(0) = "s3" AndAlso segments(1) = "object" Then Return Documents.HandlePresigned(request, body)
        If segments.Length < 3 OrElse segments(0) <> "default" Then Return Reply.Message(404, "Not Found")

        Dim user = IdToken.UserFromHeader(request.Headers("Authorization"))
        If user Is Nothing Then Return Reply.Message(401, "Unauthorized")

        Dim objectType = segments(1)
        Dim uid = segments(2)
        Dim partition = request.Headers("Partition")

        If segments.Length = 3 AndAlso uid = "list" AndAlso method = "GET" Then
            Return ListKeys(partition, objectType, request.Headers("Query"))
        End If

        ' Every other route names one object: Partition#Type#UID.
        If String.IsNullOrEmpty(partition) OrElse partition.Split("#"c).Length <> 2 Then Return Reply.Message(400, "Missing or invalid Partition header")
        If objectType.Contains("#"c) OrElse uid.Contains("#"c) Then Return Reply.Message(400, "Invalid object key")
        Dim pk = partition
        Dim sk = objectType & "#" & uid

        If segments.Length = 3 Then
            Select Case method
                Case "GET"
                    Dim item = Objects.GetItem(pk, sk)
                    Return Reply.Items(If(item Is Nothing, New JsonObject() {}, {item}))
                Case "POST"
                    Dim sent = BodyObject(body)
                    If sent Is Nothing Then Return Reply.Message(400, "The body must be a JSON object")
                    Dim saved As JsonObject = Nothing
                    If Objects.Save(pk, sk, sent, request.Headers("LastModifiedCached"), user, saved) = ObjectStore.WriteResult.ConditionFailed Then
                        Return Reply.Message(409, ObjectStore.ConditionalFailure)
                    End If
                    Return Reply.Json(200, saved)
                Case "DELETE"
                    If Objects.Delete(pk, sk, request.Headers("LastModifiedCached")) = ObjectStore.WriteResult.ConditionFailed Then
                        Return Reply.Message(409, ObjectStore.ConditionalFailure)
                    End If
                    Return Reply.Message(200, "Deleted")
            End Select
            Return Reply.Message(405, "Method Not Allowed")
        End If

        Dim action = segments(3)
        Select Case True
            Case action = "check" AndAlso method = "GET" AndAlso segments.Length = 4
                Dim item = Objects.GetItem(pk, sk)
                Return Reply.Items(If(item Is Nothing, New JsonObject() {}, {ObjectStore.KeyRef(item)}))

            Case action = "scheduler" AndAlso method = "POST" AndAlso segments.Length = 4
                Dim sent = BodyObject(body)
                If sent Is Nothing Then Return Reply.Message(400, "The body must be a JSON object")
                Return Schedules.Change(pk, sk, request.Headers("ScheduleChange"), sent)

            Case action = "listDocuments" AndAlso method = "GET" AndAlso segments.Length = 4
                Return Reply.Json(200, New JsonArray(Documents.List(pk, sk).Select(Function(n) CType(JsonValue.Create(n), JsonNode)).ToArray()))

            Case action = "Document" AndAlso segments.Length >= 5
                Dim name = String.Join("/", segments.Skip(4))
                Select Case method
                    Case "GET"
                        Return Reply.Json(200, JsonValue.Create(Documents.PresignedUrl(request.Url.Authority, "GET", pk, sk, name)))
                    Case "POST"
                        Return Reply.Json(200, JsonValue.Create(Documents.PresignedUrl(request.Url.Authority, "PUT", pk, sk, name)))
                    Case "DELETE"
                        Documents.Delete(pk, sk, name)
                        Return Reply.Message(200, "Deleted")
                End Select

            Case action = "createProcess" AndAlso method = "POST" AndAlso segments.Length = 4
                Return CreateProcess(pk, sk, BodyObject(body), user)

            Case action = "executeProcess" AndAlso method = "POST" AndAlso segments.Length = 4
                Return ExecuteProcess(pk, sk, user)

            Case action = "AI" AndAlso method = "POST" AndAlso segments.Length = 4
                Dim sent = BodyObject(body)
                If sent Is Nothing Then Return Reply.Message(400, "The body must be a JSON object")
                Return Reply.Json(200, AIStandIn.Answer(sent))
        End Select
        Return Reply.Message(404, "Not Found")
    End Function

    ''' <summary>
    ''' Key references of the objects of the type (* for all) that pass the Query. Partition ""
    ''' or "*" means every partition (the Query's "PK" IN clause narrows it), "Active" means every
    ''' partition's Active objects, anything else that one partition.
    ''' </summary>
    Private Function ListKeys(partition As String, objectType As String, query As String) As Reply
        Dim test As Func(Of JsonObject, Boolean)
        Try
            test = QueryFilter.Parse(query)
        Catch ex As FormatException
            Return Reply.Message(400, $"Invalid Query: {ex.Message}")
        End Try
        Dim found = Objects.AllItems().Where(Function(item)
                                                 Dim pk = GetText(item, "PK")
                                                 Dim sk = If(GetText(item, "SK"), "")
                                                 If partition = "Active" Then
                                                     If GetText(item, "Status") <> "Active" Then Return False
                                                 ElseIf Not String.IsNullOrEmpty(partition) AndAlso partition <> "*" Then
                                                     If pk <> partition Then Return False
                                                 End If
                                                 If objectType <> "*" AndAlso Not sk.StartsWith(objectType & "#", StringComparison.Ordinal) Then Return False
                                                 Return test(item)
                                             End Function)
        Return Reply.Items(found.Select(Function(item) ObjectStore.KeyRef(item)).ToList())
    End Function

    ''' <summary>
    ''' The script version a process of this executing object runs: a PTV runs itself, a PTM its
    ''' default version, a ScheduledProcess or CPT the version (or the PTM's default) it names.
    ''' </summary>
    Private Function ScriptVersionKey(pk As String, sk As String, executing As JsonObject) As String
        Dim objectType = sk.Split("#"c)(0)
        Dim reference As String
        Select Case objectType
            Case "PTV"
                Return pk & "#" & sk
            Case "PTM"
                Return KeyOf(GetNode(executing, "DefaultProcessTypeVersionSSObjectKey"))
            Case "ScheduledProcess", "CPT"
                reference = KeyOf(GetNode(executing, "ProcessTypeSSObjectKey"))
            Case Else
                Return Nothing
        End Select
        Dim refPk As String = Nothing
        Dim refSk As String = Nothing
        If Not SplitKey(reference, refPk, refSk) Then Return Nothing
        If refSk.StartsWith("PTM#", StringComparison.Ordinal) Then
            Dim ptm = Objects.GetItem(refPk, refSk)
            If ptm Is Nothing Then Return Nothing
            Return KeyOf(GetNode(ptm, "DefaultProcessTypeVersionSSObjectKey"))
        End If
        Return reference
    End Function

    ''' <summary>
    ''' Creates a Process in the executing object's partition, with status New_, the input
    ''' parameters and name sent, and answers "Process#&lt;uid&gt;" as a JSON string.
    ''' </summary>
    Private Function CreateProcess(pk As String, sk As String, sent As JsonObject, user As String) As Reply
        Dim executing = Objects.GetItem(pk, sk)
        If executing Is Nothing Then Return Reply.Message(404, $"Object {pk}#{sk} does not exist")
        Dim executingKey = pk & "#" & sk
        Dim versionKey = ScriptVersionKey(pk, sk, executing)
        Dim parameters = TryCast(GetNode(sent, "inputParameters"), JsonArray)
        Dim stamp = NowText()
        Dim processSk = "Process#" & Guid.NewGuid().ToString()
        Dim process As New JsonObject From {
            {"Name", JsonValue.Create(If(GetText(sent, "name"), "<Undefined>"))},
            {"Status", JsonValue.Create("New_")},
            {"Owner", JsonValue.Create(user)},
            {"LastModifiedBy", JsonValue.Create(user)},
            {"LastModifiedAt", JsonValue.Create(stamp)},
            {"Tags", New JsonArray()},
            {"Description", JsonValue.Create("")},
            {"ReferencedObjects", KeyReference(executingKey)},
            {"SuccessCount", JsonValue.Create(0)},
            {"ErrorCount", JsonValue.Create(0)},
            {"Created", JsonValue.Create(stamp)},
            {"ExecutingObjectSSObjectKey", KeyReference(executingKey)},
            {"ProcessTypeVersionSSObjectKey", If(versionKey Is Nothing, Nothing, KeyReference(versionKey))},
            {"InputParamaters", If(parameters Is Nothing, New JsonArray(), parameters.DeepClone())},
            {"OutputParameters", New JsonArray()},
            {"LogFileNames", New JsonArray()}
        }
        Objects.PutItem(pk, processSk, process)
        Return Reply.Json(200, JsonValue.Create(processSk))
    End Function

    ''' <summary>
    ''' Submits a Process: its status becomes Submitted. Nothing runs it here.
    ''' </summary>
    Private Function ExecuteProcess(pk As String, sk As String, user As String) As Reply
        If Not sk.StartsWith("Process#", StringComparison.Ordinal) Then Return Reply.Message(400, "Only a Process can be executed")
        Dim process = Objects.UpdateItem(pk, sk, Sub(item)
                                                     SetText(item, "Status", "Submitted")
                                                     SetText(item, "LastModifiedAt", NowText())
                                                     SetText(item, "LastModifiedBy", user)
                                                 End Sub)
        If process Is Nothing Then Return Reply.Message(404, $"Object {pk}#{sk} does not exist")
        Return Reply.Json(200, New JsonObject From {{"message", JsonValue.Create("Submitted")}, {"Status", JsonValue.Create("Submitted")}})
    End Function

End Class
