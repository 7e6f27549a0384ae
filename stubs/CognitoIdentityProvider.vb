' Stand-in for the AWSSDK.CognitoIdentityProvider package (namespace Amazon.CognitoIdentityProvider): the
' user-pool service client. Instead of the cloud service it answers from a small local user file,
' cognito-users.json (path from the environment variable DX_COGNITO_USERS, else the file beside this dll),
' and issues JWT-shaped tokens (base64url JSON, HMAC-SHA256 signed with a fixed local key).
' Only the members the program calls.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports Amazon.CognitoIdentity
Imports Amazon.CognitoIdentityProvider.Model

Namespace Amazon.CognitoIdentityProvider

    ''' <summary>
    ''' Authentication flow names.
    ''' </summary>
    Public NotInheritable Class AuthFlowType

        Public Shared ReadOnly REFRESH_TOKEN_AUTH As New AuthFlowType("REFRESH_TOKEN_AUTH")

        Public ReadOnly Property Value As String

        Private Sub New(value As String)
            Me.Value = value
        End Sub

    End Class

    ''' <summary>
    ''' User-pool client. Signs users in against the local user file and checks the tokens it issued.
    ''' </summary>
    Public Class AmazonCognitoIdentityProviderClient

        Private Const TokenLifetimeSeconds As Integer = 3600
        Private Const RefreshLifetimeSeconds As Integer = 30 * 24 * 3600
        Private Shared ReadOnly SigningKey As Byte() = Encoding.UTF8.GetBytes("local-cognito-stand-in-key")
        Private Shared ReadOnly UnixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        Private ReadOnly _region As RegionEndpoint

        Public Sub New(credentials As CognitoAWSCredentials, region As RegionEndpoint)
            _region = region
        End Sub

        ''' <summary>
        ''' Returns the user named in a valid, unexpired access token, with the user's attributes.
        ''' </summary>
        Public Function GetUserAsync(request As GetUserRequest) As Task(Of GetUserResponse)
            Return Task.Run(Function()
                                Dim claims = ReadToken(request.AccessToken, "access")
                                Dim user = FindUser(CStr(claims("cognito:username")))
                                If user Is Nothing Then Throw New NotAuthorizedException("User does not exist.")

                                Return New GetUserResponse With {.Username = CStr(user("Username")), .UserAttributes = UserAttributes(user)}
                            End Function)
        End Function

        ''' <summary>
        ''' Checks user name (or email) and password and issues ID, access and refresh tokens.
        ''' </summary>
        Friend Function SignIn(poolId As String, clientId As String, userName As String, password As String) As AuthenticationResultType
            Dim user = FindUser(userName)
            If user Is Nothing OrElse Not String.Equals(CStr(user("Password")), password, StringComparison.Ordinal) Then
                Throw New NotAuthorizedException("Incorrect username or password.")
            End If

            Return IssueTokens(poolId, clientId, user, Nothing)
        End Function

        ''' <summary>
        ''' Checks a refresh token issued by SignIn and issues new ID and access tokens.
        ''' </summary>
        Friend Function Refresh(poolId As String, clientId As String, refreshToken As String) As AuthenticationResultType
            Dim claims = ReadToken(refreshToken, "refresh")
            Dim user = FindUser(CStr(claims("cognito:username")))
            If user Is Nothing Then Throw New NotAuthorizedException("User does not exist.")

            Return IssueTokens(poolId, clientId, user, refreshToken)
        End Function

        Private Function IssueTokens(poolId As String, clientId As String, user As Dictionary(Of String, Object), refreshToken As String) As AuthenticationResultType
            Dim now = CLng(Math.Floor((DateTime.UtcNow - UnixEpoch).TotalSeconds))
            Dim userName = CStr(user("Username"))
            Dim email = UserAttributes(user).Where(Function(a) a.Name = "email").Select(Function(a) a.Value).FirstOrDefault
            Dim issuer = $"https://cognito-idp.{_region.SystemName}.amazonaws.com/{poolId}"

            Dim idToken = MakeToken(New Dictionary(Of String, Object) From {
                {"iss", issuer}, {"aud", clientId}, {"token_use", "id"},
                {"cognito:username", userName}, {"email", email}, {"iat", now}, {"exp", now + TokenLifetimeSeconds}})
            Dim accessToken = MakeToken(New Dictionary(Of String, Object) From {
                {"iss", issuer}, {"client_id", clientId}, {"token_use", "access"}, {"username", userName},
                {"cognito:username", userName}, {"email", email}, {"iat", now}, {"exp", now + TokenLifetimeSeconds}})
            If refreshToken Is Nothing Then
                refreshToken = MakeToken(New Dictionary(Of String, Object) From {
                    {"iss", issuer}, {"client_id", clientId}, {"token_use", "refresh"},
                    {"cognito:username", userName}, {"email", email}, {"iat", now}, {"exp", now + RefreshLifetimeSeconds}})
            End If

            Return New AuthenticationResultType With {.IdToken = idToken, .AccessToken = accessToken, .RefreshToken = refreshToken, .ExpiresIn = TokenLifetimeSeconds}
        End Function

        Private Shared Function MakeToken(claims As Dictionary(Of String, Object)) As String
            Dim json As New JavaScriptSerializer
            Dim unsigned = Base64Url(Encoding.UTF8.GetBytes(json.Serialize(New Dictionary(Of String, Object) From {{"alg", "HS256"}, {"typ", "JWT"}}))) &
                           "." & Base64Url(Encoding.UTF8.GetBytes(json.Serialize(claims)))
            Return unsigned & "." & Sign(unsigned)
        End Function

        ''' <summary>
        ''' Returns the claims of a token issued here, or throws NotAuthorizedException when the token
        ''' is malformed, wrongly signed, of another use or expired.
        ''' </summary>
        Private Shared Function ReadToken(token As String, tokenUse As String) As Dictionary(Of String, Object)
            Dim kind = If(tokenUse = "access", "Access", "Refresh")
            Dim parts = If(token, "").Split("."c)
            If parts.Length <> 3 OrElse Sign(parts(0) & "." & parts(1)) <> parts(2) Then
                Throw New NotAuthorizedException($"Invalid {kind} Token")
            End If

            Dim claims = DirectCast(New JavaScriptSerializer().DeserializeObject(Encoding.UTF8.GetString(FromBase64Url(parts(1)))), Dictionary(Of String, Object))
            If Not claims.ContainsKey("token_use") OrElse CStr(claims("token_use")) <> tokenUse Then
                Throw New NotAuthorizedException($"Invalid {kind} Token")
            End If
            If Convert.ToInt64(claims("exp")) <= (DateTime.UtcNow - UnixEpoch).TotalSeconds Then
                Throw New NotAuthorizedException($"{kind} Token has expired")
            End If

            Return claims
        End Function

        Private Shared Function Sign(unsigned As String) As String
            Using hmac As New HMACSHA256(SigningKey)
                Return Base64Url(hmac.ComputeHash(Encoding.ASCII.GetBytes(unsigned)))
            End Using
        End Function

        Private Shared Function Base64Url(data As Byte()) As String
            Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function

        Private Shared Function FromBase64Url(text As String) As Byte()
            Dim s = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
            Return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c))
        End Function

        ''' <summary>
        ''' Finds a user of the user file by user name or email (case-insensitive), or returns Nothing.
        ''' </summary>
        Private Shared Function FindUser(name As String) As Dictionary(Of String, Object)
            Dim path = Environment.GetEnvironmentVariable("DX_COGNITO_USERS")
            If String.IsNullOrEmpty(path) Then
                path = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AmazonCognitoIdentityProviderClient).Assembly.Location), "cognito-users.json")
            End If

            Dim root = DirectCast(New JavaScriptSerializer().DeserializeObject(File.ReadAllText(path)), Dictionary(Of String, Object))
            For Each user As Dictionary(Of String, Object) In DirectCast(root("Users"), Object())
                If String.Equals(CStr(user("Username")), name, StringComparison.OrdinalIgnoreCase) OrElse
                   UserAttributes(user).Any(Function(a) a.Name = "email" AndAlso String.Equals(a.Value, name, StringComparison.OrdinalIgnoreCase)) Then
                    Return user
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The user's attributes. A value that is not text in the file (such as the custom:Roles list) is
        ''' handed back as its JSON text, as the service stores it.
        ''' </summary>
        Private Shared Function UserAttributes(user As Dictionary(Of String, Object)) As List(Of AttributeType)
            Dim json As New JavaScriptSerializer
            Dim attributes = DirectCast(user("Attributes"), Dictionary(Of String, Object))
            Return attributes.Select(Function(a) New AttributeType With {.Name = a.Key, .Value = If(TypeOf a.Value Is String, CStr(a.Value), json.Serialize(a.Value))}).ToList
        End Function

    End Class

End Namespace

Namespace Amazon.CognitoIdentityProvider.Model

    Public Class GetUserRequest
        Public Property AccessToken As String
    End Class

    Public Class GetUserResponse
        Public Property Username As String
        Public Property UserAttributes As List(Of AttributeType)
    End Class

    Public Class AttributeType
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class AuthenticationResultType
        Public Property IdToken As String
        Public Property AccessToken As String
        Public Property RefreshToken As String
        Public Property ExpiresIn As Integer?
    End Class

    ''' <summary>
    ''' Thrown for a wrong user name or password and for an invalid or expired token.
    ''' </summary>
    Public Class NotAuthorizedException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Amazon.CognitoIdentityProvider.Practices
    ' Imported by the program; none of its types are used.
End Namespace
