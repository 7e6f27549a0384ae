' Fetches documents attached to an SSObject through a URL from the API, and runs an object's
' process remotely. Each download first asks GetDocumentURLForSSObject for a URL. It then streams
' the body through InternalGetDocumentFromS3, either into a file (optionally unzipped) or into a
' string. ExecuteSSObjectAsync checks authentication, sets up the shared HttpClient once, and
' posts the object's parameters through CallLambdaOrGateWay. Errors during transfer or execution
' are logged to ScriptWorker.DXStatus and returned as Error_Other or False.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports Microsoft.Graph.Models

Partial Public Class SSAPI
    ''' <summary>
    ''' A Nothing response from the URL lookup becomes Error_Other, and any other non-OK status is
    ''' returned unchanged. With Decompress set, the body is saved as FilePath plus ".zip" (for
    ''' example "a.txt" becomes "a.txt.zip"), extracted to FilePath, and then the zip is deleted.
    ''' </summary>
    Public Shared Async Function DownloadFileFromS3(SSObjectKey As SSObjectKey, DocumentName As String, FilePath As String, Decompress As Boolean) As Task(Of EnumAPIStatus)
        Dim APIResp As APIResponse = Await GetDocumentURLForSSObject(Net.Http.HttpMethod.Get, SSObjectKey, DocumentName)
        If APIResp Is Nothing Then Return EnumAPIStatus.Error_Other
        If APIResp.APIStatus <> EnumAPIStatus.OK Then
            Return APIResp.APIStatus
        End If

        Try
            Dim DestFilePath As String = FilePath & If(Decompress, ".zip", "")
            ' Trimming the surrounding double quotes off ResponseString leaves the bare URL text
            ' for the Uri.
            Using Stream As IO.Stream = Await InternalGetDocumentFromS3(New Uri(APIResp.ResponseString.Trim(""""c)))
                Using dest As IO.FileStream = IO.File.Create(DestFilePath)
                    ' Setting Position needs a seekable stream; the body was fully read with
                    ' ResponseContentRead before this stream was handed back.
                    Stream.Position = 0
                    Await Stream.CopyToAsync(dest)
                    dest.Flush()
                End Using
            End Using
            Dim TempFilePath = FilePath & "~"
            If Decompress Then
                ' We downloaded a zip file (since the compress option is enabled), so we need to uncompress the new zip file
                ' Uncompress the new zip file
                DXCompression.ExtractSingleFileZipToFile(DestFilePath, FilePath, "DX")
            End If
            ' Logged only after the file has been written and, when requested, extracted.
            ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"File downloaded for S3 document {SSObjectKey.ToKeyString} / {DocumentName}", C_Message.InteractionLevel.TechnicalSilent)
            ' Cleanup zip file
            If Decompress Then DeleteWithRetry(DestFilePath)
            Return EnumAPIStatus.OK
        Catch ex As Exception
            ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to download S3 document {SSObjectKey.ToKeyString} / {DocumentName}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return EnumAPIStatus.Error_Other
    End Function

    ''' <summary>
    ''' When the URL lookup fails, that lookup response, or Nothing, is returned as is. Otherwise a
    ''' new response carries the OK status and the whole document as text. Transfer errors give
    ''' Error_Other.
    ''' </summary>
    Public Shared Async Function DownloadStringFromS3(SSObjectKey As SSObjectKey, DocumentName As String) As Task(Of APIResponse)
        Dim APIResp As APIResponse = Await GetDocumentURLForSSObject(Net.Http.HttpMethod.Get, SSObjectKey, DocumentName)
        If APIResp Is Nothing OrElse APIResp.APIStatus <> EnumAPIStatus.OK Then
            Return APIResp
        End If

        Try
            Using Stream As IO.Stream = Await InternalGetDocumentFromS3(New Uri(APIResp.ResponseString.Trim(""""c)))
                Using sr As New IO.StreamReader(Stream)
                    Dim Resp As New APIResponse
                    Resp.APIStatus = APIResp.APIStatus
                    Resp.ResponseString = sr.ReadToEnd
                    Return Resp
                End Using
            End Using
        Catch ex As Exception
            ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to download S3 document {SSObjectKey.ToKeyString} / {DocumentName}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
        Return New APIResponse With {.APIStatus = EnumAPIStatus.Error_Other}
    End Function

    Private Shared Async Function InternalGetDocumentFromS3(PresignedUri As Uri) As Task(Of IO.Stream)
        Using ct = GetCT(CancellationTimeOut.Cloud)
            ' ResponseContentRead waits for the whole body within the Cloud timeout, so the stream
            ' can be read after the token is disposed.
            Dim ReponseMsg = Await HttpClient.GetAsync(PresignedUri, HttpCompletionOption.ResponseContentRead, ct.Token)
            Return Await ReponseMsg.Content.ReadAsStreamAsync()
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when CallLambdaOrGateWay reports OK. A failed authentication check, a
    ''' non-OK status or any exception gives False.
    ''' </summary>
    Public Shared Async Function ExecuteSSObjectAsync(SSObjectKey As SSObjectKey, Optional inputParameters As List(Of ParameterKeyPair) = Nothing) As Task(Of Boolean)
        Dim Resp As HttpResponseMessage = Nothing
        Using Ctk = GetCT(CancellationTimeOut.Cloud)
            Dim Content As HttpContent = Nothing
            Try
                If Await IsAuthenticated() = False Then Return False
                With HttpClient
                    ' The base address and Accept header are set on the shared client only once;
                    ' adding the header on each call would repeat it.
                    If .BaseAddress Is Nothing Then
                        .BaseAddress = APIAddress
                        .DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    End If
                End With

                ' An ObjectType of X with UID 7 gives /default/X/7/executeProcess. The leading
                ' slash makes it replace any path in APIAddress.
                Dim URL As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}/executeProcess")
                Using Msg As New HttpRequestMessage(HttpMethod.Post, URL)
                    ' inputParameters may be Nothing and is serialized alongside the key name.
                    Dim data = New With {.inputParameters = inputParameters, .name = SSObjectKey.KeyName}
                    AddHeaders(Msg, SSObjectKey.Partition)
                    Content = New StringContent(DXJSON.MSerialize(data))
                    Msg.Content = Content
                    Dim APIResp As APIResponse = Await CallLambdaOrGateWay(Msg, Ctk.Token)

                    If APIResp.APIStatus <> EnumAPIStatus.OK Then
                        ' Only statuses of 100 or above are logged with the response text; lower
                        ' non-OK values return False without a message.
                        If APIResp.APIStatus >= 100 Then ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{APIResp.APIStatus} ({APIResp.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If
                End Using

                Return True
            Catch ex As Exception
                ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                If Resp IsNot Nothing Then Resp.Dispose()
                If Content IsNot Nothing Then Content.Dispose()
            End Try
        End Using
    End Function

End Class
