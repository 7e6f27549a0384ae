' Checks, lists and saves cloud objects over an HTTP API, each call scoped by a partition and
' bounded by a cloud-timeout cancellation source. CheckSSObjectKeyAsync and
' GetSSObjectKeyListAsync read JSON arrays through GetResponseJsonArray. SaveSSObject posts the
' locally cached object under a shared semaphore and, on success, copies its name, owner, status
' and timestamps back onto the key. Failures are logged to DX.ScriptWorker.DXStatus and returned
' as EnumAPIStatus values, not thrown.
Option Explicit On
Option Infer Off
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Amazon
Imports Amazon.CognitoIdentity
Imports Amazon.CognitoIdentityProvider
Imports Amazon.CognitoIdentityProvider.Model
Imports Amazon.Extensions.CognitoAuthentication
Imports Amazon.Runtime
Imports Amazon.Runtime.CredentialManagement
Imports Amazon.S3
Imports Amazon.S3.Model
Imports DocumentFormat.OpenXml.Bibliography


Partial Class SSAPI

#Region "TokenAccess"


    ''' <summary>
    ''' Returns OK only when the check endpoint answers with exactly one item that parses into a
    ''' key. Zero items yields Warning_DoesNotExist, and more than one yields Error_Other with an
    ''' abort-level message.
    ''' </summary>
    Public Shared Async Function CheckSSObjectKeyAsync(SSObjectKey As SSObjectKey) As Task(Of EnumAPIStatus)
        Dim SSObjects As New Collection(Of _SSObject)
        ' The Using disposes the timeout source on every return path, including the partition
        ' check below.
        Using SmartSuiteRequestCloudCT As CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)
            If SSObjectKey.Partition Is Nothing Then
                Return EnumAPIStatus.Error_SSObject
            End If
            Try
                Dim checkpath As String = $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}/check"
                ' Because the relative path starts with "/", Uri replaces the whole path of
                ' APIAddress and keeps only its scheme, host and port.
                Dim address As New Uri(APIAddress, checkpath)


                Dim APIResponse As APIResponse = Await GetResponseJsonArray(address, SSObjectKey.Partition, False, "", SmartSuiteRequestCloudCT.Token)
                If APIResponse.APIStatus <> EnumAPIStatus.OK Then
                    Return APIResponse.APIStatus
                End If
                If APIResponse.ResponseArray Is Nothing Then
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"No Response was received from SmartData for {address} with Partition {SSObjectKey.Partition}", C_Message.InteractionLevel.TechnicalSilent)
                    Return EnumAPIStatus.Error_Other
                End If

                Dim checkexistence As Boolean = True
                ' With checkexistence fixed at True, these tests reduce to Count > 1 and Count =
                ' 0, so only a count of exactly 1 falls through; Count = 2 takes the first branch.
                If checkexistence = (APIResponse.ResponseArray.Count > 1) Then
                    'wrong number of records
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Internal Inconsistency - {APIResponse.ResponseArray.Count} items found For {SSObjectKey.Partition}/{SSObjectKey.ObjectType}/{SSObjectKey.UID} ", C_Message.InteractionLevel.TechnicalSilent)
                    Return EnumAPIStatus.Error_Other
                ElseIf checkexistence = (APIResponse.ResponseArray.Count = 0) Then
                    Return EnumAPIStatus.Warning_DoesNotExist
                End If

                ' The single item must parse into a key; a Nothing result is treated as a
                ' malformed response.
                Dim newkey As SSObjectKey = GetSSObjectKeyFromResponseItem(APIResponse.ResponseArray.First)
                If newkey Is Nothing Then
                    Return EnumAPIStatus.Error_Other
                End If

                Return APIResponse.APIStatus
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "SmartData Communication Error", ex, C_Message.InteractionLevel.TechnicalSilent)
                Return EnumAPIStatus.Error_Other
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing, not a ResponseObjectKeys, when authentication fails, so callers must test
    ''' for Nothing before reading APIStatus. On an error status only APIStatus is set.
    ''' </summary>
    Public Shared Async Function GetSSObjectKeyListAsync(Partition As String, SearchObjectType As String, Optional Query As String = "") As Task(Of ResponseObjectKeys)
        Dim ListofKeys As New List(Of SSObjectKey)
        Using SmartSuiteRequestCloudCT As CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)
            Try
                If Not Await SSAPI.IsAuthenticated() Then
                    Return Nothing
                End If

                Dim address As New Uri(APIAddress, $"/default/{SearchObjectType}/list")
                Dim APIResponse As APIResponse = Await GetResponseJsonArray(address, Partition, True, Query, SmartSuiteRequestCloudCT.Token)
                If APIResponse.APIStatus <> EnumAPIStatus.OK Then
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"SmartData Cloud Communication Error -{APIResponse.APIStatus} {APIResponse.ResponseString}", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Dim ErrorResponse As New ResponseObjectKeys
                    ErrorResponse.APIStatus = APIResponse.APIStatus
                    Return ErrorResponse
                End If

                ' An OK response without an array throws here and ends as Error_Other. Items that
                ' fail to parse are still added, so the list can hold Nothing entries.
                For Each ResponseItem As JsonNode In APIResponse.ResponseArray.ToList
                    Dim ItemKey As SSObjectKey = GetSSObjectKeyFromResponseItem(ResponseItem)
                    ListofKeys.Add(ItemKey)
                Next

                Dim Response As New ResponseObjectKeys
                Response.APIStatus = APIResponse.APIStatus
                Response.ListofKeys = ListofKeys
                Return Response
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"SmartData Cloud Communication Error - {ex.Message}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Dim ExceptionResponse As New ResponseObjectKeys
                ExceptionResponse.APIStatus = EnumAPIStatus.Error_Other
                Return ExceptionResponse
            End Try
        End Using
    End Function
#End Region

#Region "Saving Objects"

    ''' <summary>
    ''' Saves the locally cached copy only; nothing is fetched from the cloud first. IgnoreChecks
    ''' sends "new" as the cached timestamp, as for an object never retrieved.
    ''' </summary>
    Public Shared Async Function SaveSSObject(SSObjectKey As SSObjectKey, IgnoreChecks As Boolean) As Task(Of EnumAPIStatus)
        Dim ResponseMessage As HttpResponseMessage = Nothing
        Using SmartSuiteRequestCloudCT As CancellationTokenSource = DX.GetCT(DX.CancellationTimeOut.Cloud)

            'get the latest in memory
            Dim SSObject As _SSObject = Await SSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
            ' Both failures return before authentication or any network use.
            If (SSObject Is Nothing) OrElse (SSObject.Status Is Nothing) Then
                Return EnumAPIStatus.Error_SSObject
            ElseIf SSObjectKey.Partition Is Nothing Then
                'no workspace selected
                Return EnumAPIStatus.Error_Other
            End If

            Try
                Dim authenticationtask As Task(Of Boolean) = SSAPI.IsAuthenticated()
                If Not Await authenticationtask Then
                    Return EnumAPIStatus.Error_OffLine
                End If

                ' The client is shared, so the first save through an uninitialized client sets its
                ' base address and JSON Accept header for all later callers.
                Dim httpClient As System.Net.Http.HttpClient = SSAPI.HttpClient()
                If httpClient.BaseAddress Is Nothing Then
                    'if base address is set, then the client has been initialized
                    'set whatever is needed
                    httpClient.BaseAddress = APIAddress
                    httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                End If

                ' These stamps are set before serializing so they travel in the payload; they stay
                ' on the cached object even if the POST fails.
                SSObject.LastModifiedAt = Now.ToUniversalTime
                SSObject.LastModifiedBy = CurrentCognitoUser.Username

                Dim address As New Uri(APIAddress, $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}")

                Dim sbtext As String = DXJSON.MSerialize(SSObject)
                Using StringContent As New System.Net.Http.StringContent(sbtext)
                    Using RequestMessage As New Net.Http.HttpRequestMessage(HttpMethod.Post, address)
                        AddHeaders(RequestMessage, SSObjectKey.Partition)
                        Dim dateturned As Nullable(Of Date) = SSObject.LastRetrievedModifiedAt
                        If dateturned Is Nothing Or IgnoreChecks Then
                            'this forces to reload the cloud object
                            RequestMessage.Headers.Add("LastModifiedCached", "new")
                        Else
                            ' Trim(Chr(34)) strips the double quotes around the JSON-serialized
                            ' date, leaving bare timestamp text for the header.
                            RequestMessage.Headers.Add("LastModifiedCached", DXJSON.MSerialize(dateturned.Value).Trim(Chr(34)))
                        End If
                        RequestMessage.Content = StringContent

                        Dim APIResponse As APIResponse
                        ' The flag makes Release run only after WaitAsync succeeded; if the token
                        ' cancels while waiting, nothing was acquired and releasing would add a
                        ' slot never taken.
                        Dim SemaphoreTaken As Boolean = False
                        Try
                            ' The shared semaphore limits concurrent calls to CallLambdaOrGateWay;
                            ' ConfigureAwait(False) lets the rest of this method resume on a
                            ' thread-pool thread.
                            Await SemaphoreSlim.WaitAsync(SmartSuiteRequestCloudCT.Token).ConfigureAwait(False)
                            SemaphoreTaken = True
                            APIResponse = Await CallLambdaOrGateWay(RequestMessage, SmartSuiteRequestCloudCT.Token).ConfigureAwait(False)
                        Catch ex As Exception
                            Throw
                        Finally
                            If SemaphoreTaken Then
                                SemaphoreSlim.Release()
                            End If
                        End Try

                        ' A failed save leaves the key and LastRetrievedModifiedAt untouched, so
                        ' the next save still sends the old cached timestamp.
                        If APIResponse.APIStatus <> EnumAPIStatus.OK Then
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{APIResponse.APIStatus} ({APIResponse.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                            Return APIResponse.APIStatus
                        End If

                        'update the key
                        SSObjectKey.KeyLastModifiedAt = SSObject.LastModifiedAt
                        ' The next save now sends this stamp as LastModifiedCached: a save stamped
                        ' 10:00 UTC makes the following save send 10:00 instead of the earlier
                        ' retrieved time or "new".
                        SSObject.LastRetrievedModifiedAt = SSObject.LastModifiedAt
                        SSObjectKey.KeyName = SSObject.Name
                        SSObjectKey.KeyOwner = SSObject.Owner
                        SSObjectKey.KeyStatus = SSObject.Status
                        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Cloud Object '{SSObjectKey}' Saved", SSObjectKey.ToKeyString, C_Message.InteractionLevel.TechnicalSilent)
                        Return EnumAPIStatus.OK
                    End Using
                End Using
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, "Unable to communicate with SmartSuite", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Return EnumAPIStatus.Error_Other
            Finally
                If ResponseMessage IsNot Nothing Then
                    ResponseMessage.Dispose()
                End If
            End Try
        End Using

    End Function
#End Region

End Class
