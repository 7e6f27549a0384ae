' Fetches single records from a JSON web API for the shared SSAPI class, and exchanges an OAuth
' authorization code for the tokens held in its shared fields. GetSSObjectAsync builds the record
' URI and calls GetResponseJsonArray. That method first runs StartHttpClient, which checks
' authentication and sets up the client once, then sends a GET through CallLambdaOrGateWay and
' turns the body into a JSON array. Failures come back as APIStatus values rather than exceptions
' and are logged through DX.ScriptWorker.DXStatus.
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Nodes
Partial Public Class SSAPI


#Region "Authentication"


    ''' <summary>
    ''' Posts the code as form fields to TokenClient and stores the returned tokens in shared
    ''' fields; a non-success status or an empty parse result returns False.
    ''' </summary>
    Private Shared Async Function ExchangeAuthorizationCodeAsync(code As String, redirectUri As String, clientId As String) As Task(Of Boolean)
        Dim Parameter As New Dictionary(Of String, String) From {
            {"grant_type", "authorization_code"},
            {"client_id", clientId},
            {"code", code},
            {"redirect_uri", redirectUri}
        }
        Using Content = New FormUrlEncodedContent(Parameter)
            Dim Response As HttpResponseMessage = Await TokenClient.PostAsync("", Content)
            If Not Response.IsSuccessStatusCode Then Return False
            Dim ResponseContentString = Await Response.Content.ReadAsStringAsync()
            Dim JSONRead = JsonNode.Parse(ResponseContentString)?.AsObject
            If JSONRead Is Nothing Then Return False
            ' A missing property leaves its field Nothing through the null-conditional calls
            ' instead of throwing.
            MyAccessToken = JSONRead.Item("access_token")?.ToString
            MyIDToken = JSONRead.Item("id_token")?.ToString
            MyRefreshToken = JSONRead.Item("refresh_token")?.ToString
            Dim ExpireInSeconds As Integer = 3600
            Integer.TryParse(JSONRead.Item("expires_in")?.ToString, ExpireInSeconds)
            ' Expiry is kept in UTC; for example, an expires_in of 1800 sets it thirty minutes
            ' after the current UTC time.
            MyAccessTokenExpiry = Now.ToUniversalTime.AddSeconds(ExpireInSeconds)
            ' Success needs both the access and ID tokens to be non-blank; a missing refresh token
            ' does not fail the exchange.
            Return Not String.IsNullOrWhiteSpace(MyAccessToken) AndAlso Not String.IsNullOrWhiteSpace(MyIDToken)
        End Using
    End Function

#End Region
#Region "HttpClient"


    ''' <summary>
    ''' Returns False without touching the client when IsAuthenticated fails, which
    ''' GetResponseJsonArray reports as Error_OffLine.
    ''' </summary>
    Public Shared Async Function StartHttpClient() As Task(Of Boolean)
        Dim IsAuth = Await IsAuthenticated()
        If Not IsAuth Then Return False
        With HttpClient
            ' BaseAddress serves as an initialised flag, so base address, timeout and Accept
            ' header are set only once; HttpClient rejects these property changes after its first
            ' request, and adding the header again would duplicate it.
            If .BaseAddress Is Nothing Then
                .BaseAddress = APIAddress
                .Timeout = New TimeSpan(0, 0, My.Settings.CloudTimeOutInSeconds)
                .DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            End If
        End With
        Return True
    End Function
#End Region

