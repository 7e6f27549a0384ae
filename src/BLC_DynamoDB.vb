' Defines a DynamoDB connection object on top of the shared connection base class. The constructor
' fills in fixed type metadata, a default user parameter list and #DX statements for the region
' and the AWS keys, and the overridden properties expose those values. Credentials are kept as the
' statement text itself, and nothing here resolves them. Check and Connect both return True at
' once without contacting any service, so callers get success whatever the settings are.
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Class BLC_DynamoDB
    Inherits _BLC_Connection_BaseClass

#Region "credentials"

    ''' <summary>
    ''' Hidden from the property grid and skipped by both serializers, so every instance reports the
    ''' same fixed ConstObjectType value.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' ConstObjectType is what objecttype reports, while ConstTypeName becomes TypeName and,
    ''' through the constructor, the default ObjectName.
    ''' </summary>
    Public Const ConstObjectType As String = "DXCDynamoDB"
    Public Const ConstTypeName As String = "DynamoDB"
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    <System.ComponentModel.Browsable(False)>
    <JsonIgnore>
    Overrides ReadOnly Property TypeName As String

        Get
            Return _Typename
        End Get

    End Property

    <System.ComponentModel.Browsable(False)>
    <JsonIgnore>
    Overrides ReadOnly Property Version As String

        Get
            Return _Version
        End Get

    End Property


    <System.ComponentModel.Browsable(False)>
    <XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' ConnectionType, ConnectionKind and UserParameterList are left out of JSON and XML output, so
    ''' their values come from the constructor or from code that sets them, not from serialized
    ''' data.
    ''' </summary>
    <JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore>
    Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    <JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore>
    Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    <JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <XmlIgnore>
    Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property


    <System.ComponentModel.DisplayName("DynamoDB Region")>
    <System.ComponentModel.Category("DynamoDB")>
    <System.ComponentModel.Description("Enter and DynamoDB Region Name here.")>
    Public Property RegionName As String

    <System.ComponentModel.DisplayName("AccessKeyID")>
    <System.ComponentModel.Category("DynamoDB")>
    <System.ComponentModel.Description("AccessKeyId")>
    Public Property SEC___AccessKeyID As String

    ''' <summary>
    ''' Holds a #DX statement in the same form as the other credential properties, not the key
    ''' itself, and Jelszo below returns this text unchanged.
    ''' </summary>
    <System.ComponentModel.DisplayName("#DX() Parameter for the AccessKey that belongs to the AccessKeyID")>
    <System.ComponentModel.Category("DynamoDB")>
    <System.ComponentModel.Description("Do not enter password here! This is the #DX Parameter statement that retrieves the Password for the SAP User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it.")>
    Public Property PWDDXSTatement As String

    ''' <summary>
    ''' Ignored by both serializers and hidden from the grid, so the statement is saved only once,
    ''' through PWDDXSTatement.
    ''' </summary>
    <XmlIgnore>
    <JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Jelszo As String
        Get
            Return PWDDXSTatement
        End Get
    End Property

    ''' <summary>
    ''' Always Nothing, so this connection supplies no generated display path.
    ''' </summary>
    <XmlIgnore>
    <JsonIgnore>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            Return Nothing
        End Get
    End Property


#End Region

    Public Sub New()
        ' _Typename must be set before the last line of the constructor, since ObjectName is built
        ' from TypeName; with ConstTypeName this gives "New DynamoDB".
        _Typename = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.Excel
        ConnectionType = EnumConnectiontype.DynamoDB
        ConnectionKind = EnumConnectionKind.CloudObject

        ' Builds a fresh list for each instance with four entries: URL and UserName are required,
        ' the private key and Port are optional, and Port defaults to the text "22" even though
        ' its type is Number.
        UserParameterList = New List(Of ParameterKeyPair) From
        {
            New ParameterKeyPair With {.Name = "URL", .ParameterMetadata = New SDParameterMetadata With {.Caption = "SFTP Server Address", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "UserName", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Username", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "EncryptedPrivateKey", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Private Key", .ParameterType = "Text", .Required = False, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "Port", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Port Number", .ParameterType = "Number", .Required = False, .DefaultValue = "22"}}
        }
        ' Each default is a #DX statement naming the AWSConnection entry and a field, such as
        ' Region or EncryptedAccessKey, so no literal region or key is stored by default.
        RegionName = "#DX(AWSConnection,Region)"
        SEC___AccessKeyID = "#DX(AWSConnection,EncryptedAccessID)"
        PWDDXSTatement = "#DX(AWSConnection,EncryptedAccessKey)"
        ObjectName = "New " & TypeName
    End Sub

    ''' <summary>
    ''' Returns True for both p_DeepCheck values, and the Async wrapper only puts that constant into
    ''' a completed task.
    ''' </summary>
    <DebuggerStepThrough> Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Dim l_ret As Boolean = True
        Return l_ret
    End Function

    ''' <summary>
    ''' Ignores both arguments and reports success without opening any connection.
    ''' </summary>
    Public Overrides Function Connect(ByVal ConnectToServerOnly As Boolean, Optional ByVal ConnStringOverride As String = "") As Boolean
        Return True
    End Function
End Class
