' Builds a signed SAML 2.0 bearer assertion for one user and returns it Base64-encoded, or logs
' the failure and returns Nothing. The single method sets the issuer, subject, bearer
' confirmation, validity conditions, audience restriction and an api_key attribute. It then
' attaches RSA-SHA256 signing credentials from the given certificate and serializes the assertion
' with saml2 and ds prefixes into a string writer.
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.IdentityModel.JsonWebTokens
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.IdentityModel.Xml

Imports Microsoft.IdentityModel.Tokens.Saml
Imports Microsoft.IdentityModel.Tokens.Saml2
Imports System.Xml
Namespace saml2
Public Class mysaml2
    Public Shared Function GenerateSamlAssertion(Issuer As String, Audience As String, X509Cert As X509Certificate2, ClientId As String, UserId As String, APIServerUri As String) As String
        Try
            Dim samlAssertion As New Saml2Assertion(New Saml2NameIdentifier(Issuer))
            samlAssertion.Subject = New Saml2Subject(New Saml2NameIdentifier(UserId, New Uri("urn:oasis:names:tc:SAML:1.1:nameid-format:unspecified")))
            ' The bearer confirmation names APIServerUri as recipient. New Uri throws on a
            ' relative or malformed value, which the Catch turns into Nothing.
            Dim subjectConfirmation As New Saml2SubjectConfirmation(New Uri("urn:oasis:names:tc:SAML:2.0:cm:bearer"))
            ' Validity runs from one minute before now to five minutes after. Each Date.UtcNow is
            ' read separately, so the bounds here and in Conditions can differ slightly.
            subjectConfirmation.SubjectConfirmationData = New Saml2SubjectConfirmationData() With {
                .NotOnOrAfter = Date.UtcNow.AddMinutes(5),
                .NotBefore = Date.UtcNow.AddMinutes(-1),
                .InResponseTo = Nothing,
                .Recipient = New Uri(APIServerUri)
                }
            samlAssertion.Subject.SubjectConfirmations.Add(subjectConfirmation)

            samlAssertion.Conditions = New Saml2Conditions() With {
                .NotBefore = Date.UtcNow.AddMinutes(-1),
                .NotOnOrAfter = Date.UtcNow.AddMinutes(5)
                }
            samlAssertion.Conditions.AudienceRestrictions.Add(New Saml2AudienceRestriction(Audience))
            Dim listAttributes As List(Of Saml2Attribute) = New List(Of Saml2Attribute)
            Dim a As Saml2Attribute
            ' ClientId travels as the api_key attribute, typed as an XML Schema string.
            a = New Saml2Attribute("api_key", ClientId)
            a.AttributeValueXsiType = "http://www.w3.org/2001/XMLSchema#string"
            listAttributes.Add(a)
            samlAssertion.Statements.Add(New Saml2AttributeStatement(listAttributes))

            ' The certificate must carry an RSA private key for signing during serialization,
            ' otherwise the exception lands in the Catch.
            Dim signing_credentials As New X509SigningCredentials(X509Cert, SecurityAlgorithms.RsaSha256)
            samlAssertion.SigningCredentials = signing_credentials

            Dim samlAssertionString As String = Nothing
            Dim valueString As String = Nothing
            Dim writerSettings As New XmlWriterSettings()
            Dim saml2Serializer = New Saml2Serializer()

            saml2Serializer.Prefix = "saml2"
            saml2Serializer.DSigSerializer.Prefix = "ds"

            Using stringWriter As New BLC_SuccessFactors_ODATA.Utf8StringWriter()
                Using writer As XmlWriter = XmlWriter.Create(stringWriter, writerSettings)
                    saml2Serializer.WriteAssertion(writer, samlAssertion)
                    samlAssertionString = stringWriter.ToString()
                End Using
            End Using

            ' The serialized XML is encoded to UTF-8 bytes and then Base64 before it is returned.
            valueString = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(samlAssertionString))
            Return valueString
        Catch ex As Exception
            ' Any exception is reported to the end user as an error and Nothing is returned, so
            ' callers must check for Nothing.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "cannot convert saml2 ", ex.ToString, C_Message.InteractionLevel.EndUser)
            Return Nothing
        End Try
    End Function

End Class


End Namespace
