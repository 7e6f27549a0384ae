' Stand-in for the AWSSDK.CognitoIdentity package (namespace Amazon.CognitoIdentity): the identity-pool
' credentials the program hands to the sign-in client. Only the members the program calls.

Namespace Amazon.CognitoIdentity

    ''' <summary>
    ''' Identity-pool credentials. The stand-in sign-in client needs no AWS credentials, so there is
    ''' nothing to fetch for the pool.
    ''' </summary>
    Public Class CognitoAWSCredentials

        Public Sub New(identityPoolId As String, region As RegionEndpoint)
        End Sub

    End Class

End Namespace

Namespace Amazon.CognitoIdentity.Model
    ' Imported by the program; none of its types are used.
End Namespace
