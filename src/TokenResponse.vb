''' <summary>
''' Five settable properties with no behavior: four token strings and an integer ExpiresIn.
''' </summary>
Public Class TokenResponse
    Public Property AccessToken As String
    Public Property IdToken As String
    Public Property RefreshToken As String
    Public Property ExpiresIn As Integer
    Public Property TokenType As String
End Class
