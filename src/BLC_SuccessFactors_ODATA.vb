Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

''' <summary>
''' What the SuccessFactors OData V2 and V4 connections share (BLC_SuccessFactors_ODATA below,
''' BLC_SuccessFactors_ODATAV4). Server, user and credentials come from the cloud Connection
''' object's parameters; the service path (Preface) and the authentication type are kept in the
''' script. Requests authenticate either with Basic user credentials or with an OAuth2 SAML 2.0
''' bearer assertion that is built and signed locally and exchanged at /oauth/token for an access
''' token. Each version gives its own object type, type name, connection type and Preface (default
''' and dropdown); the two stay separate types, so a table's connection list offers only its own.
''' </summary>
Public MustInherit Class _BLC_SuccessFactors_ODATA_BaseClass
    Inherits _BLC_Connection_BaseClass

#Region "Base properties"
    ''' <summary>
    ''' Fixed at "2016/001" by the constructor; JsonIgnore keeps it out of the saved JSON, so a
    ''' loaded connection always reports this value.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore()>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    ''' <summary>
    ''' The SuccessFactors image from the resources, set in the constructor; it is left out of XML
    ''' and JSON, so it is never read from a saved script.
    ''' </summary>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' Each version's constructor sets this (OData for V2, ODataV4 for V4); it is not serialized,
    ''' so a loaded object takes it from its constructor, not from the saved script.
    ''' </summary>
    <JsonIgnore()>
    <Browsable(False)>
    <XmlIgnore()>
    Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets CloudObject, which is why the server, user and key properties below
    ''' read from the cloud Connection parameters.
    ''' </summary>
    <JsonIgnore()>
    <Browsable(False)>
    <XmlIgnore()>
    Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    ''' <summary>
    ''' The cloud Connection parameters this type asks for, built by the constructor; not
    ''' serialized, so the list always matches the current code.
    ''' </summary>
    <JsonIgnore()>
    <Browsable(False)>
    <XmlIgnore()>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    ''' <summary>
    ''' Backing fields for the base properties above; all but _ConnectionType are set only in the
    ''' constructor.
    ''' </summary>
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)
#End Region

