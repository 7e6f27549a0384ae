' Posts requests to the cloud API for a given SSObjectKey: one starts a process on the object and
' one sends an AI request. Both methods follow the same path. They return Nothing unless
' IsAuthenticated succeeds, set up the shared HttpClient on first use and build a POST to a path
' made from the object's type and UID. Partition headers are added through AddHeaders, and
' CallLambdaOrGateWay sends the request under a cloud-timeout cancellation token. The resulting
' APIStatus is then mapped onto a result object, and any exception is logged silently and returned
' as a failed result.
Partial Public Class SSAPI

    Public Enum EnumAuthenticationMode
        LoginRequired
        LoggingIn
        User
        UserSSO
        WorkingOffLine
        EC2
    End Enum

    ''' <summary>
    ''' Zero means success, 10 to 12 are warnings and 100 upward are errors;
    ''' CreateProcessForSSObjectAsync relies on that 100 threshold to decide whether to log.
    ''' </summary>
    Public Enum EnumAPIStatus
        OK = 0
        Warning_DoesNotExist = 10
        Warning_CloudHasChanged = 11
        Warning_SavedWithErrors = 12
        Error_CannotSaveAsCloudChanged = 100
        Error_NotAuthorized = 101
        Error_OffLine = 102
        Error_SSObject = 103
        Error_Other = 104
    End Enum

    ''' <summary>
    ''' Creates a process in the cloud for the given SSObject
    ''' </summary>
    ''' <param name="SSObjectKey"></param>
    ''' <returns></returns>
    Public Shared Async Function CreateProcessForSSObjectAsync(ByVal SSObjectKey As SSObjectKey, Optional inputParameters As List(Of ParameterKeyPair) = Nothing) As Task(Of ResponseCreateProcess)
        Dim httpResponse As Net.Http.HttpResponseMessage = Nothing
        Dim content As Net.Http.HttpContent
        ' The token source is disposed when the Using ends, so the token is valid only for this
        ' call.
        Using CT As Threading.CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)
            Try
                ' An unauthenticated caller gets Nothing rather than a response with a status, so
                ' callers must check for Nothing as well as APIStatus.
                If (Await IsAuthenticated()) = False Then Return Nothing

                Dim API_Response As APIResponse
                With HttpClient
                    ' The Accept header is added only when BaseAddress is first set, so repeated
                    ' calls on the shared client do not append it again.
                    If .BaseAddress Is Nothing Then
                        .BaseAddress = SSAPI.APIAddress
                        .DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                    End If

                    ' The leading slash makes the path replace any path in APIAddress; for
                    ' example, ObjectType Doc and UID 42 give /default/Doc/42/createProcess.
                    Dim uri As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}/createProcess")
                    Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, uri)
                        ' The JSON body carries inputParameters, which may be Nothing when
                        ' omitted, and the object's KeyName as name.
                        Dim objInfo = New With {inputParameters, .name = SSObjectKey.KeyName}
                        SSAPI.AddHeaders(request, SSObjectKey.Partition)
                        content = New Net.Http.StringContent(DXJSON.MSerialize(objInfo))

                        request.Content = content

                        ' .. get the response
                        API_Response = Await SSAPI.CallLambdaOrGateWay(request, CT.Token)
                        If API_Response.APIStatus <> EnumAPIStatus.OK Then
                            ' Warnings (10 to 12) are returned without logging; only errors are
                            ' written to the status log.
                            If API_Response.APIStatus >= 100 Then
                                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{API_Response.APIStatus} ({API_Response.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                            End If
                            Return New ResponseCreateProcess() With {.APIStatus = API_Response.APIStatus, .ProcessObject = Nothing}
                        Else
                            ' Surrounding double quotes are trimmed from the body, so a response
                            ' of "abc" with partition P yields the key text P#abc.
                            Return New ResponseCreateProcess() With {.APIStatus = API_Response.APIStatus, .ProcessObject = SSObjectKey.GetObjectKey($"{SSObjectKey.Partition}#{API_Response.ResponseString.Trim(Chr(34))}")}
                        End If
                    End Using

                End With
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString(), C_Message.InteractionLevel.TechnicalSilent)
                ' Any exception, including cancellation after the timeout, is reported as
                ' Error_Other with no process object.
                Return New ResponseCreateProcess() With {.APIStatus = EnumAPIStatus.Error_Other, .ProcessObject = Nothing}
            Finally
                If httpResponse IsNot Nothing Then httpResponse.Dispose()
                If content IsNot Nothing Then content.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Unlike process creation, this returns the reply text unparsed and carries the request's
    ''' ConversationId into every non-Nothing result.
    ''' </summary>
    Public Shared Async Function CallAIAsync(ByVal SSObjectKey As SSObjectKey, ByVal AIRequest As AIAutomation.ApiAIRequest) As Task(Of AIAutomation.ApiAIResponse)
        Using CT As Threading.CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)
            Try
                If (Await IsAuthenticated()) = False Then Return Nothing

                With HttpClient
                    If .BaseAddress Is Nothing Then
                        .BaseAddress = SSAPI.APIAddress
                        .DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                    End If

                    Dim uri As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}/AI")
                    ' The body is whatever ApiAIRequest.ToString produces.
                    Using content As Net.Http.HttpContent = New Net.Http.StringContent(AIRequest.ToString())
                        Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, uri)
                            SSAPI.AddHeaders(request, SSObjectKey.Partition)
                            request.Content = content
                            Dim APIResponse As APIResponse = Await SSAPI.CallLambdaOrGateWay(request, CT.Token)
                            ' Here any status other than OK, warnings included, is logged as an
                            ' error and yields Ok False.
                            If APIResponse.APIStatus <> EnumAPIStatus.OK Then
                                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{APIResponse.APIStatus} ({APIResponse.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                                Return New AIAutomation.ApiAIResponse() With {.Ok = False, .Raw_Text = Nothing, .ConversationId = AIRequest.ConversationId}
                            Else
                                Return New AIAutomation.ApiAIResponse() With {.Ok = True, .Raw_Text = APIResponse.ResponseString, .ConversationId = AIRequest.ConversationId}
                            End If
                        End Using
                    End Using
                End With
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString(), C_Message.InteractionLevel.TechnicalSilent)
                ' The conversation id is kept on failure so the caller can still match the reply
                ' to its conversation.
                Return New AIAutomation.ApiAIResponse() With {.Ok = False, .Raw_Text = Nothing, .ConversationId = AIRequest.ConversationId}
            Finally

            End Try
        End Using
    End Function

End Class
