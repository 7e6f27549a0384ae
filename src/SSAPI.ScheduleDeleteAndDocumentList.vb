Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Web
Imports System.Web.HttpUtility
Imports Amazon.CognitoIdentity
Imports Amazon.CognitoIdentityProvider
Imports Amazon.CognitoIdentityProvider.Model

Imports Amazon.Extensions.CognitoAuthentication
Imports Amazon.CognitoIdentityProvider.Practices
Imports Amazon.DynamoDBv2.DataModel
Imports BririNia.S3
Imports Renci.SshNet.Security.Cryptography

Partial Public Class SSAPI


#Region "SYNC"


    ''' <summary>
    ''' Posts the record to its scheduler endpoint with a ScheduleChange header. Returns
    ''' Error_SSObject if the record or its Status can't be loaded, Error_Other if there is no
    ''' partition or the call throws, and Error_OffLine if sign-in fails.
    ''' </summary>
    Public Shared Async Function SaveSchedule(ByVal SSObjectKey As SSObjectKey, State As ScheduledProcess.EnumScheduleAction) As Task(Of SSAPI.APIResponse)

        Dim Response As Net.Http.HttpResponseMessage = Nothing


        Using ct As Threading.CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)

            ' This load runs outside the Try, so an exception here reaches the caller instead of
            ' the status log.
            Dim b_SSObject As _SSObject = Await SSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)

            If b_SSObject Is Nothing OrElse b_SSObject.Status Is Nothing Then
                Debugger.Break()
                Dim response1 As New APIResponse
                response1.APIStatus = EnumAPIStatus.Error_SSObject
                Return response1
            ElseIf SSObjectKey.Partition Is Nothing Then
                Debugger.Break()
                Dim response1 As New APIResponse
                response1.APIStatus = EnumAPIStatus.Error_Other
                Return response1
            End If

            Try

                ' Sign-in happens inside the Try, so an exception from it is logged and returns
                ' Error_Other rather than Error_OffLine.
                If Not Await SSAPI.IsAuthenticated Then
                    Dim response1 As New APIResponse
                    response1.APIStatus = EnumAPIStatus.Error_OffLine
                    Return response1
                End If


                With HttpClient

                    ' HttpClient is shared, so the base address and Accept header are set only on
                    ' first use. Adding Accept on every call would pile up duplicate values.
                    If .BaseAddress Is Nothing Then
                        .BaseAddress = SSAPI.APIAddress
                        .DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    End If

                    'the API will update it for us anyways
                    b_SSObject.LastModifiedAt = Now.ToUniversalTime
                    ' Both fields are set before serializing, so the request body carries this
                    ' user and the current UTC time.
                    b_SSObject.LastModifiedBy = CurrentCognitoUser.Username

                    ' parameters and request body required by Lambda@Edge
                    Dim Uri As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}/scheduler")

                    Dim strContent As String = DXJSON.MSerialize(b_SSObject)
                    Using strContentHttp As HttpContent = New StringContent(strContent)


                        Using httpRequest As New HttpRequestMessage(HttpMethod.Post, Uri)


                            ' Partition was checked for Nothing above, so AddHeaders always gets a
                            ' value here.
                            SSAPI.AddHeaders(httpRequest, SSObjectKey.Partition)

                            'add schedule change header,so the API knows if we need to create a lamda event schedule
                            httpRequest.Headers.Add("ScheduleChange", State.ToString)

                            httpRequest.Content = strContentHttp


                            Dim response1 As APIResponse = Await CallLambdaOrGateWay(httpRequest, ct.Token)
                            ' Every non-OK status goes back to the caller unchanged. Only the
                            ' logging depends on its value.
                            If response1.APIStatus <> EnumAPIStatus.OK Then
                                ' Values below 100 are returned without a log entry. Only values
                                ' of 100 and above are written to the status log.
                                If response1.APIStatus < 100 Then
                                    'we are ok with http status 404 we just skip the cache
                                Else
                                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{response1.APIStatus} ({response1.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                                End If
                                Return response1
                            End If

                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Schedule change API called successfully for '{SSObjectKey}' ", SSObjectKey.ToKeyString, C_Message.InteractionLevel.TechnicalSilent)

                            Return response1

                        End Using

                    End Using

                End With

            Catch ex As Exception

                ' Unlike the delete and list calls, this failure is logged at ForceInteraction
                ' level, so the user sees it.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Dim response1 As New APIResponse
                response1.APIStatus = EnumAPIStatus.Error_Other
                Return response1

            Finally

                If Response IsNot Nothing Then Response.Dispose()

            End Try

        End Using


    End Function

    ''' <summary>
    ''' Sends a DELETE with the record as the body. The LastModifiedCached header carries either the
    ''' cloud timestamp to compare against or the word "delete". Returns only the status code.
    ''' </summary>
    Public Shared Async Function DeleteSSObject(ByVal SSObjectKey As SSObjectKey, IgnoreChecks As Boolean) As Task(Of EnumAPIStatus)
        Dim Response As Net.Http.HttpResponseMessage = Nothing

        Using ct As Threading.CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)


            Try

                ' Not signed in returns Error_OffLine without writing to the log.
                If Await SSAPI.IsAuthenticated = False Then
                    Return EnumAPIStatus.Error_OffLine
                End If

                With HttpClient

                    If .BaseAddress Is Nothing Then
                        .BaseAddress = SSAPI.APIAddress
                        .DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    End If

                    ' parameters and request body required by Lambda@Edge
                    Dim Uri As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}")

                    ' The record is loaded inside the Try, so a load failure is logged and returns
                    ' Error_Other.
                    Dim _SSObject As _SSObject = Await SSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)

                    Dim strContent As String = DXJSON.MSerialize(_SSObject)


                    Using strContentHttp As HttpContent = New StringContent(strContent)


                        Using httpRequest As New HttpRequestMessage(HttpMethod.Delete, Uri)


                            SSAPI.AddHeaders(httpRequest, SSObjectKey.Partition)


                            httpRequest.Content = strContentHttp

                            'to cache or not to cache

                            'A --- MEMCACHE
                            'we delete our fresh change, only when the deletion succeeded

                            'B --- API LAMBDA
                            ' When a object is flagved as 'deleted'
                            ' we do not need to cache it anymore...
                            ' we flaged it as 'deleted index Enumnamespace
                            ' and pass the cloud version of object
                            ' in order to skip a extra dynamoDB call in our FUNC API


                            'the _ssobject we load, contains the original cloud lastmod date
                            'In the impossible situation we want to force delete something, but the cloud is not available 
                            'and we are working local then the original lastmod doesnt contain a value
                            'To cover rhe impossibility or forced deletion after cache with other user, we can force it by adding the cachedlastmod header
                            Dim _CloudLastMod As Date? = (Await SSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)).LastRetrievedModifiedAt

                            'server ssapi will know the action
                            If _CloudLastMod Is Nothing Or IgnoreChecks = True Then
                                ' "delete" is sent when no cloud timestamp is known or
                                ' IgnoreChecks is True. This leaves the server without a date to
                                ' compare.
                                httpRequest.Headers.Add("LastModifiedCached", $"delete")
                            Else
                                ' Serializing a Date to JSON gives a quoted string. Trimming the
                                ' quotes leaves the bare date text the header needs.
                                httpRequest.Headers.Add("LastModifiedCached", DXJSON.MSerialize(_CloudLastMod.Value).Trim(""""c))
                            End If

                            'add casched last mod date as header,so the server can compare it with dynamo db direct


                            Dim apiresponse As APIResponse = Await CallLambdaOrGateWay(httpRequest, ct.Token)
                            ' The status log entry is written only for values of 100 and above.
                            ' Any non-OK status is returned unchanged.
                            If apiresponse.APIStatus <> EnumAPIStatus.OK Then
                                If apiresponse.APIStatus < 100 Then
                                    'we are ok with http status 404 we just skip the cache
                                Else
                                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{apiresponse.APIStatus} ({apiresponse.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                                End If
                                Return apiresponse.APIStatus

                            End If


                            Return EnumAPIStatus.OK

                        End Using

                    End Using

                End With

            Catch ex As Exception

                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return EnumAPIStatus.Error_Other

            Finally

                If Response IsNot Nothing Then Response.Dispose()

            End Try

        End Using

    End Function

#End Region

#Region "DOC"

    ''' <summary>
    ''' Returns Nothing when not signed in, so callers must check for Nothing before reading
    ''' APIStatus. A thrown exception returns an object with Error_Other instead.
    ''' </summary>
    Public Shared Async Function ListDocumentsForSSObject(ByVal SSobjectKey As SSObjectKey) As Task(Of ResponseDocumentKeys)

        Using CT = DX.GetCT(DX.CancellationTimeOut.Cloud)

            Dim response As HttpResponseMessage = Nothing

            Try

                If Await SSAPI.IsAuthenticated = False Then
                    Return Nothing
                End If

                With HttpClient

                    If .BaseAddress Is Nothing Then
                        .BaseAddress = SSAPI.APIAddress
                        .DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    End If

                    ' parameters and request body required by Lambda@Edge
                    Dim Uri As New Uri(APIAddress, $"/default/{SSobjectKey.ObjectType}/{SSobjectKey.UID}/listDocuments")

                    Using httpRequest As New HttpRequestMessage(HttpMethod.Get, Uri)


                        AddHeaders(httpRequest, SSobjectKey.Partition)


                        Dim ApiResponse As APIResponse = Await CallLambdaOrGateWay(httpRequest, CT.Token)

                        ' APIStatus is copied from the call result whatever its value, so callers
                        ' read success or failure from this field.
                        Dim listDocuments As New ResponseDocumentKeys
                        listDocuments.APIStatus = ApiResponse.APIStatus
                        Dim returnvalue As ResponseDocumentKeys = listDocuments


                        If ApiResponse.APIStatus = EnumAPIStatus.OK Then

                        Else

                            If ApiResponse.APIStatus < 100 Then
                                'we are ok with http status 404 we just skip the cache
                            Else
                                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{ApiResponse.APIStatus} ({ApiResponse.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                            End If

                        End If

                        Return returnvalue

                    End Using


                End With

            Catch ex As Exception

                ' Logged silently, so the user is not interrupted. The caller only sees
                ' Error_Other.
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)

                Dim response1 As New ResponseDocumentKeys
                response1.APIStatus = EnumAPIStatus.Error_Other
                Return response1
            Finally

                If response IsNot Nothing Then response.Dispose()

            End Try

        End Using

    End Function


#End Region


End Class
