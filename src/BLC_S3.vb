' Defines an S3 cloud-object connection that stores a bucket, a region, an access key ID and a #DX
' statement for the access key, and shows them in the property grid under the "S3" category. The
' constructor fixes the connection type and kind, a three-entry user parameter list, the type
' name, the version, the icon and a default object name. GetDXObjectProperty turns a statement
' token into one of these settings, resolved through DXCP at the depth the caller asks for.
Imports System.ComponentModel

Public Class BLC_S3
    Inherits _BLC_Connection_BaseClass


    ''' <summary>
    ''' This is hidden from the grid and left out of JSON and XML serialization, so it always comes
    ''' from ConstObjectType and is never restored from saved data.
    ''' </summary>
    <Browsable(False)> <System.Text.Json.Serialization.JsonIgnore> <Xml.Serialization.XmlIgnore> Overrides ReadOnly Property objecttype As String
        Get
            objecttype = ConstObjectType
        End Get
    End Property
    Public Const ConstObjectType As String = "DXCS3"
    Public Const ConstTypeName As String = "S3"
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    ''' <summary>
    ''' ConnectionType, ConnectionKind and UserParameterList are hidden and not serialized, so their
    ''' values come only from what the constructor assigns.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore> <Browsable(False)> <Xml.Serialization.XmlIgnore> Overrides Property ConnectionType As _BLC_Connection_BaseClass.EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As _BLC_Connection_BaseClass.EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property
    <Text.Json.Serialization.JsonIgnore> <Browsable(False)> <Xml.Serialization.XmlIgnore> Overrides Property ConnectionKind As _BLC_Connection_BaseClass.EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As _BLC_Connection_BaseClass.EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    <Text.Json.Serialization.JsonIgnore> <Browsable(False)> <Xml.Serialization.XmlIgnore> Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    ''' <summary>
    ''' TypeName and Version have no setters, so only the constructor can give them values, through
    ''' _Typename and _Version.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore> <Browsable(False)> Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <Text.Json.Serialization.JsonIgnore> <Browsable(False)> Overrides ReadOnly Property Version As String
        Get
            Version = _Version
        End Get
    End Property
    <Text.Json.Serialization.JsonIgnore> <Browsable(False)> <Xml.Serialization.XmlIgnore> Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' PasswordPropertyText masks this value in the property grid, but it is still stored as plain
    ''' string data.
    ''' </summary>
    <DisplayName("AccessKeyID")> <Category("S3")> <PasswordPropertyText(True)> <Description("AccessKeyId")>
    Public Property SEC___S3AccessKeyID As String

    <DisplayName("S3 Region EndPoint")> <Category("S3")> <Description("Name of the S3 Region (us-west-2)")>
    Property S3RegionName As String

    <DisplayName("S3 Bucket")> <Category("S3")> <Description("Name of the S3 Bucket")>
    Property S3Bucket As String

    ''' <summary>
    ''' The bucket is resolved only to DXStatementsOnly depth here, which gives a display value
    ''' rather than one resolved at a caller-chosen depth.
    ''' </summary>
    <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            UserDisplayGeneratedFinalPath = DXCP(S3Bucket, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' This holds the statement that fetches the key, not the key itself; the Description tells
    ''' users never to type the key here.
    ''' </summary>
    <DisplayName("Autoexecution #DX Statement for AccessKey")> <Category("S3")> <Description("Do not enter the AccessKey here! This is the #DX Statement that retrieves the AccessKey for the S3 AccessKeyId during autoexecution, or if it is left empty, DX will ask the user to supply the Key the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the AccessKey again.")>
    Public Property PWDDXSTatement As String

    ''' <summary>
    ''' Jelszo hands back the statement text unchanged, without any resolution.
    ''' </summary>
    <Xml.Serialization.XmlIgnore> <Text.Json.Serialization.JsonIgnore> <Browsable(False)> ReadOnly Property Jelszo As String
        Get
            Return PWDDXSTatement
        End Get
    End Property

    Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        ' Tokens match case-insensitively. Every branch that calls DXCP resolves at the
        ' requested Resolution depth.
        Select Case DXS.Token.ToUpper
            Case "REGION"
                Return DXCP(S3RegionName, Resolution, Nothing)
            Case "BUCKET"
                Return DXCP(S3Bucket, Resolution, Nothing)
            Case "ACCESSKEYID"
                Return DXCP(SEC___S3AccessKeyID, Resolution, Nothing)
            ' ACCESSKEY returns Jelszo directly, so unlike the other tokens it ignores Resolution
            ' and yields the unresolved statement.
            Case "ACCESSKEY"
                Return Jelszo
            ' An unknown token marks the statement Failed and returns Nothing. For example,
            ' "Bucket" uppercases to "BUCKET" and matches, but "Key" falls through to here.
            Case Else
                DXS.ResolutionStatus = DXStatement.EnumResolutionStatus.Failed
                Return Nothing
        End Select
    End Function

    Sub New()
        MyBase.New()
        ConnectionType = EnumConnectiontype.S3
        ConnectionKind = EnumConnectionKind.CloudObject
        ' The parameter names are not all the same as the tokens: "BUCKET" matches a token, but
        ' "S3RegionName" and "EncryptedAccessKey" do not match REGION or ACCESSKEY.
        UserParameterList = New List(Of ParameterKeyPair) From {
    New ParameterKeyPair With {.Name = "BUCKET", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Bucket Name", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
    New ParameterKeyPair With {.Name = "S3RegionName", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Region", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
    New ParameterKeyPair With {.Name = "EncryptedAccessKey", .ParameterMetadata = New SDParameterMetadata With {.Caption = "AccessKey", .ParameterType = "Text", .Required = True, .DefaultValue = ""}}
}
        _Typename = ConstTypeName
        _Version = "2016/001"
        _image = My.Resources.SDResources.Excel
        ' TypeName reads _Typename, so _Typename must be assigned first; with it set, this
        ' produces "New S3".
        ObjectName = "New " & TypeName
    End Sub

    ''' <summary>
    ''' This returns True without inspecting any setting, whatever p_DeepCheck is.
    ''' </summary>
    Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function

    Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        Throw New NotImplementedException
    End Function

End Class
