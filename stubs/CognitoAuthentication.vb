' Stand-in for the Amazon.Extensions.CognitoAuthentication package: the user-pool and user objects. Sign-in
' hands user name and password to the stand-in AmazonCognitoIdentityProviderClient (no SRP exchange), which
' checks them against the local user file. Only the members the program calls.
Imports Amazon.CognitoIdentityProvider
Imports Amazon.CognitoIdentityProvider.Model

Namespace Amazon.Extensions.CognitoAuthentication

    Public Class CognitoUserPool

        Friend ReadOnly PoolID As String

        Public Sub New(poolID As String, clientID As String, provider As AmazonCognitoIdentityProviderClient)
            Me.PoolID = poolID
        End Sub

    End Class

    Public Class CognitoUser

        Private ReadOnly _clientID As String
        Private ReadOnly _pool As CognitoUserPool
        Private ReadOnly _provider As AmazonCognitoIdentityProviderClient
        ' Kept from the last sign-in for StartWithRefreshTokenAuthAsync.
        Private _refreshToken As String

        Public ReadOnly Property Username As String

        Public Sub New(userID As String, clientID As String, pool As CognitoUserPool, provider As AmazonCognitoIdentityProviderClient)
            Username = userID
            _clientID = clientID
            _pool = pool
            _provider = provider
        End Sub

        ''' <summary>
        ''' Signs in with the user's password. A wrong user name or password throws NotAuthorizedException.
        ''' </summary>
        Public Function StartWithSrpAuthAsync(srpRequest As InitiateSrpAuthRequest) As Task(Of AuthFlowResponse)
            Return Task.Run(Function()
                                Dim result = _provider.SignIn(_pool.PoolID, _clientID, Username, srpRequest.Password)
                                _refreshToken = result.RefreshToken
                                Return New AuthFlowResponse(result)
                            End Function)
        End Function

        ''' <summary>
        ''' Issues new tokens with the refresh token of the last sign-in.
        ''' </summary>
        Public Function StartWithRefreshTokenAuthAsync(refreshTokenRequest As InitiateRefreshTokenAuthRequest) As Task(Of AuthFlowResponse)
            Return Task.Run(Function()
                                If refreshTokenRequest.AuthFlowType IsNot AuthFlowType.REFRESH_TOKEN_AUTH Then
                                    Throw New ArgumentException("AuthFlowType must be REFRESH_TOKEN_AUTH")
                                End If
                                Return New AuthFlowResponse(_provider.Refresh(_pool.PoolID, _clientID, _refreshToken))
                            End Function)
        End Function

    End Class

    Public Class InitiateSrpAuthRequest
        Public Property Password As String
    End Class

    Public Class InitiateRefreshTokenAuthRequest
        Public Property AuthFlowType As AuthFlowType
    End Class

    Public Class AuthFlowResponse

        Public ReadOnly Property AuthenticationResult As AuthenticationResultType

        Friend Sub New(authenticationResult As AuthenticationResultType)
            Me.AuthenticationResult = authenticationResult
        End Sub

    End Class

End Namespace