#Region "Response Handling"

    ''' <summary>
    ''' Returns the APIResponse from CallLambdaOrGateWay with ResponseArray filled on success; any
    ''' exception is logged and becomes Error_Other.
    ''' </summary>
    Private Shared Async Function GetResponseJsonArray(MyURI As Uri, Partition As String, ReferenceOnly As Boolean, Query As String, CT As Threading.CancellationToken) As Task(Of APIResponse)

        Dim ResponseMessage As HttpResponseMessage = Nothing
        Try
            If Not Await StartHttpClient() Then Return New APIResponse With {.APIStatus = EnumAPIStatus.Error_OffLine}

            Using RequestMessage As New HttpRequestMessage(HttpMethod.Get, MyURI)
                AddHeaders(RequestMessage, Partition, ReferenceOnly, Query)
                Dim Response = Await CallLambdaOrGateWay(RequestMessage, CT)
                ' A nonzero status is returned unchanged, and only statuses of 100 or more are
                ' also logged with the response text.
                If Response.APIStatus <> 0 Then
                    If Response.APIStatus >= 100 Then DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"{Response.APIStatus} ({Response.ResponseString})", C_Message.InteractionLevel.TechnicalSilent)
                    Return Response
                End If
                Dim ResponseNode = JsonNode.Parse(Response.ResponseString)
                ' The body may be a bare array or an object wrapping the array in Items, and both
                ' end up in ResponseArray; an object without Items throws here and the catch
                ' reports Error_Other.
                If TypeOf ResponseNode Is JsonObject Then
                    Dim Items = ResponseNode("Items")
                    Response.ResponseArray = Items.AsArray
                Else
                    Response.ResponseArray = ResponseNode.AsArray
                End If
                Return Response
            End Using
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"SmartData Communication Error - {ex.Message}", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return New APIResponse With {.APIStatus = EnumAPIStatus.Error_Other}
        Finally
            ResponseMessage?.Dispose()
        End Try
    End Function

#End Region

#Region "Public Interface"


    Public Shared Async Function GetSSObjectAsync(SSObjectKey As SSObjectKey) As Task(Of ResponseSSObject)
        Dim mySSObjectCollection As New Collection(Of _SSObject)
        ' The cloud timeout token source is disposed whichever branch returns.
        Using Cts = DX.GetCT(DX.CancellationTimeOut.Cloud)

            ' A key without a partition is rejected before any request is sent.
            If SSObjectKey.Partition Is Nothing Then
                Return New ResponseSSObject With {.APIStatus = EnumAPIStatus.Error_SSObject, .SSObject = Nothing}
            End If

            Try
                Dim CallURI As String = $"/default/{SSObjectKey.ObjectType}/{SSObjectKey.UID}"
                Dim MyURI As New Uri(APIAddress, CallURI)
                Dim APIResponse = Await GetResponseJsonArray(MyURI, SSObjectKey.Partition, False, "", Cts.Token)
                If APIResponse.APIStatus <> 0 Then Return New ResponseSSObject With {.APIStatus = APIResponse.APIStatus}
                If APIResponse.ResponseArray Is Nothing Then
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"No Response was received from SmartData for {MyURI} with Partition {SSObjectKey.Partition}", C_Message.InteractionLevel.TechnicalSilent)
                    Return New ResponseSSObject With {.APIStatus = EnumAPIStatus.Error_Other}
                End If
                Dim ItemsFound As Boolean = True
                ' With ItemsFound fixed at True, these tests reduce to Count > 1 and Count = 0:
                ' two or more items abort as an inconsistency, zero gives Warning_DoesNotExist,
                ' and exactly one falls through.
                If ItemsFound = (APIResponse.ResponseArray.Count > 1) Then
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Internal Inconsistency - {APIResponse.ResponseArray.Count} items found For {SSObjectKey.Partition}/{SSObjectKey.ObjectType}/{SSObjectKey.UID} ", C_Message.InteractionLevel.TechnicalSilent)
                    Return New ResponseSSObject With {.APIStatus = EnumAPIStatus.Error_Other}
                End If
                If ItemsFound = (APIResponse.ResponseArray.Count = 0) Then
                    Return New ResponseSSObject With {.APIStatus = EnumAPIStatus.Warning_DoesNotExist}
                End If
                ' A Nothing result from converting the single item is reported as Error_Other.
                Dim SSObject = GetSSObjectFromResponseItem(SSObjectKey, APIResponse.ResponseArray.First)
                If SSObject Is Nothing Then Return New ResponseSSObject With {.APIStatus = EnumAPIStatus.Error_Other}
                ' APIStatus is 0 here, since every nonzero status returned earlier.
                Return New ResponseSSObject With {.APIStatus = APIResponse.APIStatus, .SSObject = SSObject}

            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "SmartData Communication Error", ex, C_Message.InteractionLevel.TechnicalSilent)
                Return New ResponseSSObject With {.APIStatus = EnumAPIStatus.Error_Other}
            End Try
        End Using

    End Function


#End Region


End Class
