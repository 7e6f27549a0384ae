' Defines a cloud-type connection object whose URL, user name, password statement and client
' values live in a shared connection-property store, not in local fields. Each of those values is
' read through GetConnectionPropertiesfromCloud and written through SetConnectionProperties, under
' keys that match the names in UserParameterList. The constructor fills in the defaults and
' creates the transport-secured Binding. Check then requires a non-blank password. Connect
' resolves the URL through DXCP and builds EndPoint from it, so EndPoint stays unset until Connect
' succeeds.
Imports System.ComponentModel
Imports System.Drawing
Imports System.ServiceModel
Imports System.Xml.Serialization

Public Class BLC_SAP : Inherits _BLC_Connection_BaseClass
#Region "Class Specific Properties"
    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Overrides ReadOnly Property objecttype As String
        Get
            ' Returns the shared constant rather than a field, so every instance reports the same
            ' object type code whatever its state.
            Return ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCSAP"
    Public Const ConstTypeName As String = "SAP"
    ''' <summary>
    ''' These backing fields are set once in the constructor; of them, only ConnectionType,
    ''' ConnectionKind and UserParameterList also have public setters.
    ''' </summary>
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property TypeName() As String
        Get
            Return _Typename
        End Get
    End Property

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Overrides ReadOnly Property IconName() As Image
        Get
            Return _image
        End Get
    End Property


    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <XmlIgnore>
    Overrides Property ConnectionType() As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <XmlIgnore>
    Overrides Property ConnectionKind() As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <XmlIgnore>
    Overrides Property UserParameterList() As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    ''' <summary>
    ''' A plain auto-property with no serialization-ignore attributes, so its text, a #DX statement
    ''' by default, is kept with the object, unlike the store-backed properties below.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("SAP System Name")>
        <Category("SAP")>
        <TypeConverter(GetType(V_PropertyGridCombo_ODBC_Connections))>
        <Description("System Name as it is defined in the SAP Logon Application. You may choose one by using the dropdown button.")>
        Public Property SAPSystem() As String

    <Browsable(False)>
    <DisplayName("SAP Hostname")>
        <Category("SAP")>
        <Description("SAP Host Name from the SAP Logon Application.This is how the SAP System will be found within the Network")>
        Public Property SEC___SAPHost() As String

    <Browsable(False)>
    <DisplayName("SAP Client")>
        <Category("SAP")>
        <Description("SAP Client Number. ")>
        <System.Text.Json.Serialization.JsonIgnore>
<XmlIgnore>
        Public Property SAPClient() As String
            Get
                ' Reads the "Client" entry from the shared store, the same key as the fourth
                ' UserParameterList entry, so the property editor and the parameter list see one
                ' value; it is excluded from XML and JSON serialization of this object.
                Return GetConnectionPropertiesfromCloud("Client")
            End Get
        Set(value As String)
            SetConnectionProperties("Client", value)
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("SAP User")>
        <Category("SAP")>
        <Description("SAP Username that has the appropriate privileges to access tables within the system. (Besides the remote access, the authorization object needed in SAP is 'S_TABU_DIS') ")>
        <XmlIgnore>
        <System.Text.Json.Serialization.JsonIgnore>
        Public Property SEC___SAPUser() As String
        Get
            ' Backed by the "UserName" store key, which the parameter list marks as required.
            Return GetConnectionPropertiesfromCloud("UserName")
        End Get
        Set(value As String)
            SetConnectionProperties("UserName", value)
        End Set
    End Property
    <Browsable(False)>
    <DisplayName("Password")>
        <Category("SAP")>
        <Description("Do not enter password here! This is the #DX Statement that retrieves the Password for the SAP User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it.")>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property PWDDXSTatement() As String
        Get
            ' Holds the #DX statement text under the "EncryptedPassword" key rather than a literal
            ' password; Jelszo and Check read it through this getter.
            Return GetConnectionPropertiesfromCloud("EncryptedPassword")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedPassword", value)
        End Set
    End Property

    <XmlIgnore>
    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property Jelszo As String
        Get
            ' Read-only alias of PWDDXSTatement; Check tests this value for blankness.
            Return PWDDXSTatement
        End Get
    End Property

    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get

            ' Resolves the stored URL with DXStatementsOnly depth, the same call Connect uses, so
            ' the displayed path matches the address Connect would use.
            Return MyBase.DXCP(SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property


    <Browsable(False)>
    <DisplayName("Language")>
        <Category("SAP")>
        <Description("Language the SAP User will logon to SAP with")>
        Public Property SAPLanguage() As String

    <Browsable(False)>
    <DisplayName("SAP System Number")>
        <Category("SAP")>
        <Description("Identifies the Instance of the SAP Installation for the same Hostname")>
        Public Property SAPSystemNumber() As String

    <Browsable(False)>
    <DisplayName("SOAP Connection")>
        <Category("CLOUDDX")>
        <Description("Identifies the Instance of the SAP Installation for the same Hostname")>
        <System.Text.Json.Serialization.JsonIgnore>
<XmlIgnore>
        Public Property SOAPConnection() As String
            Get
                ' Backed by the "URL" store key; Connect resolves this value to build EndPoint.
                Return GetConnectionPropertiesfromCloud("URL")
            End Get
        Set(value As String)
            SetConnectionProperties("URL", value)
        End Set
    End Property

    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Property Binding As ServiceModel.BasicHttpBinding
    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Property EndPoint As ServiceModel.EndpointAddress

    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Property AspireTransportVersion As BLT_SAP_TABLE.TransportVersion

#End Region
    Public Sub New()

        _Typename = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.SAP
        ConnectionType = EnumConnectiontype.SAP
        ConnectionKind = EnumConnectionKind.CloudObject

        ' The four Name values are the store keys used by the properties above; only URL and
        ' UserName are Required, and Client is typed Number yet defaults to an empty string.
        UserParameterList = New List(Of ParameterKeyPair) From {
New ParameterKeyPair With {.Name = "URL", .ParameterMetadata = New SDParameterMetadata With {.Caption = "SOAP Connection URL", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
New ParameterKeyPair With {.Name = "UserName", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Username", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
New ParameterKeyPair With {.Name = "EncryptedPassword", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Password", .ParameterType = "Text", .Required = False, .DefaultValue = ""}},
New ParameterKeyPair With {.Name = "Client", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Client", .ParameterType = "Number", .Required = False, .DefaultValue = ""}}
}

        ' These defaults are #DX statement texts, not literal values; they are kept as written and
        ' resolved elsewhere.
        SAPSystem = "#DX(SAPConnection,SystemName)"
        SEC___SAPHost = "#DX(SAPConnection,AppServerHost)"
        SAPLanguage = "EN"
        SAPSystemNumber = "#DX(SAPConnection,SystemNumber)"
        ' Transport security mode makes WCF require an https address for the endpoint later built
        ' in Connect.
        Binding = New BasicHttpBinding(BasicHttpSecurityMode.Transport)
        AspireTransportVersion = BLT_SAP_TABLE.TransportVersion.Initial
        ' With TypeName fixed to ConstTypeName, a fresh instance is named "New SAP".
        Me.ObjectName = "New " & TypeName
    End Sub

    <DebuggerStepThrough>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Threading.Tasks.Task(Of Boolean)

        ' Visual Basic's Trim turns Nothing into an empty string, so a missing password and one
        ' made only of spaces both fail, adding a silent technical error to DXstatus; p_DeepCheck
        ' does not change the outcome.
        If Trim(Jelszo) = "" Then
            DXstatus.Add(C_Message.Level.xError, "SAP Password is missing", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Else
            Return True
        End If

    End Function

    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        ' A non-empty string compares greater than "", while Nothing compares equal to it, so an
        ' unset URL or one that resolves to an empty string returns False and leaves EndPoint
        ' unchanged; neither parameter affects the result.
        If MyBase.DXCP(SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing) > "" Then
            ' Only the credential type is set here; no user name or password is attached to the
            ' binding by this method.
            Binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
            ' The URL is resolved a second time; EndpointAddress throws if the resolved text is
            ' not a valid absolute URI.
            EndPoint = New EndpointAddress(MyBase.DXCP(SOAPConnection, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
            Return True
        Else
            Return False
        End If

    End Function

    Public Function GetAvailableTables(p_pattern As String) As List(Of String)

        Dim activetablename As String = ""
        Dim activecolumnname As String = "*"
        Try
            GetAvailableTables = New List(Of String)
            ' An exception thrown by Connect, such as a malformed resolved URL, is caught below
            ' and logged as a silent error instead of reaching the caller.
            Connect(False, "")

        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, ex.Message, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return Nothing

    End Function
End Class
