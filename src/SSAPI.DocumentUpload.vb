' Uploads and deletes documents attached to an object held by the remote API, keyed by the
' object's type, UID and partition. GetDocumentURLForSSObject sends an authenticated request to
' the object's document route. DeleteDocumentFromS3 sends only that request, with the Delete
' method, and returns its status. For uploads, a Post returns a URL in its response text, and the
' upload methods then PUT the file or string content to it through InternalUploadDocumentToS3.
' Results come back as EnumAPIStatus values, and failures are reported to
' DX.ScriptWorker.DXStatus.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Serialization

Imports ICSharpCode.SharpZipLib

Partial Public Class SSAPI

#Region "Document management"

  ''' <summary>
  ''' Returns Nothing when IsAuthenticated fails and Error_Other when anything throws. Otherwise it
  ''' returns the APIResponse from CallLambdaOrGateWay whatever its status, so callers must check
  ''' both Nothing and APIStatus.
  ''' </summary>
  Private Shared Async Function GetDocumentURLForSSObject(ByVal httpmethod As HttpMethod, ByVal SSObjectKey As SSObjectKey, ByVal DocumentName As String) As Task(Of APIResponse)

    Using CTS As Threading.CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)

      Using response As HttpResponseMessage = Nothing

        Try

          If Not (Await IsAuthenticated()) Then Return Nothing

          With HttpClient
            ' HttpClient is shared, so the base address and Accept header are set only on first
            ' use; adding Accept on every call would stack duplicate values.
            If (.BaseAddress Is Nothing) Then
              .BaseAddress = APIAddress
              .DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            End If
          End With

          ' The route begins with a slash, so it replaces any path in APIAddress. For example,
          ' type Task, UID 42 and name a.pdf give /default/Task/42/Document/a.pdf on that host.
          Dim url As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}/Document/{DocumentName}")

          ' Use httpRequestMessage for Authentication header
          Using httpRequest As HttpRequestMessage = New HttpRequestMessage(httpmethod, url)

            AddHeaders(httpRequest, SSObjectKey.Partition)
            Dim _APIResponse As APIResponse = Await CallLambdaOrGateWay(httpRequest, CTS.Token)

            If (_APIResponse.APIStatus <> SSAPI.EnumAPIStatus.OK) Then
              ' Only statuses numbered 100 or more are logged here; lower non-OK values are
              ' returned without a message.
              If _APIResponse.APIStatus >= 100 Then DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{_APIResponse.APIStatus} ({_APIResponse.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)

              Return _APIResponse
            End If

            Return _APIResponse

          End Using

        Catch ex As Exception
          DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
          Return New APIResponse() With {.APIStatus = EnumAPIStatus.Error_Other}

        End Try

      End Using

    End Using

  End Function

  Public Shared Async Function DeleteDocumentFromS3(ByVal SSobjectKey As SSObjectKey, ByVal DocumentName As String) As Task(Of EnumAPIStatus)

    Try

      ' Any non-OK status is logged with forced interaction and passed back unchanged.
      Dim response As APIResponse = Await GetDocumentURLForSSObject(HttpMethod.Delete, SSobjectKey, DocumentName)

      If response.APIStatus <> EnumAPIStatus.OK Then
        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to delete S3 document {response}", C_Message.InteractionLevel.TechnicalForceInteraction)
      End If

      Return response.APIStatus

    Catch ex As Exception
      DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to delete S3 document", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)

    End Try

    Return EnumAPIStatus.Error_Other

  End Function

  Public Shared Async Function UploadFileToS3(ByVal SSobjectKey As SSObjectKey, ByVal DocumentName As String, ByVal FilePath As String, ByVal Compress As Boolean) As Task(Of EnumAPIStatus)

    ' With compression the uploaded file sits beside the source, so report.txt becomes
    ' report.txt.zip; without it the source file itself is read.
    Dim FileToUpload As String = FilePath & (If(Compress, ".zip", ""))
    ' The URL is requested before any zip is built, so a refused request leaves no temporary file
    ' behind.
    Dim response As APIResponse = Await GetDocumentURLForSSObject(HttpMethod.Post, SSobjectKey, DocumentName)

    If (response Is Nothing) Then
      Return EnumAPIStatus.Error_Other
    ElseIf (response.APIStatus <> EnumAPIStatus.OK) Then
      Return response.APIStatus
    End If

    ' CreateZip returning Nothing is treated as failure, and nothing is uploaded.
    If Compress AndAlso (DXCompression.CreateZip("DX", FilePath, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword, FileToUpload) Is Nothing) Then
      DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to compress document", C_Message.InteractionLevel.TechnicalForceInteraction)
      Return EnumAPIStatus.Error_Other
    End If

    Dim UploadStatus As EnumAPIStatus

    Using FileStream As IO.FileStream = IO.File.OpenRead(FileToUpload)
      ' The response text carries the URL wrapped in double quotes, which are trimmed before it is
      ' parsed.
      UploadStatus = Await InternalUploadDocumentToS3(FileStream, New Uri(response.ResponseString.Trim(""""c)))
    End Using

    ' The zip is deleted only after the Using block has closed its stream, whatever the upload
    ' status was.
    If Compress Then DeleteWithRetry(FileToUpload)

    Return UploadStatus

  End Function

  Public Shared Async Function UploadStringToS3(ByVal SSobjectKey As SSObjectKey, ByVal DocumentName As String, ByVal StringToUpload As String) As Task(Of EnumAPIStatus)

    Dim response As APIResponse = Await GetDocumentURLForSSObject(HttpMethod.Post, SSobjectKey, DocumentName)

    If (response Is Nothing) Then
      Return EnumAPIStatus.Error_Other
    ElseIf response.APIStatus <> EnumAPIStatus.OK Then
      Return response.APIStatus
    End If

    ' The string is sent as its UTF-8 bytes.
    Using MemoryStream As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(StringToUpload))
      Return Await InternalUploadDocumentToS3(MemoryStream, New Uri(response.ResponseString.Trim(""""c)))
    End Using

  End Function

  Private Shared Async Function InternalUploadDocumentToS3(ByVal Stream As IO.Stream, ByVal PreSignedUri As Uri) As Task(Of EnumAPIStatus)

    Try

      Using ContentStream As Net.Http.StreamContent = New Net.Http.StreamContent(Stream)

        With HttpClient

          Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Put, PreSignedUri)

            ' Every upload is labelled text/plain, zipped files included.
            ContentStream.Headers.ContentType = MediaTypeHeaderValue.Parse("text/plain")
            request.Content = ContentStream

            Using Response As HttpResponseMessage = Await .SendAsync(request)

              If (Response.IsSuccessStatusCode) Then
                Return EnumAPIStatus.OK
              Else
                ' A non-success reply logs its reason and body silently, then falls through to
                ' return Error_Other.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, Response.ReasonPhrase, (Await Response.Content.ReadAsStringAsync).ToString, C_Message.InteractionLevel.TechnicalSilent)
              End If

            End Using

          End Using

        End With

      End Using

      Return EnumAPIStatus.Error_Other

    Catch ex As Exception
      DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to upload S3 document", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
    End Try

    Return EnumAPIStatus.Error_Other

  End Function

#End Region

End Class
