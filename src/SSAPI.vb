' Keeps the signed-in user's Cognito tokens and role objects in shared fields, and builds on them
' to call the SmartData API. IsAuthenticated decides from AuthenticationMode and the cached tokens
' whether a call may go ahead. When the access token is within five minutes of expiry it refreshes
' them through GetCreds. LogOff clears the tokens, the roles and the object key directory.
' CheckAuthorizationLocal checks the cached roles against an object key and an action without a
' network call. Response items are turned into object keys or deserialized objects whose metadata
' is copied back onto the key.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports DX.ScriptWorker

Partial Public Class SSAPI

    Public Shared Sub SmartDataOnlineCredentialsFromAzure(LicenseServerResponse As String)


    End Sub

#Region "Authentication and Authorisation"


    Shared MyAWSCredentials As Amazon.CognitoIdentity.CognitoAWSCredentials
    Shared provider As Amazon.CognitoIdentityProvider.AmazonCognitoIdentityProviderClient

    Shared userPool As Amazon.Extensions.CognitoAuthentication.CognitoUserPool
    Public Shared Property CurrentCognitoUser As Amazon.Extensions.CognitoAuthentication.CognitoUser
    ''' <summary>
    ''' The ID token is what IsAuthenticated treats as "signed in", and AddHeaders sends it as
    ''' Authorization. The expiry is kept in UTC so it compares directly with UTC now plus five
    ''' minutes.
    ''' </summary>
    Shared MyIDToken As String
    Shared MyAccessToken As String
    Shared MyAccessTokenExpiry As DateTime
    Shared MyRefreshToken As String

    Shared LockObject As New Object

    Public Shared Property AuthenticationMode As EnumAuthenticationMode

    Shared WebAuthenticationFinished As Boolean
    Shared SSOlogin As New CognitoFederatedLogin

    Shared TokenClient As New HttpClient With {.BaseAddress = New Uri("https://auth.example/oauth2/token")}
    ''' <summary>
    ''' LoginRequired and WorkingOffLine return False without touching tokens; every other mode
    ''' falls through to the token check. Failures are reported to DXStatus and turned into False,
    ''' so callers never see an exception from here.
    ''' </summary>
    Shared Async Function IsAuthenticated() As Task(Of Boolean)
        Try
            Select Case AuthenticationMode
                Case EnumAuthenticationMode.LoginRequired, EnumAuthenticationMode.WorkingOffLine
                    Return False


                Case Else
                    'Continue
            End Select


            Try
                If MyIDToken Is Nothing Then
                    'Not authorised!
                    Return False
                Else
                    ' Example: if the expiry is 12:03 UTC and now is 12:00, then 12:03 <= 12:05
                    ' and a refresh runs. An expiry of 12:10 returns True with the cached tokens.
                    If MyRefreshToken IsNot Nothing AndAlso MyAccessTokenExpiry <= DateAndTime.Now.ToUniversalTime.AddMinutes(5) Then
                        Dim myrefreshtokenauthrequest As New Amazon.Extensions.CognitoAuthentication.InitiateRefreshTokenAuthRequest With {.AuthFlowType = Amazon.CognitoIdentityProvider.AuthFlowType.REFRESH_TOKEN_AUTH}

                        ' CurrentCognitoUser must already be set from sign-in; if it is Nothing,
                        ' the resulting exception lands in the inner Catch and clears the tokens.
                        Dim AuthResponse = Await CurrentCognitoUser.StartWithRefreshTokenAuthAsync(myrefreshtokenauthrequest)
                        GetCreds(AuthResponse)

                        ' GetCreds either stores new tokens or calls LogOff, which sets MyIDToken
                        ' to Nothing, so this check reports which happened.
                        If MyIDToken IsNot Nothing Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If



                End If
            Catch ex As Exception
                ' Unlike LogOff, this also drops the refresh token and expiry, so later calls
                ' return False until a new sign-in supplies tokens.
                MyIDToken = Nothing
                MyRefreshToken = Nothing
                MyAccessTokenExpiry = DateTime.MinValue
                MyAccessToken = Nothing
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to sign in: " & ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            End Try
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.ToString, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' A response without an AuthenticationResult, such as a pending challenge, is treated as
    ''' failure and signs the user out.
    ''' </summary>
    Private Shared Sub GetCreds(AuthResponse As Amazon.Extensions.CognitoAuthentication.AuthFlowResponse)


        If AuthResponse Is Nothing OrElse AuthResponse.AuthenticationResult Is Nothing Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Authentication failure - Password may need to be changed?", C_Message.InteractionLevel.TechnicalForceInteraction)
            LogOff()

        Else
            MyIDToken = AuthResponse.AuthenticationResult.IdToken
            MyAccessToken = AuthResponse.AuthenticationResult.AccessToken
            ' ExpiresIn is in seconds from now; 3600 puts the expiry one hour after the current
            ' UTC time.
            MyAccessTokenExpiry = DateAndTime.Now.ToUniversalTime.AddSeconds(AuthResponse.AuthenticationResult.ExpiresIn.Value)
            ' If the response carries no refresh token, the existing one is kept so the next
            ' refresh can still run.
            MyRefreshToken = If(String.IsNullOrEmpty(AuthResponse.AuthenticationResult.RefreshToken), MyRefreshToken, AuthResponse.AuthenticationResult.RefreshToken)

        End If


    End Sub

    ''' <summary>
    ''' Reads one claim from the token's payload segment without checking its signature. Any
    ''' malformed input yields Nothing rather than an exception.
    ''' </summary>
    Private Shared Function GetClaimFromJwt(jwtToken As String, claimName As String) As String
        Try
            If String.IsNullOrWhiteSpace(jwtToken) Then
                Return Nothing
            End If

            Dim parts As String() = jwtToken.Split("."c)
            If parts.Length < 2 Then
                Return Nothing
            End If

            ' The payload is base64url; swapping these characters and padding it lets
            ' Convert.FromBase64String read it.
            Dim payload As String = parts(1).Replace("-", "+").Replace("_", "/")
            ' Example: a 10-character payload gives 10 Mod 4 = 2, so "==" pads it to 12. A
            ' remainder of 1 cannot be valid base64, so that case gives up.
            Select Case payload.Length Mod 4
                Case 2
                    payload &= "=="
                Case 3
                    payload &= "="
                Case 1
                    Return Nothing
            End Select

            Dim payloadBytes As Byte() = Convert.FromBase64String(payload)
            Dim payloadJson As String = System.Text.Encoding.UTF8.GetString(payloadBytes)
            Dim claims As JsonObject = JsonNode.Parse(payloadJson)?.AsObject()
            Return claims?(claimName)?.ToString()

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Keys in the directory carry owner and status metadata fetched under the previous user, so
    ''' they are dropped when the user changes.
    ''' </summary>
    Private Shared Sub ClearCachesAfterUserchange()
        SSObjectKey.SSObjectKeyDirectory.Clear()
    End Sub


    Public Shared Function AuthenticationStatus() As String
        Select Case AuthenticationMode
            Case EnumAuthenticationMode.LoginRequired
                Return ("Not logged on")
            Case EnumAuthenticationMode.LoggingIn
                Return ("Loggin in...")
            Case EnumAuthenticationMode.User, EnumAuthenticationMode.UserSSO
                If CurrentCognitoUser IsNot Nothing Then

                    Return (String.Format("Signed in as {0}", CurrentCognitoUser?.Username))
                Else
                    Return "Username is missing"
                End If
            Case EnumAuthenticationMode.EC2
                ' The null-conditional lets this show an empty name instead of throwing when no
                ' user is set.
                Return (String.Format("EC2 Signed in as {0}", CurrentCognitoUser?.Username))
            Case EnumAuthenticationMode.WorkingOffLine
                Return ("Working off-line")
            Case Else
                Return "Not authenticated"
        End Select
    End Function

    ''' <summary>
    ''' Setting the mode to LoginRequired is enough for IsAuthenticated to return False, even though
    ''' the refresh token and expiry are left as they are.
    ''' </summary>
    Public Shared Sub LogOff()

        MyAccessToken = Nothing
        MyIDToken = Nothing
        AuthenticationMode = EnumAuthenticationMode.LoginRequired
        CurrentCognitoRoleObjects = Nothing
        ClearCachesAfterUserchange()

        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Signed out from SmartData", C_Message.InteractionLevel.TechnicalSilent)

    End Sub

    Shared GetExceptions As String = "RoleTeamUser"


    ''' <summary>
    ''' Returns True only when EC2USER holds non-blank text. In that case it also copies that value
    ''' and EC2LICENCE into the user settings.
    ''' </summary>
    Public Shared Function CalledFromEC2() As Boolean
        Dim ec2user As String = Environment.GetEnvironmentVariable("EC2USER")

        If ec2user Is Nothing OrElse ec2user.Trim = "" Then
            Return False
        Else
            My.Settings.RegisteredEmail = ec2user
            My.Settings.EC2certificate = Environment.GetEnvironmentVariable("EC2LICENCE")
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "EC2 execution with User " & ec2user, C_Message.InteractionLevel.TechnicalSilent)

            Return True
        End If

    End Function
    ''' <summary>
    ''' Nothing or empty denies every local authorization check; LogOff resets it to Nothing.
    ''' </summary>
    Shared CurrentCognitoRoleObjects As List(Of SDUser.RoleObject)

    ''' <summary>
    ''' We need to keep for temporary Access Check Responses
    ''' This is the main access check for instances where we can work local first
    ''' </summary>
    Public Shared Function CheckAuthorizationLocal(SSOBJKEY As SSObjectKey, Action As String) As Boolean

        If CurrentCognitoRoleObjects Is Nothing OrElse CurrentCognitoRoleObjects.Count = 0 Then
            Return False
        End If

        For Each Roleobj As SDUser.RoleObject In CurrentCognitoRoleObjects
            If Roleobj.L Is Nothing OrElse Roleobj.L.Count = 0 Then
                'Role cannot give
            Else
                For Each AO As SDUser.AuthObject In Roleobj.L
                    ' All six conditions must hold for one auth object; a match in any role grants
                    ' access. An M of "*" allows any owner, otherwise the current user must own
                    ' the key.
                    If CheckAuth(AO.P, SSOBJKEY.Partition) And
                       CheckAuth(AO.O, SSOBJKEY.ObjectType) And
                       CheckAuth(AO.U, SSOBJKEY.UID) And
                       CheckAuth(AO.S, SSOBJKEY.KeyStatus) And
                       (AO.M = "*" OrElse CurrentCognitoUser.Username = SSOBJKEY.KeyOwner) And
                       CheckAuth(AO.A, Action) Then

                        Return True
                    End If

                Next

            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' Av is a comma-separated permission list. A Nothing list denies, while a Nothing value to
    ''' check allows.
    ''' </summary>
    Private Shared Function CheckAuth(Av As String, Ch As String) As Boolean

        If Av Is Nothing Then Return False
        If Ch Is Nothing Then Return True

        Dim Arrarr = Av.Split(","c)
        ' Entries are trimmed and lowercased so "Sales, HR" matches "hr".
        Dim Arr = From x In Arrarr Select x.Trim.ToLower


        ' Each entry is also tried as a regular expression, so "inv.*" matches "Invoice". Patterns
        ' are unanchored, so an entry matches anywhere inside the value. An entry that is not a
        ' valid pattern throws from Regex.IsMatch.
        Return Arr.Contains("*") OrElse
               Arr.Contains(Ch.ToLower) OrElse
               Arr.Any(Function(x) System.Text.RegularExpressions.Regex.IsMatch(Ch, x, System.Text.RegularExpressions.RegexOptions.IgnoreCase))

    End Function
#End Region

#Region "API Helpers"

    Private Shared Property HttpClient As HttpClient
    Private Shared ReadOnly Property APIAddress As Uri
    ''' <summary>
    ''' Runs once before any shared member is used. A SmartSuiteAPI setting that is not an absolute
    ''' URI makes the Uri constructor throw, which fails the type initializer.
    ''' </summary>
    Shared Sub New()

        HttpClient = New HttpClient
        APIAddress = New Uri(My.Settings.SmartSuiteAPI)

    End Sub
    ''' <summary>
    ''' The Authorization header carries the raw ID token with no scheme prefix. This overload adds
    ''' query and reference-only flags for listing requests.
    ''' </summary>
    Private Shared Sub AddHeaders(Request As HttpRequestMessage, Partition As String, ReferenceOnly As Boolean, Query As String)

        Request.Headers.Add("Partition", Partition)
        Request.Headers.Add("ReferenceOnly", ReferenceOnly.ToString)
        Request.Headers.Add("Authorization", MyIDToken)
        Request.Headers.Add("Query", Query)
        Request.Headers.Add("version", DX.ScriptWorker.DXVersion)

    End Sub
    Private Shared Sub AddHeaders(Request As HttpRequestMessage, Partition As String)

        Request.Headers.Add("Partition", Partition)
        Request.Headers.Add("Authorization", MyIDToken)

        Request.Headers.Add("version", DX.ScriptWorker.DXVersion)

    End Sub

    Public Class APIResponse
        Public Property APIStatus As EnumAPIStatus
        Public Property ResponseString As String
        Public Property ResponseArray As System.Text.Json.Nodes.JsonArray

    End Class

    ''' <summary>
    ''' Before deserializing, PK and SK are joined with "#" and must equal the requested key's
    ''' string. For example, PK "A" and SK "B" must give "A#B", otherwise the item is rejected with
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetSSObjectFromResponseItem(objectKey As SSObjectKey, ResponseItem As System.Text.Json.Nodes.JsonNode) As _SSObject

        Try
            Using doc As JsonDocument = JsonDocument.Parse(ResponseItem.ToString)
                Dim PKString = doc.RootElement.GetProperty("PK").ToString

                If Not objectKey.ToKeyString = PKString & "#" & doc.RootElement.GetProperty("SK").ToString Then
                    DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, String.Format("Internal Error - ObjectKey mismatch {0}", objectKey.ToString), C_Message.InteractionLevel.TechnicalForceInteraction)
                    Return Nothing

                End If
            End Using
            ' The key's TechnicalType picks the concrete type, and FollowUpDeserialization runs
            ' before any metadata is read.
            Dim SSOBJECT = DXJSON.MDeserialize(ResponseItem.ToString, objectKey.TechnicalType)
            SSOBJECT.FollowUpDeserialization()

            ' The server's metadata is copied back onto the key, and LastRetrievedModifiedAt
            ' records the timestamp seen when the object was fetched.
            objectKey.KeyLastModifiedAt = SSOBJECT.LastModifiedAt
            objectKey.KeyStatus = SSOBJECT.Status
            objectKey.KeyOwner = SSOBJECT.Owner
            objectKey.KeyName = SSOBJECT.Name
            SSOBJECT.LastRetrievedModifiedAt = SSOBJECT.LastModifiedAt
            SSOBJECT.MyObjectKey = objectKey

            Return (SSOBJECT)

        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, String.Format("SmartData Communication Error - {0}", ex.Message), ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Shape of a key-only response item; its lowercase property names are what the JSON binds to.
    ''' </summary>
    Public Class SSObjectKeyRef
        <System.Text.Json.Serialization.JsonPropertyName("PK")>
        Public Property PK As String

        <System.Text.Json.Serialization.JsonPropertyName("SK")>
        Public Property SK As String

        'Text.Json Serialization does not seem to like reserved words as parameter names, JSONProperty works also ?
        'So just change to lowercase and off we go .....
        Public Property name As String
        Public Property status As String
        Public Property lastModifiedAt As Date
        Public Property owner As String

        Public Property referencedObjects As SSObjectKey

    End Class
    Private Shared Function GetSSObjectKeyFromResponseItem(ResponseItem As System.Text.Json.Nodes.JsonNode) As SSObjectKey
        Dim aa = DXJSON.MDeserialize(Of SSObjectKeyRef)(ResponseItem.ToJsonString)

        ' The key is looked up by the joined "PK#SK" string, and the item's metadata then
        ' overwrites that key's fields.
        Dim objectKey As SSObjectKey = SSObjectKey.GetObjectKey(aa.PK & "#" & aa.SK)

        objectKey.KeyLastModifiedAt = aa.lastModifiedAt
        objectKey.KeyName = aa.name
        objectKey.KeyOwner = aa.owner
        objectKey.KeyStatus = aa.status
        objectKey.KeyReferencedObjects = aa.referencedObjects

        Return objectKey

    End Function

    ''' <summary>
    ''' An initial and maximum count of one lets only one holder in at a time.
    ''' </summary>
    Private Shared ReadOnly Property SemaphoreSlim As New Threading.SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Allows up to ten attempts with a 150 ms pause after each IOException or
    ''' UnauthorizedAccessException, about 1.5 s in all, before throwing. A file that is already
    ''' gone counts as success, and other exception types propagate at once.
    ''' </summary>
    Private Shared Sub DeleteWithRetry(path As String)
        For i = 1 To 10
            Try
                If File.Exists(path) Then
                    File.Delete(path)
                End If
                Return
            Catch ex As IOException
                Threading.Thread.Sleep(150)
            Catch ex As UnauthorizedAccessException
                Threading.Thread.Sleep(150)
            End Try
        Next

        Throw New IOException($"Could not delete temp file after retries: {path}")
    End Sub



#End Region

    ''' <summary>
    ''' These response wrappers pair an API status with the payload of one call type.
    ''' </summary>
    Public Class ResponseSSObject
        Public Property APIStatus As SSAPI.EnumAPIStatus
        Public Property SSObject As _SSObject


    End Class

    Public Class ResponseObjectKeys
        Public Property APIStatus As SSAPI.EnumAPIStatus
        Public Property ListofKeys As List(Of SSObjectKey)
    End Class

    Public Class ResponseDocumentKeys
        Public Property APIStatus As SSAPI.EnumAPIStatus
        Public Property ListofS3Keys As List(Of String)
    End Class

    Public Class ResponseCreateProcess
        Public Property APIStatus As SSAPI.EnumAPIStatus
        Public Property ProcessObject As SSObjectKey
    End Class

End Class
