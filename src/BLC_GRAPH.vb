' Defines a Microsoft Graph connection object that keeps its SharePoint URL, tenant, client,
' secret and scope settings as named connection properties rather than as serialized fields. The
' constructor fixes the type name, icon, connection type and kind, and builds the list of
' parameters the user is asked for. The names in that list are the same keys the property
' accessors read and write. CreateGraphClient reads those stored values back to build a
' client-secret credential and a GraphServiceClient, while Check and Connect open nothing
' themselves.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Net.Mail
Imports System.Text.Json.Serialization
Imports System.Threading.Tasks
Imports System.Xml.Serialization
Imports Azure.Core
Imports Azure.Identity
Imports Microsoft.Graph
Imports Microsoft.Graph.Models

''' <summary>
''' Overrides the identity and parameter members of _BLC_Connection_BaseClass; the connection
''' settings below are not fields but values read and written by key through
''' GetConnectionPropertiesfromCloud and SetConnectionProperties.
''' </summary>
Public Class BLC_GRAPH
    Inherits _BLC_Connection_BaseClass


#Region "Properties"
    ''' <summary>
    ''' Hidden from the designer and excluded from JSON and XML; it always returns the constant, so
    ''' it cannot vary per instance.
    ''' </summary>
    <Browsable(False)> <JsonIgnore()> <XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCGraph"
    ''' <summary>
    ''' Becomes TypeName in the constructor and, through it, the default ObjectName.
    ''' </summary>
    Public Const ConstTypeName As String = "SharePoint"
    ''' <summary>
    ''' Backing fields for the read-only overrides below; within this class they are assigned only
    ''' in New.
    ''' </summary>
    Private _Typename As String
    Private _Version As String
    Private _image As System.Drawing.Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)
    <Browsable(False)> <JsonIgnore()>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property
    <Browsable(False)> <JsonIgnore()>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <Browsable(False)> <JsonIgnore()> <XmlIgnore()>
    Public Overrides ReadOnly Property IconName As System.Drawing.Image
        Get
            Return _image
        End Get
    End Property
    <JsonIgnore()> <Browsable(False)> <XmlIgnore()>
    Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property
    <JsonIgnore()> <Browsable(False)> <XmlIgnore()>
    Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property
    <JsonIgnore()> <Browsable(False)> <XmlIgnore()>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property
    ''' <summary>
    ''' Stored under the key URL, matching the Name of the first ParameterKeyPair built in New, so
    ''' renaming either side means renaming both.
    ''' </summary>
    <Browsable(False)> <DisplayName("SharePoint Server"), Category("GraphAutomation")> <Description("The SharePoint Server address"), Editor(GetType(DXLanguageGeneralTextWithDXTokens), GetType(UITypeEditor))> <XmlIgnore()> <JsonIgnore()>
    Public Property SharepointServerURL As String
        Get
            Return GetConnectionPropertiesfromCloud("URL")
        End Get
        Set(value As String)
            SetConnectionProperties("URL", value)
        End Set
    End Property

    <Browsable(False), DisplayName("Username"), Category("GraphAutomation"), Description("Username can be stored in this connection if necessary")>
    <XmlIgnore(), JsonIgnore()>
    Public Property SEC___UserName As String
        Get
            Return GetConnectionPropertiesfromCloud("UserName")
        End Get
        Set(value As String)
            SetConnectionProperties("UserName", value)
        End Set
    End Property

    <Browsable(False)> <DisplayName("ClientSecret"), Category("GraphAutomation"), Description("SSH Client Secret")>
    <XmlIgnore()> <JsonIgnore()>
    Public Property ClientSecret As String
        Get
            Return GetConnectionPropertiesfromCloud("ClientSecret")
        End Get
        Set(value As String)
            SetConnectionProperties("ClientSecret", value)
        End Set
    End Property

    ''' <summary>
    ''' The key differs from the property name: CompressionPassword reads and writes
    ''' EncryptedZipPassword.
    ''' </summary>
    <Browsable(False)> <DisplayName("Compression Password"), Category("GraphAutomation"), Description("Compression Password")>
    <XmlIgnore()> <JsonIgnore()>
    Public Property CompressionPassword As String
        Get
            Return GetConnectionPropertiesfromCloud("EncryptedZipPassword")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedZipPassword", value)
        End Set
    End Property

    <Browsable(False)> <DisplayName("TenantId"), Category("GraphAutomation"), Description("TenantId")>
    <XmlIgnore()> <JsonIgnore()>
    Public Property TenantId As String
        Get
            Return GetConnectionPropertiesfromCloud("TenantId")
        End Get
        Set(value As String)
            SetConnectionProperties("TenantId", value)
        End Set
    End Property
    <Browsable(False)> <DisplayName("ClientId"), Category("GraphAutomation"), Description("ClientId")>
    <XmlIgnore()> <JsonIgnore()>
    Public Property ClientId As String
        Get
            Return GetConnectionPropertiesfromCloud("ClientId")
        End Get
        Set(value As String)
            SetConnectionProperties("ClientId", value)
        End Set
    End Property
    <Browsable(False)> <DisplayName("Scopes"), Category("GraphAutomation"), Description("Scopes")>
    <XmlIgnore()> <JsonIgnore()>
    Public Property Scopes As String
        Get
            Return GetConnectionPropertiesfromCloud("Scopes")
        End Get
        Set(value As String)
            SetConnectionProperties("Scopes", value)
        End Set
    End Property
    ''' <summary>
    ''' Stored under EncryptedPassword; going by its description it holds a #DX statement that
    ''' yields the password, and Jelszo exposes this same value read-only.
    ''' </summary>
    <Browsable(False)> <DisplayName("Autoexecution #DX Statement for Password"), Category("GraphAutomation"), Description("Do not enter passwords here! #DX Statement that retrieves the Password for the User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the password again.")>
    <XmlIgnore()> <JsonIgnore()>
    Public Property PWDDXSTatement As String
        Get
            Return GetConnectionPropertiesfromCloud("EncryptedPassword")
        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedPassword", value)
        End Set
    End Property

    ''' <summary>
    ''' Passes the stored URL through DXCP with resolution depth DXStatementsOnly, so the displayed
    ''' path is the URL after that resolution step.
    ''' </summary>
    <JsonIgnore()> <XmlIgnore()>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            Return Me.DXCP(SharepointServerURL, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property
    <Browsable(False)> <JsonIgnore()> <XmlIgnore()>
    Public ReadOnly Property Jelszo As String
        Get
            Return PWDDXSTatement
        End Get
    End Property


#End Region
#Region "Initialize"


    ''' <summary>
    ''' Order matters here: _Typename must be set before the last line, because ObjectName is built
    ''' from TypeName; with ConstTypeName this gives "New SharePoint".
    ''' </summary>
    Public Sub New()
        _Typename = ConstTypeName
        _Version = "2022/001"
        _image = My.Resources.SDResources.SharePoint
        Me.ConnectionType = EnumConnectiontype.SharePoint
        Me.ConnectionKind = EnumConnectionKind.CloudObject
        ' Each entry describes one value the user supplies, and its Name is the key used by the
        ' matching property above. Only URL is marked required, ClientSecret uses the DXPassword
        ' input type while the others use Text, and Scopes defaults to the Graph default scope.
        Me.UserParameterList = New List(Of ParameterKeyPair) From {
       New ParameterKeyPair With {.Name = "URL", .ParameterMetadata = New SDParameterMetadata With {.Caption = "SharePoint Server Address", .ParameterType = "Text", .Required = True, .DefaultValue = "company.sharepoint.com:/sites/mySites"}},
       New ParameterKeyPair With {.Name = "ClientSecret", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Client Secret", .ParameterType = BL_USERConstants.EnumInputType.[DXPassword].ToString, .Required = False, .DefaultValue = ""}},
       New ParameterKeyPair With {.Name = "TenantId", .ParameterMetadata = New SDParameterMetadata With {.Caption = "TenantId", .ParameterType = BL_USERConstants.EnumInputType.Text.ToString, .Required = False, .DefaultValue = ""}},
       New ParameterKeyPair With {.Name = "ClientId", .ParameterMetadata = New SDParameterMetadata With {.Caption = "ClientId", .ParameterType = BL_USERConstants.EnumInputType.Text.ToString, .Required = False, .DefaultValue = ""}},
       New ParameterKeyPair With {.Name = "Scopes", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Scopes", .ParameterType = BL_USERConstants.EnumInputType.Text.ToString, .Required = False, .DefaultValue = "https://graph.microsoft.com/.default"}}
      }
        Me.ObjectName = "New " & Me.TypeName

    End Sub


#End Region
#Region "Functions"
    ''' <summary>
    ''' Declared Async but contains no Await, so it returns an already completed task holding True
    ''' whatever p_DeepCheck is; DebuggerStepThrough makes the debugger step over it.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    ''' <summary>
    ''' Returns False without opening anything; Graph access is obtained through CreateGraphClient
    ''' instead.
    ''' </summary>
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        Return False
    End Function
    Public Function CreateGraphClient() As GraphServiceClient

        Dim tenantIdValue = Me.TenantId
        Dim clientIdValue = Me.ClientId
        Dim clientSecretValue = Me.ClientSecret

        ' Builds an Azure.Identity client-secret credential from the stored tenant, client and
        ' secret values; no token is requested at this point, only when the Graph client first
        ' needs one.
        Dim clientSecretCredential = New ClientSecretCredential(Me.TenantId, Me.ClientId, Me.ClientSecret)

        ' Scopes is treated as a comma-separated list. StringSplitOptions.None keeps empty entries
        ' and surrounding spaces, so "a, b," yields "a", " b" and an empty string. If Scopes reads
        ' back Nothing, calling Split throws a NullReferenceException.
        Dim scopesOrDefault = Me.Scopes.Split(",", StringSplitOptions.None)
        ' Nothing is passed as the base URL, so the client uses its default Graph endpoint; the
        ' caller receives a new client on every call.
        Dim graphClient = New GraphServiceClient(clientSecretCredential, scopesOrDefault, Nothing)
        Return graphClient
    End Function
#End Region
End Class