#Region "Specific Properties"
    ''' <summary>
    ''' The API server of the data center, for example api4.successfactors.com. Without a scheme,
    ''' https:// is put in front when URLs are built.
    ''' </summary>
    <DisplayName("SuccessFactors API Server")>
    <Category("SuccessFactors ODATA")>
    <Description("API Server of the SuccessFactors data center (e.g. api4.successfactors.com). It is taken from the Cloud Connection parameter 'URL'.")>
    <TypeConverter(GetType(V_PropertyGridCombo_SuccessFactors_ODATA_DropDowns))>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property SuccessFactorsURL As String
        Get
            ' Reads the "URL" parameter of the cloud Connection; with XmlIgnore and JsonIgnore it
            ' is never stored in the script.
            Return GetConnectionPropertiesfromCloud("URL")
        End Get
        Set(value As String)
            SetConnectionProperties("URL", value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the cloud-sourced properties, Preface has no ignore attributes and is saved with the
    ''' script; each version supplies its own default.
    ''' </summary>
    Public MustOverride Property Preface As String

    ''' <summary>
    ''' Gives the nested enum its own XML type name instead of the plain AuthenticationType.
    ''' </summary>
    <Xml.Serialization.XmlType("SuccessFactorsODATAAuthenticationType")>
    Public Enum AuthenticationType
        UserCredentials
        Oauth2SAMLBearerAssertion
    End Enum

    ''' <summary>
    ''' Saved with the script; GetToken and GetWebHeaders both branch on it, and the default keeps
    ''' Basic authentication.
    ''' </summary>
    <DisplayName("Authentication Type")>
    <Category("Authentication")>
    <Description("User Credentials send the user (user@company) and password as Basic authentication. OAuth2 SAML Bearer Assertion signs an assertion with the private key and certificate of the registered OAuth client and exchanges it for an access token.")>
    Public Property APIAuthenticationType As AuthenticationType = AuthenticationType.UserCredentials

    <DisplayName("User Name")>
    <Category("Authentication")>
    <Description("SuccessFactors user with access to the OData API. For OAuth2 this is the user id the token is issued for.")>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property SEC___UserName As String
        Get
            Return GetConnectionPropertiesfromCloud("UserName")
        End Get
        Set(value As String)
            SetConnectionProperties("UserName", value)
        End Set
    End Property

    ''' <summary>
    ''' Appended after "@" in the Basic user and sent as company_id in the token request.
    ''' </summary>
    <DisplayName("Company ID")>
    <Category("Authentication")>
    <Description("SuccessFactors Company ID of the instance")>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property CompanyID As String
        Get
            Return GetConnectionPropertiesfromCloud("CompanyId")
        End Get
        Set(value As String)
            SetConnectionProperties("CompanyId", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the "EncryptedPassword" parameter; GetWebHeaders reads it through Jelszo and resolves
    ''' it with AllIncludingSecureProperties.
    ''' </summary>
    <DisplayName("Autoexecution #DX Statement for Password")>
    <Category("Authentication")>
    <Description("Do not enter password here! Password of the SuccessFactors User for User Credentials authentication.")>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property PWDDXSTatement As String
        Get
            Return GetConnectionPropertiesfromCloud("EncryptedPassword")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedPassword", value)
        End Set
    End Property

    ''' <summary>
    ''' Read-only alias of PWDDXSTatement, the name GetWebHeaders uses when it builds the Basic
    ''' credentials.
    ''' </summary>
    <XmlIgnore()>
    <JsonIgnore()>
    <Browsable(False)>
    Public ReadOnly Property Jelszo As String
        Get
            Return PWDDXSTatement
        End Get
    End Property

    ''' <summary>
    ''' Sent as client_id in the token form and passed to the assertion builder.
    ''' </summary>
    <DisplayName("OAuth Client ID (API Key)")>
    <Category("Authentication")>
    <Description("API Key of the OAuth client application registered in SuccessFactors")>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property ClientID As String
        Get
            Return GetConnectionPropertiesfromCloud("ClientId")
        End Get
        Set(value As String)
            SetConnectionProperties("ClientId", value)
        End Set
    End Property

    ''' <summary>
    ''' Combined with SEC___PrivateKey by BLC_API.CreateCertificateFromOpenSSL into the certificate
    ''' that signs the assertion.
    ''' </summary>
    <DisplayName("OAuth Certificate")>
    <Category("Authentication")>
    <Description("X.509 certificate of the OAuth client application as Base64 text without the BEGIN/END lines")>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property OAuthCertificate As String
        Get
            Return GetConnectionPropertiesfromCloud("Certificate")
        End Get
        Set(value As String)
            SetConnectionProperties("Certificate", value)
        End Set
    End Property

    ''' <summary>
    ''' Read only on the OAuth2 path, resolved with AllIncludingSecureProperties just before
    ''' signing.
    ''' </summary>
    <DisplayName("OAuth Private Key")>
    <Category("Authentication")>
    <Description("Private key (PEM) that belongs to the OAuth certificate")>
    <Browsable(False)>
    <XmlIgnore()>
    <JsonIgnore()>
    Public Property SEC___PrivateKey As String
        Get
            Return GetConnectionPropertiesfromCloud("EncryptedPrivateKey")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedPrivateKey", value)
        End Set
    End Property

    <XmlIgnore()>
    <JsonIgnore()>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' The server and Preface are joined by URLHelper for display; both resolve DX
            ' statements only, not variables or properties.
            Return BL_WebServices_Common.URLHelper(DXCP(SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly), {DXCP(Preface, DXStatement.ResolutionDepth.DXStatementsOnly)})
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Protected, so only the V2 and V4 classes create instances; their constructors run after this
    ''' one.
    ''' </summary>
    Protected Sub New()
        _Version = "2016/001"
        _image = My.Resources.SDResources.Successfactors
        ' Set before the parameter list, so the object is a cloud object from the start.
        ConnectionKind = EnumConnectionKind.CloudObject
        ' Each Name is the key the property accessors above read and write.
        UserParameterList = New List(Of ParameterKeyPair) From {
            New ParameterKeyPair With {.Name = "URL", .ParameterMetadata = New SDParameterMetadata With {.Caption = "SuccessFactors API Server", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "CompanyId", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Company ID", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "UserName", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Username", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "EncryptedPassword", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Password", .ParameterType = BL_USERConstants.EnumInputType.DXPassword.ToString, .Required = False, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "ClientId", .ParameterMetadata = New SDParameterMetadata With {.Caption = "OAuth Client ID (API Key)", .ParameterType = "Text", .Required = False, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "Certificate", .ParameterMetadata = New SDParameterMetadata With {.Caption = "OAuth Certificate", .ParameterType = "Text", .Required = False, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "EncryptedPrivateKey", .ParameterMetadata = New SDParameterMetadata With {.Caption = "OAuth Private Key", .ParameterType = "Text", .Required = False, .DefaultValue = ""}}
        }
        ' TypeName is the version's constant, so it can be read before its constructor runs.
        ObjectName = "New " & TypeName
    End Sub
#End Region

#Region "Methods"
    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' Only the server is tested; no request is sent and no credential is checked, whatever the
        ' authentication type.
        If String.IsNullOrWhiteSpace(DXCP(SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly)) Then
            ' Logged on this connection's own status, unlike GetToken, which logs on the calling
            ' item.
            DXstatus.Add(C_Message.Level.xError, "SuccessFactors API Server is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True for any arguments.
    ''' </summary>
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        ' Every request carries its own authentication headers, so there is nothing to open.
        Return True
    End Function

    ''' <summary>
    ''' SAML assertions for the token server are issued for and addressed to SuccessFactors.
    ''' </summary>
    Private Const ConstSAMLIssuer As String = "www.successfactors.com"
    Private Const ConstSAMLAudience As String = "www.successfactors.com"
    ''' <summary>
    ''' The standard OAuth 2.0 grant type for exchanging a SAML 2.0 assertion, sent as grant_type.
    ''' </summary>
    Private Const ConstSAMLBearerGrantType As String = "urn:ietf:params:oauth:grant-type:saml2-bearer"

    ''' <summary>
    ''' The access token held by this connection instance, shared by GetToken and GetWebHeaders;
    ''' Nothing means none is held.
    ''' </summary>
    Private Token As String = Nothing
    ''' <summary>
    ''' UTC time from which the token is no longer reused, already one minute early; MinValue makes
    ''' the first call fetch a token.
    ''' </summary>
    Private TokenExpiresAt As Date = Date.MinValue
    ''' <summary>
    ''' One client per connection instance, reused for every token request.
    ''' </summary>
    Private TokenHttpClient As HttpClient = New HttpClient

    ''' <summary>
    ''' For OAuth2 SAML bearer assertion, makes sure an access token is held: a held token is reused
    ''' until one minute before it expires, otherwise a signed assertion is posted to
    ''' {server}/oauth/token. With user credentials nothing is needed and True is returned. Errors
    ''' are logged on DXO and give False.
    ''' </summary>
    Public Async Function GetToken(DXO As _BL_GENERICITem_BaseClass) As Task(Of Boolean)
        If APIAuthenticationType = AuthenticationType.UserCredentials Then Return True
        ' For example, a token received at 10:00:00 UTC with expires_in 3600 gives 10:59:00, so
        ' calls from 10:59:00 on request a new one.
        If Token IsNot Nothing AndAlso Date.UtcNow < TokenExpiresAt Then Return True

        Try
            ' The server resolves DX statements only, as in UserDisplayGeneratedFinalPath, so the
            ' token URL and the displayed path share a base.
            Dim TokenURL As String = BL_WebServices_Common.URLHelper(DXO.DXCP(SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly), {"oauth/token"})
            ' User, client and company also resolve variables and properties, so they may come
            ' from the script's values.
            Dim UserId As String = DXO.DXCP(SEC___UserName, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell)
            Dim Client As String = DXO.DXCP(ClientID, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell)
            Dim Company As String = DXO.DXCP(CompanyID, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell)

            ' Certificate and key are resolved with secure properties; a bad certificate or key
            ' throws and is caught below.
            Dim SigningCertificate As X509Certificate2 = BLC_API.CreateCertificateFromOpenSSL(DXO.DXCP(OAuthCertificate, DXStatement.ResolutionDepth.AllIncludingSecureProperties), DXO.DXCP(SEC___PrivateKey, DXStatement.ResolutionDepth.AllIncludingSecureProperties), ObjectName)
            ' The assertion names the user and carries the client id as api_key; its recipient is
            ' the token endpoint.
            Dim Assertion As String = saml2.mysaml2.GenerateSamlAssertion(ConstSAMLIssuer, ConstSAMLAudience, SigningCertificate, Client, UserId, TokenURL)
            ' Without an assertion nothing is posted and the held token is left as it was.
            If Assertion Is Nothing Then
                DXO.DXstatus.Add(C_Message.Level.xError, $"Unable to build the SAML assertion for connection {ObjectName}", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

            ' Sent as application/x-www-form-urlencoded by FormUrlEncodedContent.
            Dim Form As New Dictionary(Of String, String) From {
                {"company_id", Company},
                {"client_id", Client},
                {"grant_type", ConstSAMLBearerGrantType},
                {"assertion", Assertion}
            }
            Using Content As New FormUrlEncodedContent(Form)
                ' The body is read before the status check so a failed response's text can be
                ' logged with the error.
                Using Response As HttpResponseMessage = Await TokenHttpClient.PostAsync(TokenURL, Content)
                    Dim ResponseString As String = Await Response.Content.ReadAsStringAsync()
                    ' Clearing Token makes the next call request a new token rather than reuse the
                    ' old one.
                    If Not Response.IsSuccessStatusCode Then
                        DXO.DXstatus.Add(C_Message.Level.xError, $"SuccessFactors token request for connection {ObjectName} failed: {CInt(Response.StatusCode)} {Response.ReasonPhrase}", ResponseString, C_Message.InteractionLevel.TechnicalSilent)
                        Token = Nothing
                        Return False
                    End If
                    ' If expires_in is below 60 the expiry lands in the past; for example 30 gives
                    ' now minus 30 s, so every call fetches again.
                    Dim NewToken As BLC_API.TokenResponse = System.Text.Json.JsonSerializer.Deserialize(Of BLC_API.TokenResponse)(ResponseString)
                    Token = NewToken.access_token
                    TokenExpiresAt = Date.UtcNow.AddSeconds(NewToken.expires_in - 60)
                End Using
            End Using
            ' A response without access_token leaves Token Nothing and gives False.
            Return Token IsNot Nothing
        Catch ex As Exception
            ' Network, certificate and JSON errors all end here, logged with the full exception
            ' text.
            DXO.DXstatus.Add(C_Message.Level.xError, $"Unable to get an OAuth token for connection {ObjectName}", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Token = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Authorization header for a request: Basic with base64 of UTF-8 "user@company:password"
    ''' ("user:password" when no company id is set), or Bearer with the access token from GetToken.
    ''' </summary>
    Public Async Function GetWebHeaders(DXO As _BL_GENERICITem_BaseClass) As Task(Of List(Of Tuple(Of String, String)))
        Dim ret As New List(Of Tuple(Of String, String))
        ' Either case adds exactly one Authorization header.
        Select Case APIAuthenticationType
            Case AuthenticationType.UserCredentials
                Dim User As String = DXO.DXCP(SEC___UserName, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell)
                Dim Company As String = DXO.DXCP(CompanyID, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell)
                ' For example user "apiuser" and company "Comp1" give "apiuser@Comp1"; an empty
                ' company keeps "apiuser".
                If Not String.IsNullOrEmpty(Company) Then User = User & "@" & Company
                ' The password is the only part resolved with secure properties; the pair is UTF-8
                ' encoded and then Base64 encoded.
                Dim Credentials As String = User & ":" & DXO.DXCP(Jelszo, DXStatement.ResolutionDepth.AllIncludingSecureProperties)
                ret.Add(New Tuple(Of String, String)("Authorization", "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Credentials))))
            Case AuthenticationType.Oauth2SAMLBearerAssertion
                ' GetToken reuses or renews the Token field, which is read on the next line.
                Await GetToken(DXO)
                ret.Add(New Tuple(Of String, String)("Authorization", "Bearer " & Token))
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' A plain StringWriter reports UTF-16. Reporting UTF-8 makes an XmlWriter over it declare
    ''' encoding="utf-8".
    ''' </summary>
    Public Class Utf8StringWriter
        Inherits StringWriter
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                ' Only the reported encoding changes; the text itself is still held as a .NET
                ' string.
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class
#End Region
End Class

''' <summary>
''' Connection to a SuccessFactors OData V2 service.
''' </summary>
Public Class BLC_SuccessFactors_ODATA
    Inherits _BLC_SuccessFactors_ODATA_BaseClass

    ''' <summary>
    ''' Returns "DXCODATA", the V2 object type; V4 returns its own constant, so the two are told
    ''' apart.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore()>
    <XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    ''' <summary>
    ''' Constants, so the object type and name can be read without an instance, as the base
    ''' constructor does with TypeName.
    ''' </summary>
    Public Const ConstObjectType As String = "DXCODATA"
    Public Const ConstTypeName As String = "SuccessFactors OData Connection"

    <Browsable(False)>
    <JsonIgnore()>
    Public Overrides ReadOnly Property TypeName As String
        Get
            ' The base constructor builds ObjectName from this, for example "New SuccessFactors
            ' OData Connection".
            Return ConstTypeName
        End Get
    End Property

    ''' <summary>
    ''' The default is saved with the script; the type converter offers the V2 service paths as a
    ''' dropdown.
    ''' </summary>
    <DisplayName("Preface")>
    <Category("SuccessFactors ODATA")>
    <Description("Path of the OData service on the API Server, e.g. '/odata/v2/'")>
    <TypeConverter(GetType(V_PropertyGridCombo_SuccessFactors_ODATA_DropDowns))>
    Public Overrides Property Preface As String = "/odata/v2/"

    Public Sub New()
        ' Runs after the base constructor has built the parameter list and ObjectName, and marks
        ' the connection as OData V2.
        ConnectionType = EnumConnectiontype.OData
    End Sub
End Class
