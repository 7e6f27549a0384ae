Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security
Public Class BLC_API
    Inherits _BLC_Connection_BaseClass

#Region "Base properties"
    <Browsable(False)>
    <JsonIgnore()>
    <XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCAPI"

    Public Const ConstTypeName As String = "API Generic Connection"

    ''' <summary>
    ''' Typename represents the typeof the concrete datasource - it can help for display purposes, or for datatype handling
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    <JsonIgnore()>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    ''' <summary>
    ''' Version represents the version of the diver to be used by this type of datasource. Future compatibility typically depends on this, so if this does not change, future compatibility is given. 
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    <JsonIgnore()>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property


    ''' <summary>
    ''' Always have a unique iconname which helps with quickly identifying and selecting the intended Object
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    Private _Typename As String = ConstTypeName

    ''' <summary>
    ''' This value is what Version returns.
    ''' </summary>
    Private _Version As String = "2025/001"
    Private _image As Image = My.Resources.SDResources.Generic_API

    <JsonIgnore()>
    <Browsable(False)>
    <XmlIgnore()>
    Public Overrides Property ConnectionType As EnumConnectiontype = EnumConnectiontype.API

    <JsonIgnore()>
    <Browsable(False)>
    <XmlIgnore()>
    Public Overrides Property ConnectionKind As EnumConnectionKind = EnumConnectionKind.CloudObject

    <JsonIgnore()>
    <Browsable(False)>
    <XmlIgnore()>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair) = New List(Of ParameterKeyPair) From {
        New ParameterKeyPair With {
            .Name = "URL",
            .ParameterMetadata = New SDParameterMetadata With {
                .Caption = "SFTP Server Address",
                .ParameterType = "Text",
                .Required = True,
                .DefaultValue = ""
            }
        },
        New ParameterKeyPair With {
            .Name = "UserName",
            .ParameterMetadata = New SDParameterMetadata With {
                .Caption = "Username",
                .ParameterType = "Text",
                .Required = True,
                .DefaultValue = ""
            }
        },
        New ParameterKeyPair With {
            .Name = "EncryptedPrivateKey",
            .ParameterMetadata = New SDParameterMetadata With {
                .Caption = "Private Key",
                .ParameterType = "Text",
                .Required = False,
                .DefaultValue = ""
            }
        },
        New ParameterKeyPair With {
            .Name = "Port",
            .ParameterMetadata = New SDParameterMetadata With {
                .Caption = "Port Number",
                .ParameterType = "Number",
                .Required = False,
                .DefaultValue = "22"
            }
        }
    }
#End Region
#Region "specific Properties"

    ' Configuration properties
    <DisplayName("API Root URL")>
    <Category("API")>
    <Description("Root URL for the API")>
    Public Property RootURL As String = "#DX(APIConnection,URL)"

    <DisplayName("Preface")>
    <Category("API")>
    <Description("Preface for the API Service URI E.g. '/v2/'")>
    Public Property Preface As String = "#DX(APIConnection,Preface)"

    <DisplayName("API Request Non-Authenticaton Additional Headers")>
    <Category("API")>
    <Editor(GetType(DXLanguageODataAtom), GetType(System.Drawing.Design.UITypeEditor))>
    <Description("Request Headers, for example: US-CUSTOMER-API-KEY:JRPEOIR, ADDITIONALHEADER:ExampleValue")>
    Public Property RequestHeaders As String = "#DX(APIConnection,RequestHeaders)"

    <DisplayName("API Content Headers")>
    <Category("API")>
    <Editor(GetType(DXLanguageODataAtom), GetType(System.Drawing.Design.UITypeEditor))>
    <Description("Content Headers, for example: Content-Type:application/json, ADDITIONALHEADER:ExampleValue")>
    Public Property ContentHeaders As String = "#DX(APIConnection,ContentHeaders)"

#End Region

    <XmlIgnore()>
    <JsonIgnore()>
    Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' No separator is added between the two parts, so a root "x" and a preface "/v2/"
            ' display as "x/v2/".
            Return DXCP(RootURL) & DXCP(Preface)
        End Get
    End Property

    Public Enum AuthenticationType
        UserCredentials
        Oauth2SAMLBearerAssertion
    End Enum

    Public Enum EnumHeader
        Request
        Content
    End Enum

    <DisplayName("Authentication Type")>
    <Category("Authentication")>
    <Description("Choose the security authentication type. For SuccessFactors,this will most likely be either simple User Credentials or OAuth2 SAML Bearer Assertion. ")>
    Public Property APIAuthenticationType As AuthenticationType = AuthenticationType.UserCredentials


    <DisplayName("User Name")>
    <Category("API")>
    <Description("User Name. This user needs to have the appropriate access to the API")>
    Public Property SEC___UserName As String = "#DX(APIConnection,UserName)"

    <DisplayName("Autoexecution #DX Statement for Password")>
    <Category("API")>
    <Description("Do not enter password here! This is the #DX Statement that retrieves the Password for the SuccessFactors User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the password again.")>
    Public Property PWDDXSTatement As String = "#DX(APIConnection,EncryptedPassword)"

    <XmlIgnore()>
    <JsonIgnore()>
    <Browsable(False)>
    Public ReadOnly Property Jelszo As String
        Get
            Return PWDDXSTatement

        End Get
    End Property

    Private Token As String = Nothing

    'https://help.sap.com/docs/SAP_SUCCESSFACTORS_PLATFORM/d599f15995d348a1b45ba5603e2aba9b/f08c65627e8f4066aa85f8224e0af023.html
    'URL: https://SFAPI_host/oauth/token
    'HTTP Header - Authorization: Basic <base64 encoded clientID:userID>
    'HTTP Header - Content-Type: application/x-www-form-urlencoded
    'Method: POST
    'Data: grant_type=client_credentials
    'Only username is provided, the client ID is identical for all tenants and realms.

    'Note that the actual access token has to contain - as set - the userId or the username as well. The values have to only be the same, it is not important which one it is exactly. API endpoints supporting the oauth2 SAML 2.0 bearer assertion check that it contains the same user as the XML assertion does (which contains a NameId of the user). Value, for example, can be the SuccessFactors username.


    'The Bearer token is the Base64 encoded X.509 certificate. The certificate has a private key, and a public key, the latter is sent to successfactors.
    Public Function GetToken() As String
        ' User credentials travel in the Basic header built by GetAPIHeaders, so no token is
        ' returned for them.
        If APIAuthenticationType = AuthenticationType.UserCredentials Then
            Return Nothing
        Else
            Return Token    'this method can become more complex
        End If
    End Function

    Private TokenHttpClient As HttpClient = New HttpClient

    ''' <summary>
    ''' OauthCert must be Base64 of the raw certificate bytes with no PEM armour lines. privateKey
    ''' is PEM text. The returned certificate carries the RSA key, and the input certificate object
    ''' is not changed.
    ''' </summary>
    Public Shared Function CreateCertificateFromOpenSSL(OauthCert As String, privateKey As String, RepositoryName As String) As X509Certificate2
        ' Decode the base64 encoded certificate
        Dim certRawData As Byte() = Convert.FromBase64String(OauthCert)

        Try
            ' Load the X509Certificate2 from the raw certificate data
            Dim certificate As X509Certificate2 = New X509Certificate2(certRawData)

            ' Extract the private key from the PEM format and convert it to RSA
            Dim rsaPrivateKey As RsaPrivateCrtKeyParameters

            ' Decode the private key from PEM format
            Dim formattedPrivateKey As String = privateKey.Replace(vbLf, "").Replace(vbCr, "").Replace(vbCrLf, "")

            Using reader As StringReader = New StringReader(formattedPrivateKey)
                Dim pemKeyReader As PemReader = New PemReader(reader)
                Dim pemObject As Object = pemKeyReader.ReadObject()

                ' Check if the pem object is not null
                If pemObject Is Nothing Then
                    ' The Catch below wraps this, so callers see "Certificate error Invalid
                    ' Private Key".
                    Throw New Exception("Invalid Private Key")
                End If

                ' Both a bare RSA private key object and a full key pair are accepted, and only
                ' the private half of a pair is used. Any other PEM object type fails the cast,
                ' and the Catch below rewraps it.
                If TypeOf pemObject Is RsaPrivateCrtKeyParameters Then
                    rsaPrivateKey = CType(pemObject, RsaPrivateCrtKeyParameters)
                Else
                    Dim keyPair As AsymmetricCipherKeyPair = CType(pemObject, AsymmetricCipherKeyPair)
                    rsaPrivateKey = CType(keyPair.Private, RsaPrivateCrtKeyParameters)
                End If
            End Using

            ' Create an RSA instance from the private key parameters
            Dim rsaKey As RSA = DotNetUtilities.ToRSA(rsaPrivateKey)

            ' Create a new X509Certificate2 with the private key
            Dim certificateWithPrivateKey As X509Certificate2 = certificate.CopyWithPrivateKey(rsaKey)

            ' Return the X509Certificate2 with the private key
            Return certificateWithPrivateKey

        Catch ex As Exception
            ' Throw an exception with the original exception as the inner exception to preserve stack trace
            Throw New Exception($"Certificate error {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' For Request, the Authorization header always comes first, then the extra headers in the
    ''' order they are written. Content returns only the parsed content headers. Commas are not
    ''' separators, so "A:1, B:2" becomes one header "A" with value "1, B:2".
    ''' </summary>
    Public Function GetAPIHeaders(HeaderType As EnumHeader) As List(Of Tuple(Of String, String))
        Dim ret = New List(Of Tuple(Of String, String))
        Select Case HeaderType
            Case EnumHeader.Request
                'Authenticate({Basic|Bearer} {SASURLToken|Basic64encoded(username:password)}) 
                Select Case APIAuthenticationType
                    Case AuthenticationType.UserCredentials
                        ' Only the password is resolved at a depth that includes secure
                        ' properties. The user name is resolved with variables and properties
                        ' only.
                        Dim tempstring = DXCP(SEC___UserName, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell) & ":" & DXCP(Jelszo, DXStatement.ResolutionDepth.AllIncludingSecureProperties)
                        ' The ASCII bytes of "user:password" are Base64 encoded, so "ab" and "cd"
                        ' give "Basic YWI6Y2Q=". Characters outside ASCII are encoded as "?".
                        ret.Add(New Tuple(Of String, String)("Authorization", "Basic " & System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(tempstring))))
                    Case AuthenticationType.Oauth2SAMLBearerAssertion
                        ret.Add(New Tuple(Of String, String)("Authorization", "Bearer " & GetToken))
                End Select


                'additional authentication headers
                Dim tempheaders As String = DXCP(RequestHeaders)
                If Not String.IsNullOrEmpty(tempheaders) Then
                    ' Reading line by line accepts CR, LF or CRLF between request headers.
                    Using reader As New StringReader(tempheaders)
                        Dim line As String = reader.ReadLine()
                        While line IsNot Nothing
                            Dim elofordulasok = line.Split(vbCrLf, System.StringSplitOptions.None)
                            For Each elofordulas In elofordulasok
                                ' The name is cut at the first colon only, and the rest is joined
                                ' back into the value. So "X-Key: a:b" gives ("X-Key", "a:b"). An
                                ' entry with no colon is dropped.
                                Dim tokens = elofordulas.Split(":", System.StringSplitOptions.None)
                                If tokens.Length > 1 Then
                                    ret.Add(New Tuple(Of String, String)(tokens(0).Trim, String.Join(":", tokens.Skip(1)).Trim))
                                End If
                            Next
                            line = reader.ReadLine()
                        End While
                    End Using
                End If
            Case EnumHeader.Content
                Dim temp = DXCP(ContentHeaders)
                ' Whitespace-only text yields an empty list.
                If Not String.IsNullOrEmpty(temp.Trim) Then
                    ' Content headers are split on CRLF only, so lines separated by a bare LF stay
                    ' one entry and are cut at its first colon.
                    Dim elofordulasok = temp.Split(vbCrLf, System.StringSplitOptions.None)
                    For Each elofordulas In elofordulasok
                        Dim tokens = elofordulas.Split(":", System.StringSplitOptions.None)
                        If tokens.Length > 1 Then
                            ret.Add(New Tuple(Of String, String)(tokens(0).Trim, String.Join(":", tokens.Skip(1)).Trim))
                        End If
                    Next
                End If
        End Select


        Return ret
    End Function

    Public Sub New()
        ' Field initializers run before this line, so TypeName is already set and a new object is
        ' named "New API Generic Connection".
        ObjectName = "New " & TypeName
    End Sub

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Design", "CA1051:Do not declare visible instance fields")>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' The check is always reported as passed, and p_DeepCheck has no effect.
        Return True
    End Function

    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean

    End Function

    ''' <summary>
    ''' The property names are the token response's JSON member names, so they map without any
    ''' rename attributes.
    ''' </summary>
    Public Class TokenResponse
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Integer
    End Class
    ''' <summary>
    ''' A plain StringWriter reports UTF-16. Reporting UTF-8 makes an XmlWriter over it declare
    ''' encoding="utf-8".
    ''' </summary>
    Public Class Utf8StringWriter
        Inherits StringWriter
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class
End Class
