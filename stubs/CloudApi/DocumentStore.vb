' Part of the stand-in for the program's cloud API: the document store that stands in for the
' bucket behind /Document/{name}. Documents are files, <data>/documents/<PK>/<SK>/<name>. As
' with a bucket's presigned URLs, the API hands out a URL of this server, signed and valid for
' 15 minutes, where the program then PUTs (upload) or GETs (download) the raw bytes.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Public Class DocumentStore

    Private ReadOnly Folder As String
    Private ReadOnly SigningKey As Byte()
    Private ReadOnly Gate As New Object

    Public Sub New(dataFolder As String)
        Folder = Path.Combine(dataFolder, "documents")
        Directory.CreateDirectory(Folder)
        SigningKey = New Byte(31) {}
        Using random = RandomNumberGenerator.Create()
            random.GetBytes(SigningKey)
        End Using
    End Sub

    Private Function ObjectFolder(pk As String, sk As String) As String
        Return Path.Combine(Folder, ObjectStore.FileName(pk), ObjectStore.FileName(sk))
    End Function

    Private Function DocumentPath(pk As String, sk As String, name As String) As String
        Return Path.Combine(ObjectFolder(pk, sk), ObjectStore.FileName(name))
    End Function

    Public Function List(pk As String, sk As String) As List(Of String)
        SyncLock Gate
            Dim dir = ObjectFolder(pk, sk)
            If Not Directory.Exists(dir) Then Return New List(Of String)
            Return Directory.GetFiles(dir).Select(Function(f) ObjectStore.FromFileName(Path.GetFileName(f))).OrderBy(Function(n) n, StringComparer.Ordinal).ToList()
        End SyncLock
    End Function

    Public Sub Delete(pk As String, sk As String, name As String)
        SyncLock Gate
            Dim file = DocumentPath(pk, sk, name)
            If IO.File.Exists(file) Then IO.File.Delete(file)
        End SyncLock
    End Sub

#Region "Presigned URLs"

    Private Shared Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Private Shared Function FromBase64Url(text As String) As Byte()
        Dim s = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Select Case s.Length Mod 4
            Case 2 : s &= "=="
            Case 3 : s &= "="
        End Select
        Return Convert.FromBase64String(s)
    End Function

    Private Function Sign(method As String, key As String, expires As String) As String
        Using hmac As New HMACSHA256(SigningKey)
            Return Base64Url(hmac.ComputeHash(Encoding.UTF8.GetBytes(method & vbLf & key & vbLf & expires)))
        End Using
    End Function

    ''' <summary>
    ''' A URL on this server for one method (PUT to upload, GET to download) on one document.
    ''' </summary>
    Public Function PresignedUrl(authority As String, method As String, pk As String, sk As String, name As String) As String
        Dim key = Base64Url(Encoding.UTF8.GetBytes(pk & vbLf & sk & vbLf & name))
        Dim expires = DateTimeOffset.UtcNow.AddMinutes(15).ToUnixTimeSeconds().ToString()
        Return $"http://{authority}/s3/object?key={key}&expires={expires}&signature={Sign(method, key, expires)}"
    End Function

    Private Shared Function S3Error(status As Integer, code As String, message As String) As Reply
        Dim xml = $"<?xml version=""1.0"" encoding=""UTF-8""?>{vbLf}<Error><Code>{code}</Code><Message>{message}</Message></Error>"
        Return New Reply With {.StatusCode = status, .ContentType = "application/xml", .Body = Encoding.UTF8.GetBytes(xml)}
    End Function

    ''' <summary>
    ''' Serves PUT and GET on a presigned URL. No Authorization header is needed there: the
    ''' signature is the permission. Errors answer in the bucket's XML form, which the program
    ''' recognises by its "&lt;?xml" start.
    ''' </summary>
    Public Function HandlePresigned(request As HttpListenerRequest, body As Byte()) As Reply
        Dim method = request.HttpMethod.ToUpperInvariant()
        Dim key = request.QueryString("key")
        Dim expires = request.QueryString("expires")
        Dim signature = request.QueryString("signature")
        If key Is Nothing OrElse expires Is Nothing OrElse signature Is Nothing OrElse Sign(method, key, expires) <> signature Then
            Return S3Error(403, "SignatureDoesNotMatch", "The request signature we calculated does not match the signature you provided.")
        End If
        Dim expiresAt As Long
        If Not Long.TryParse(expires, expiresAt) OrElse DateTimeOffset.UtcNow.ToUnixTimeSeconds() > expiresAt Then
            Return S3Error(403, "AccessDenied", "Request has expired")
        End If
        Dim parts = Encoding.UTF8.GetString(FromBase64Url(key)).Split(ChrW(10))
        If parts.Length <> 3 Then Return S3Error(400, "InvalidRequest", "Invalid key")
        Dim file = DocumentPath(parts(0), parts(1), parts(2))
        SyncLock Gate
            Select Case method
                Case "PUT"
                    Directory.CreateDirectory(Path.GetDirectoryName(file))
                    IO.File.WriteAllBytes(file, body)
                    Return New Reply With {.StatusCode = 200, .ContentType = "text/plain", .Body = New Byte() {}}
                Case "GET"
                    If Not IO.File.Exists(file) Then Return S3Error(404, "NoSuchKey", "The specified key does not exist.")
                    Return New Reply With {.StatusCode = 200, .ContentType = "application/octet-stream", .Body = IO.File.ReadAllBytes(file)}
                Case Else
                    Return S3Error(405, "MethodNotAllowed", "The specified method is not allowed against this resource.")
            End Select
        End SyncLock
    End Function

#End Region

End Class
