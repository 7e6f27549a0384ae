' Part of the stand-in for the program's cloud API: who is calling. The Authorization header holds
' the raw ID token from the sign-in stand-in (header.payload.signature, base64url JSON payload).
' The user is the token's "cognito:username" claim, else its "email" claim, the order the program
' itself reads them in. The signature is not checked.
Imports System.Text
Imports System.Text.Json.Nodes

Public Module IdToken

    Public Function UserFromHeader(header As String) As String
        If String.IsNullOrWhiteSpace(header) Then Return Nothing
        Dim token = header.Trim()
        If token.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then token = token.Substring(7).Trim()
        Dim parts = token.Split("."c)
        If parts.Length < 2 Then Return Nothing
        Try
            Dim payload = parts(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
            Select Case payload.Length Mod 4
                Case 1 : Return Nothing
                Case 2 : payload &= "=="
                Case 3 : payload &= "="
            End Select
            Dim claims = TryCast(JsonNode.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(payload))), JsonObject)
            If claims Is Nothing Then Return Nothing
            Dim user = AsText(claims("cognito:username"))
            If String.IsNullOrWhiteSpace(user) Then user = AsText(claims("email"))
            If String.IsNullOrWhiteSpace(user) Then Return Nothing
            Return user
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
