' Runs an OAuth 2.0 authorization-code sign-in with PKCE against a Cognito hosted domain from a
' desktop process. LoginAsync drives it: GeneratePKCE and GenerateRandomString fill the verifier,
' challenge and state fields, BuildAuthorizationUrl puts them into the authorize URL,
' StartListenerAndGetCodeAsync opens the system browser and waits on a loopback HttpListener for
' the redirect, and ExchangeCodeForTokensAsync posts the code and verifier to the token endpoint.
' Those fields are shared instance state, so they must be set before the URL is built and read
' again at exchange time; two logins running at once on one instance would overwrite each other.
' RefreshTokensAsync and LogOff need only the configured domain and client id.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Web

''' <summary>
''' Handles Cognito Federated Login via Hosted UI using Authorization Code flow.
''' Opens a browser for the user to complete login with ObroVik credentials.
''' </summary>
Public Class CognitoFederatedLogin

    ' ---- CONFIG ----
    Private CognitoDomain As String
    Private ClientId As String

    ' Loopback redirect URI for desktop apps
    Private Const RedirectUri As String = "http://localhost:7890/callback/"

    Private Const Region As String = "us-east-1"
    ''' <summary>
    ''' Sent as identity_provider, so the hosted UI goes straight to this provider instead of
    ''' showing its own provider choice.
    ''' </summary>
    Private Const IdentityProviderName As String = "ObroVik-Azure-IDP"
    Private Const Scopes As String = "openid profile email"

    ' ---- PKCE state ----
    Private _codeVerifier As String
    Private _codeChallenge As String
    ''' <summary>
    ''' Per-login random value: sent in the authorize URL and compared with the state echoed back on
    ''' the callback.
    ''' </summary>
    Private _state As String

    ''' <summary>
    ''' Settings are read once here and not validated; only LogOff checks them for blanks, while the
    ''' login and refresh paths use them as they are.
    ''' </summary>
    Public Sub New()
        CognitoDomain = My.Settings.CognitoDomain
        ClientId = My.Settings.CognitoFederatedClientId
    End Sub

    ''' <summary>
    ''' The verifier is 64 characters from the unreserved set. The challenge is the SHA-256 of its
    ''' UTF-8 bytes in base64url without padding, as the S256 method requires.
    ''' </summary>
    Private Sub GeneratePKCE()
        _codeVerifier = GenerateRandomString(64)
        Using sha As SHA256 = SHA256.Create()
            Dim challenge As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(_codeVerifier))
            ' Base64 becomes base64url by swapping '+' and '/' and dropping '='; the 32-byte hash
            ' gives 44 base64 characters ending in one '=', so the challenge is 43 characters.
            _codeChallenge = Convert.ToBase64String(challenge).Replace("+", "-").Replace("/", "_").TrimEnd("="c)
        End Using
    End Sub

    ''' <summary>
    ''' Every value is URL-encoded with HttpUtility.UrlEncode, so the spaces in the scope list
    ''' become '+'. The redirect_uri here must match the one sent again in the token exchange.
    ''' </summary>
    Private Function BuildAuthorizationUrl() As String
        Dim url As New StringBuilder()
        url.Append($"{CognitoDomain}/oauth2/authorize?")
        url.Append("response_type=code")
        url.Append($"&client_id={HttpUtility.UrlEncode(ClientId)}")
        url.Append($"&redirect_uri={HttpUtility.UrlEncode(RedirectUri)}")
        url.Append($"&scope={HttpUtility.UrlEncode(Scopes)}")
        url.Append($"&state={HttpUtility.UrlEncode(_state)}")
        url.Append($"&code_challenge={HttpUtility.UrlEncode(_codeChallenge)}")
        url.Append("&code_challenge_method=S256")

        ' IdentityProviderName is a non-empty constant, so identity_provider is appended on every
        ' call.
        If Not String.IsNullOrEmpty(IdentityProviderName) Then
            url.Append($"&identity_provider={HttpUtility.UrlEncode(IdentityProviderName)}")
        End If

        Return url.ToString()
    End Function

    ''' <summary>
    ''' Opens the hosted logout endpoint in the default browser. It clears no tokens itself, so the
    ''' caller must discard any it holds.
    ''' </summary>
    Public Sub LogOff(Optional postLogoutRedirectUri As String = Nothing)
        If String.IsNullOrWhiteSpace(CognitoDomain) Then
            Throw New Exception("CognitoDomain is not configured.")
        End If

        If String.IsNullOrWhiteSpace(ClientId) Then
            Throw New Exception("CognitoFederatedClientId is not configured.")
        End If

        Dim logoutRedirect = postLogoutRedirectUri
        ' With no argument, the loopback callback address is used as the logout return address.
        If String.IsNullOrWhiteSpace(logoutRedirect) Then
            logoutRedirect = RedirectUri
        End If

        If String.IsNullOrWhiteSpace(logoutRedirect) Then
            Throw New Exception("Post logout redirect URI is required.")
        End If

        ' The trailing slash is trimmed from the domain so that "/logout" does not produce a
        ' double slash.
        Dim logoutUrl = $"{CognitoDomain.TrimEnd("/"c)}/logout?client_id={HttpUtility.UrlEncode(ClientId)}&logout_uri={HttpUtility.UrlEncode(logoutRedirect)}"

        Dim logoutStart As New ProcessStartInfo() With {
            .FileName = logoutUrl,
            .UseShellExecute = True
        }
        Process.Start(logoutStart)
    End Sub

    ''' <summary>
    ''' Each random byte picks a character by taking it modulo the 66-character alphabet. For
    ''' example, byte 200 gives 200 mod 66 = 2, which is 'C'. The output length always equals the
    ''' requested length.
    ''' </summary>
    Private Function GenerateRandomString(length As Integer) As String
        Dim randomBytes(length - 1) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(randomBytes)
        End Using

        Dim result As New StringBuilder(length)
        Dim letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-._~"
        For Each item In randomBytes
            result.Append(letters(item Mod letters.Length))
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' The order matters: the PKCE pair and state must exist before the URL is built, and the same
    ''' verifier must still be in place when the code is exchanged.
    ''' </summary>
    Public Async Function LoginAsync() As Task(Of TokenResponse)
        Dim authUrl As String
        Dim authCode As String
        Dim result As TokenResponse

        GeneratePKCE()
        _state = GenerateRandomString(32)
        authUrl = BuildAuthorizationUrl()
        ' Waits until the browser is redirected to the loopback address. There is no timeout, so
        ' this await lasts until a request arrives.
        authCode = Await StartListenerAndGetCodeAsync(authUrl)

        ' Covers a callback that carries neither a code nor an error, which
        ' StartListenerAndGetCodeAsync returns as Nothing.
        If String.IsNullOrEmpty(authCode) Then
            Throw New Exception("Failed to receive authorization code from Cognito.")
        End If

        result = Await ExchangeCodeForTokensAsync(authCode)
        Return result

    End Function

    ''' <summary>
    ''' The listener starts before the browser opens, so the redirect cannot arrive before anything
    ''' is listening on the port.
    ''' </summary>
    Private Async Function StartListenerAndGetCodeAsync(authUrl As String) As Task(Of String)
        Dim listener As HttpListener
        Dim psi As ProcessStartInfo

        listener = New HttpListener()
        listener.Prefixes.Add(RedirectUri)

        Try
            listener.Start()

            psi = New ProcessStartInfo With {
                .FileName = authUrl,
                .UseShellExecute = True
            }
            Process.Start(psi)

            Console.WriteLine("Browser opened for SSO login. Waiting for callback...")

            ' Only the first request that reaches the prefix is handled; its query string alone
            ' decides the outcome.
            Dim context As HttpListenerContext = Await listener.GetContextAsync()
            Dim request As HttpListenerRequest = context.Request
            Dim query As String = request.Url.Query
            Dim parsed As NameValueCollection = HttpUtility.ParseQueryString(query)

            Dim receivedState As String = parsed("state")
            Dim authCodeParam As String = parsed("code")
            Dim errorParam As String = parsed("error")

            Dim response As HttpListenerResponse = context.Response

            ' An error page is written and the response closed before throwing, so the browser tab
            ' shows the failure instead of hanging.
            If Not String.IsNullOrEmpty(errorParam) Then
                Dim errorContent As String = $"<html><body><h2>Login Failed</h2><p>Error: {errorParam}</p></body></html>"
                Dim errorBytes As Byte() = Encoding.UTF8.GetBytes(errorContent)
                response.ContentLength64 = errorBytes.Length
                Await response.OutputStream.WriteAsync(errorBytes, 0, errorBytes.Length)
                response.Close()
                Throw New Exception($"Authentication error: {errorParam}")
            End If

            ' VB string comparison treats a missing state (Nothing) as empty, so an absent state
            ' also counts as a mismatch here.
            If receivedState <> _state Then
                Dim stateErrorContent As String = "<html><body><h2>Login Failed</h2><p>State mismatch - possible CSRF attack.</p></body></html>"
                Dim stateBytes As Byte() = Encoding.UTF8.GetBytes(stateErrorContent)
                response.ContentLength64 = stateBytes.Length
                Await response.OutputStream.WriteAsync(stateBytes, 0, stateBytes.Length)
                response.Close()
                Throw New Exception("State parameter mismatch. Possible CSRF attack.")
            End If

            Dim successContent As String = "<html><body><h2>Login Successful!</h2><p>You can close this window.</p></body></html>"
            Dim successBytes As Byte() = Encoding.UTF8.GetBytes(successContent)
            response.ContentLength64 = successBytes.Length
            Await response.OutputStream.WriteAsync(successBytes, 0, successBytes.Length)
            response.Close()

            ' This may be Nothing if the redirect had no code parameter; LoginAsync rejects that.
            Return authCodeParam

        Finally
            ' Runs on success and on every throw above, so port 7890 is released for the next
            ' login.
            listener.Stop()
            listener.Close()
        End Try

    End Function

    ''' <summary>
    ''' The server hashes code_verifier and compares it with the challenge sent earlier, which ties
    ''' this exchange to the browser login that produced the code.
    ''' </summary>
    Private Async Function ExchangeCodeForTokensAsync(authCode As String) As Task(Of TokenResponse)
        Dim httpClient As HttpClient
        Dim tokenEndpoint As String
        Dim requestBody As Dictionary(Of String, String)
        Dim formContent As FormUrlEncodedContent
        Dim response As HttpResponseMessage
        Dim responseString As String
        Dim json As JsonDocument
        Dim root As JsonElement
        Dim result As TokenResponse

        httpClient = New HttpClient()

        Try
            tokenEndpoint = $"{CognitoDomain}/oauth2/token"

            requestBody = New Dictionary(Of String, String)
            requestBody.Add("grant_type", "authorization_code")
            requestBody.Add("client_id", ClientId)
            requestBody.Add("code", authCode)
            ' Must equal the redirect_uri from BuildAuthorizationUrl, or the server refuses the
            ' code.
            requestBody.Add("redirect_uri", RedirectUri)
            requestBody.Add("code_verifier", _codeVerifier)

            formContent = New FormUrlEncodedContent(requestBody)
            formContent.Headers.ContentType = New MediaTypeHeaderValue("application/x-www-form-urlencoded")

            response = Await httpClient.PostAsync(tokenEndpoint, formContent)
            responseString = Await response.Content.ReadAsStringAsync()

            ' The status code and raw response body go into the exception text to help with
            ' diagnosis.
            If Not response.IsSuccessStatusCode Then
                Throw New Exception($"Token exchange failed: {response.StatusCode} - {responseString}")
            End If

            ' GetProperty throws if access_token, id_token, expires_in or token_type is missing;
            ' only refresh_token is treated as optional.
            json = JsonDocument.Parse(responseString)
            root = json.RootElement

            Dim refreshElement As JsonElement
            result = New TokenResponse With {
                .AccessToken = root.GetProperty("access_token").GetString(),
                .IdToken = root.GetProperty("id_token").GetString(),
                .RefreshToken = If(root.TryGetProperty("refresh_token", refreshElement), root.GetProperty("refresh_token").GetString(), Nothing),
                .ExpiresIn = root.GetProperty("expires_in").GetInt32(),
                .TokenType = root.GetProperty("token_type").GetString()
            }

            Return result

        Finally
            ' Each call builds its own HttpClient and disposes it here, whether the exchange
            ' succeeds or throws.
            httpClient?.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the refresh_token grant with the same client id. No PKCE or browser step is involved,
    ''' so it does not depend on any earlier LoginAsync on this instance.
    ''' </summary>
    Public Async Function RefreshTokensAsync(refreshToken As String) As Task(Of TokenResponse)
        Dim httpClient As HttpClient
        Dim tokenEndpoint As String
        Dim requestBody As Dictionary(Of String, String)
        Dim formContent As FormUrlEncodedContent
        Dim response As HttpResponseMessage
        Dim responseString As String
        Dim json As JsonDocument
        Dim root As JsonElement
        Dim result As TokenResponse

        httpClient = New HttpClient()

        Try
            tokenEndpoint = $"{CognitoDomain}/oauth2/token"

            requestBody = New Dictionary(Of String, String)
            requestBody.Add("grant_type", "refresh_token")
            requestBody.Add("client_id", ClientId)
            requestBody.Add("refresh_token", refreshToken)

            formContent = New FormUrlEncodedContent(requestBody)

            response = Await httpClient.PostAsync(tokenEndpoint, formContent)
            responseString = Await response.Content.ReadAsStringAsync()

            If Not response.IsSuccessStatusCode Then
                Throw New Exception($"Token refresh failed: {response.StatusCode} - {responseString}")
            End If

            json = JsonDocument.Parse(responseString)
            root = json.RootElement

            ' RefreshToken is copied from the argument, not read from the response, so the caller
            ' keeps using the same refresh token.
            result = New TokenResponse With {
                .AccessToken = root.GetProperty("access_token").GetString(),
                .IdToken = root.GetProperty("id_token").GetString(),
                .RefreshToken = refreshToken,
                .ExpiresIn = root.GetProperty("expires_in").GetInt32(),
                .TokenType = root.GetProperty("token_type").GetString()
            }

            Return result

        Finally
            httpClient?.Dispose()
        End Try

    End Function

End Class
