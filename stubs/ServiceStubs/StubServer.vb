' Part of the stand-ins for the program's HTTP API, SuccessFactors OData and SAP SOAP servers: the
' HttpListener loop they share, one HTTP answer, and Basic credentials.
Imports System.IO
Imports System.Net
Imports System.Text

Public MustInherit Class StubServer

    Protected ReadOnly DataFolder As String
    Protected ReadOnly User As String
    Protected ReadOnly Password As String

    ''' <summary>
    ''' Requests are answered one at a time, so the data files see one change at a time.
    ''' </summary>
    Private ReadOnly Gate As New Object

    Protected Sub New(dataFolder As String, options As StubOptions)
        Me.DataFolder = dataFolder
        User = options.Value("user")
        Password = options.Value("password")
    End Sub

    Protected MustOverride ReadOnly Property Name As String

    Protected MustOverride Function Route(request As HttpListenerRequest, body As Byte()) As Reply

    ''' <summary>
    ''' Listens on 127.0.0.1:port under both names, 127.0.0.1 and localhost: Mono's TLS client
    ''' checks a server certificate's name only against DNS names, so HTTPS is reached as localhost.
    ''' </summary>
    Public Sub Run(scheme As String, port As Integer)
        Dim listener As New HttpListener
        listener.Prefixes.Add($"{scheme}://127.0.0.1:{port}/")
        listener.Prefixes.Add($"{scheme}://localhost:{port}/")
        listener.Start()
        Console.WriteLine($"{Name} stand-in listening on {scheme}://127.0.0.1:{port}/ and {scheme}://localhost:{port}/ (data: {DataFolder})")
        Do
            Dim context = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub(state) Handle(context))
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim answer As Reply
        Try
            Dim body = ReadBody(request)
            SyncLock Gate
                answer = Route(request, body)
            End SyncLock
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            answer = Reply.Text(500, ex.Message)
        End Try
        Try
            Dim response = context.Response
            response.StatusCode = answer.StatusCode
            If answer.ContentType IsNot Nothing Then response.ContentType = answer.ContentType
            For Each header In answer.Headers
                response.AddHeader(header.Key, header.Value)
            Next
            response.ContentLength64 = answer.Body.Length
            response.OutputStream.Write(answer.Body, 0, answer.Body.Length)
            response.OutputStream.Close()
        Catch ex As Exception
            Console.Error.WriteLine($"Cannot answer {request.HttpMethod} {request.Url}: {ex.Message}")
        End Try
        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {request.HttpMethod} {request.Url.PathAndQuery} -> {answer.StatusCode}")
    End Sub

    Private Shared Function ReadBody(request As HttpListenerRequest) As Byte()
        If Not request.HasEntityBody Then Return New Byte() {}
        Using buffer As New MemoryStream
            request.InputStream.CopyTo(buffer)
            Return buffer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The user and password of an "Authorization: Basic base64(user:password)" header (UTF-8), or
    ''' Nothing when the request has none.
    ''' </summary>
    Protected Shared Function BasicCredentials(request As HttpListenerRequest) As Tuple(Of String, String)
        Dim header = request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim text As String
        Try
            text = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
        Catch ex As FormatException
            Return Nothing
        End Try
        Dim colon = text.IndexOf(":"c)
        If colon < 0 Then Return Nothing
        Return Tuple.Create(text.Substring(0, colon), text.Substring(colon + 1))
    End Function

    ''' <summary>
    ''' The query string split into names and values, each unescaped once. A "+" stays a "+", as
    ''' the program never writes it for a space.
    ''' </summary>
    Protected Shared Function QueryPairs(url As Uri) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim query = url.Query.TrimStart("?"c)
        If query = "" Then Return result
        For Each part In query.Split("&"c)
            If part = "" Then Continue For
            Dim equals = part.IndexOf("="c)
            Dim key = If(equals < 0, part, part.Substring(0, equals))
            Dim value = If(equals < 0, "", part.Substring(equals + 1))
            result.Add(New KeyValuePair(Of String, String)(Uri.UnescapeDataString(key), Uri.UnescapeDataString(value)))
        Next
        Return result
    End Function

End Class

Public Class Reply
    Public Property StatusCode As Integer
    Public Property ContentType As String
    Public Property Body As Byte() = New Byte() {}
    Public Property Headers As New List(Of KeyValuePair(Of String, String))

    Public Shared Function Text(status As Integer, content As String, Optional contentType As String = "text/plain; charset=utf-8") As Reply
        Return New Reply With {.StatusCode = status, .ContentType = contentType, .Body = Encoding.UTF8.GetBytes(content)}
    End Function

    Public Function WithHeader(name As String, value As String) As Reply
        Headers.Add(New KeyValuePair(Of String, String)(name, value))
        Return Me
    End Function
End Class

Public Module JsonText
    ''' <summary>
    ''' JSON written as the services write it: quotes, ampersands and non-ASCII letters unescaped.
    ''' </summary>
    Public ReadOnly Relaxed As New System.Text.Json.JsonSerializerOptions With {.Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    Public ReadOnly Indented As New System.Text.Json.JsonSerializerOptions With {.Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping, .WriteIndented = True}
End Module
