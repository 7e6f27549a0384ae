' Sends authenticated HTTP requests and signs the user in to Cognito, both working on the Shared
' state of SSAPI. CallLambdaOrGateWay first awaits IsAuthenticated. Only in User or EC2 mode does
' it send the request through the shared HttpClient, then it maps the status and body text to an
' APIResponse. LogIn sets AuthenticationMode and builds the Cognito credentials, provider and user
' pool. It then signs in by SRP, using a prompted or decrypted password, or through SSOlogin in
' its UserSSO branch, and stores tokens, CurrentCognitoUser and CurrentCognitoRoleObjects for
' later calls.
Imports System.Net.Http
Imports Amazon
Imports Amazon.CognitoIdentity
Imports Amazon.Extensions.CognitoAuthentication
Imports DX

Partial Public Class SSAPI
    Public Shared Async Function CallLambdaOrGateWay(Request As HttpRequestMessage, CT As System.Threading.CancellationToken) As Task(Of APIResponse)

        ' When not authenticated, no request is sent, and the caller gets Error_OffLine with a
        ' null ResponseString.
        If Await IsAuthenticated() = False Then
            Dim XR As New APIResponse
            XR.ResponseString = Nothing
            XR.APIStatus = EnumAPIStatus.Error_OffLine
            Return XR

        End If

        Select Case AuthenticationMode

            Case EnumAuthenticationMode.User, EnumAuthenticationMode.EC2
                ' ResponseContentRead buffers the whole body before returning, and CT can cancel
                ' both the send and the following read.
                Dim RH As HttpResponseMessage = Await HttpClient.SendAsync(Request, HttpCompletionOption.ResponseContentRead, CT)

                Dim Result = Await RH.Content.ReadAsStringAsync(CT)

                ' A failed status is classified by searching the body text. The
                ' conditional-request phrase is checked first, so a body containing both phrases
                ' is reported as Error_CannotSaveAsCloudChanged.
                If Not RH.IsSuccessStatusCode Then
                    If Result.Contains("The conditional request failed", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim XR1 As New SSAPI.APIResponse
                        XR1.ResponseString = Result
                        XR1.APIStatus = SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged
                        Return XR1

                    End If

                    ' Despite the non-success status, this case is reported as a warning that the
                    ' save happened, with the body kept for display.
                    If Result.Contains("Error updating Cognito User", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim XR As New APIResponse
                        XR.ResponseString = Result
                        XR.APIStatus = EnumAPIStatus.Warning_SavedWithErrors
                        Return XR

                    End If

                    Dim XR2 As New APIResponse
                    XR2.ResponseString = Result
                    XR2.APIStatus = EnumAPIStatus.Error_Other
                    Return XR2

                End If


                ' A successful call never returns a null ResponseString, so callers can parse it
                ' without a null check.
                If Result Is Nothing Then Result = ""
                Dim xr3 As New APIResponse
                xr3.ResponseString = Result
                xr3.APIStatus = EnumAPIStatus.OK
                Return xr3


            ' Any other mode, such as LoggingIn or LoginRequired, gets Error_Other without any
            ' request being sent.
            Case Else
                Dim XR As New APIResponse
                XR.ResponseString = "Unsupported API"
                XR.APIStatus = EnumAPIStatus.Error_Other
                Return XR

        End Select


    End Function

    ''' <summary>
    ''' Guards against overlapping LogIn calls. It is set inside the Try and cleared in the Finally.
    ''' </summary>
    Private Shared LogInInProgress As Boolean

    Public Shared Async Function LogIn() As Task(Of Boolean)

        ' Returning Nothing from a Task(Of Boolean) yields False, so a concurrent second call
        ' reports failure instead of waiting for the first.
        If AuthenticationMode = EnumAuthenticationMode.LoggingIn OrElse LogInInProgress Then Return Nothing

        ' Set before the EC2 check so that any overlapping call already sees LoggingIn.
        AuthenticationMode = EnumAuthenticationMode.LoggingIn

        If CalledFromEC2() Then
            AuthenticationMode = EnumAuthenticationMode.EC2
            ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "EC2 execution ", C_Message.InteractionLevel.TechnicalSilent)

        Else
            AuthenticationMode = EnumAuthenticationMode.User

        End If


        Try
            LogInInProgress = True
            ' The credentials, provider and pool are rebuilt on each login in USEast1 and replace
            ' the shared fields used by later calls.
            MyAWSCredentials = New CognitoAWSCredentials(My.Settings.CognitoIdentityPool, RegionEndpoint.USEast1)
            provider = New Amazon.CognitoIdentityProvider.AmazonCognitoIdentityProviderClient(MyAWSCredentials, RegionEndpoint.USEast1)
            userPool = New CognitoUserPool(My.Settings.CognitoUserPool, My.Settings.CognitoAppId, provider)


            Dim E, P As String

            Select Case AuthenticationMode

                Case EnumAuthenticationMode.User, EnumAuthenticationMode.EC2

                    Select Case AuthenticationMode

                        Case EnumAuthenticationMode.User
                            ' RP.Key holds the email entered in the prompt, and RP.Value holds the
                            ' password.
                            Dim RP = VDXPassWord.GetPassword("SmartData Cloud Logon", False, True, My.Settings.RegisteredEmail)

                            ' An empty or blank password returns False. The Finally still clears
                            ' LogInInProgress.
                            If RP.Value Is Nothing OrElse RP.Value.Trim = "" Then Return False

                            ' A changed email is saved to settings, so it becomes the default in
                            ' the next prompt.
                            If RP.Key <> My.Settings.RegisteredEmail Then
                                My.Settings.RegisteredEmail = RP.Key
                                My.Settings.Save()
                                ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Username has been changed to " & RP.Key, C_Message.InteractionLevel.TechnicalSilent)

                            End If

                            P = RP.Value
                            E = My.Settings.RegisteredEmail

                        Case EnumAuthenticationMode.EC2

                            ' E has not been assigned yet here, so NZ turns it into the registered
                            ' email.
                            If DXC.NZ(E, "") = "" Then E = My.Settings.RegisteredEmail
                            ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Background execution ", C_Message.InteractionLevel.TechnicalSilent)
                            P = BL_DXSecurityAES.DecryptPassword(My.Settings.EC2certificate, "DX", Nothing)

                    End Select


                    CurrentCognitoUser = New CognitoUser(E, My.Settings.CognitoAppId, userPool, provider)
                    ' Secure Remote Password sign-in with the library's CognitoUser, using the
                    ' email as the user name.
                    Dim r = Await CurrentCognitoUser.StartWithSrpAuthAsync(New InitiateSrpAuthRequest() With {
                        .Password = P
                    })

                    ' GetCreds receives the auth result before GetUserAsync, which sends
                    ' MyAccessToken.
                    GetCreds(r)
                    Dim cognitoUserInfo = Await provider.GetUserAsync(New Amazon.CognitoIdentityProvider.Model.GetUserRequest() With {.AccessToken = MyAccessToken})

                    Dim CognitoAttributes = cognitoUserInfo.UserAttributes
                    ' Only the "custom:Roles" attribute is used, and its JSON value becomes a list
                    ' of RoleObject. If that attribute is absent, FirstOrDefault leaves
                    ' CurrentCognitoRoleObjects as Nothing.
                    Dim Roles = From c In CognitoAttributes Where c.Name = "custom:Roles" Select DXJSON.MDeserialize(Of List(Of SDUser.RoleObject))(c.Value)
                    CurrentCognitoRoleObjects = Roles.FirstOrDefault

                    ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Successfully signed in", C_Message.InteractionLevel.TechnicalSilent)
                    ScriptWorker.DXStatus.Analyze()

                    Return True

                Case EnumAuthenticationMode.UserSSO

                    Try
                        Dim TT = Await SSOlogin.LoginAsync()

                        ' 1. Cache the TokenResponse
                        MyIDToken = TT.IdToken
                        MyRefreshToken = TT.RefreshToken
                        MyAccessToken = TT.AccessToken
                        ' The expiry is stored in UTC. For example, an ExpiresIn of 3600 gives the
                        ' current UTC time plus one hour.
                        MyAccessTokenExpiry = Now.ToUniversalTime.AddSeconds(TT.ExpiresIn)

                        Dim cognitoUserInfo = Await provider.GetUserAsync(New Amazon.CognitoIdentityProvider.Model.GetUserRequest() With {.AccessToken = MyAccessToken})

                        Dim CognitoAttributes = cognitoUserInfo.UserAttributes
                        Dim Roles = From c In CognitoAttributes Where c.Name = "custom:Roles" Select DXJSON.MDeserialize(Of List(Of SDUser.RoleObject))(c.Value)
                        CurrentCognitoRoleObjects = Roles.FirstOrDefault

                        ' The user name is resolved in order: the GetUser name, then the
                        ' cognito:username claim, then the email claim. If none is found, an
                        ' exception is thrown.
                        Dim user As String = cognitoUserInfo?.Username
                        If String.IsNullOrWhiteSpace(user) Then
                            user = GetClaimFromJwt(MyIDToken, "cognito:username")
                        End If

                        If String.IsNullOrWhiteSpace(user) Then
                            ' Fall back to email or any unique claim
                            user = GetClaimFromJwt(MyIDToken, "email")
                        End If

                        If String.IsNullOrWhiteSpace(user) Then

                            Throw New Exception("Unable to determine Cognito username from SSO token.")

                        End If

                        CurrentCognitoUser = New CognitoUser(user, My.Settings.CognitoAppId, userPool, provider)
                        Return True

                    Catch ex As Exception

                        ' This inner Catch only writes to the console, so the outer Catch does not
                        ' clear tokens or set LoginRequired for SSO failures.
                        Console.WriteLine($"Login failed: {ex.Message}")
                    End Try


                Case Else
                    ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Unable to sign in", C_Message.InteractionLevel.TechnicalSilent)
                    ScriptWorker.DXStatus.Analyze()
                    Return False

            End Select


        Catch ex As Exception
            ' Clearing every token and setting LoginRequired means CallLambdaOrGateWay sends
            ' nothing until a later LogIn succeeds.
            MyIDToken = Nothing
            MyRefreshToken = Nothing
            MyAccessTokenExpiry = Nothing
            MyAccessToken = Nothing

            AuthenticationMode = EnumAuthenticationMode.LoginRequired
            ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to sign in: " & ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            ScriptWorker.DXStatus.Analyze()
            Return False

        Finally
            ' Runs on every exit from the Try, including the early Return False after an empty
            ' password.
            LogInInProgress = False

        End Try


        ' Reached only after the SSO branch's exception was caught. The function then ends without
        ' a Return, so its Boolean result is False.
        ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Successfully signed in", C_Message.InteractionLevel.TechnicalSilent)

    End Function


End Class
