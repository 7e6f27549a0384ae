Public Class CloudApiTests

    <Fact>
    Public Sub SignIn_AgainstTheStandIn_Succeeds()
        Assert.True(SignInToCloud())
    End Sub

End Class
