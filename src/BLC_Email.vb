' Describes an email connection object for the DX connection framework. The constructor fills in
' type metadata, the SMTP connection type, a list of user parameters and default #DX statements
' for server, user name and password. Those defaults name the same keys as the parameter list, and
' GetDXObjectProperty answers the UserName and EncryptedPassword tokens from the stored
' properties. Most metadata properties are hidden from the property grid and left out of JSON and
' XML output, so after loading they hold whatever the constructor set.
Imports System.ComponentModel
Imports System.Drawing.Design

Partial Public Class BLC_Email
    Inherits _BLC_Connection_BaseClass


    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Being constants, these give every instance the same object type and type name; the
    ''' constructor copies ConstTypeName into _Typename.
    ''' </summary>
    Public Const ConstObjectType As String = "DXCEmail"
    Public Const ConstTypeName As String = "Email"
    ''' <summary>
    ''' _Typename, _Version and _image are written only by the constructor; the other fields are
    ''' also reachable through overridable setters.
    ''' </summary>
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    Private _UserParameterList As List(Of ParameterKeyPair)

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' Writable but left out of JSON and XML, so a deserialized object keeps the SMTP value set by
    ''' the constructor unless code assigns another.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property

    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    ''' <summary>
    ''' The setter swaps the whole list reference; entries are not serialized with this object.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property


    ''' <summary>
    ''' With no ignore attribute, this stays part of the serialized state, and the editor lets the
    ''' value carry #DX tokens rather than a literal address.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("EmailServer")>
    <Category("EmailAutomation")>
    <Editor(GetType(DXLanguageGeneralTextWithDXTokens), GetType(UITypeEditor))>
    <ComponentModel.Description("The Email Server address")>
    Public Property EmailServer As String


    <Browsable(False)>
    <DisplayName("Username")>
    <Category("EmailAutomation")>
    <ComponentModel.Description("Username can be stored in this connection if necessary")>
    Public Property SEC___UserName As String

    ''' <summary>
    ''' Holds a #DX statement, not the password itself; GetDXObjectProperty hands this text out for
    ''' the EncryptedPassword token.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("Autoexecution #DX Statement for Password")>
    <Category("EmailAutomation")>
    <ComponentModel.Description("Do not enter passwords here! #DX Statement that retrieves the Password for the User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the password again.")>
    Public Property PWDDXSTatement As String


    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' Only #DX statements inside EmailServer are resolved here, so the default
            ' "#DX(EmailConnection,URL)" is shown as whatever that statement yields.
            Return DXCP(EmailServer, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property

    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    <Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property Jelszo As String
        Get
            ' Returns the statement text as stored, without resolving it.
            Return PWDDXSTatement
        End Get
    End Property

    Sub New()

        ' Must be set before ObjectName is built at the end, since TypeName reads this field.
        _Typename = ConstTypeName
        _Version = "2016/001"

        _image = My.Resources.SDResources.Excel
        ConnectionType = EnumConnectiontype.SMTP
        ConnectionKind = EnumConnectionKind.CloudObject

        ' Five parameters; the names URL, UserName and EncryptedPassword are the keys the default
        ' #DX statements below refer to, and Port stores its default as the text "22" although its
        ' type is Number.
        UserParameterList = New List(Of ParameterKeyPair) From {
            New ParameterKeyPair With {
              .Name = "URL",
               .ParameterMetadata = New SDParameterMetadata() With {
                .Caption = "SFTP Server Address",
                .ParameterType = "Text",
                .Required = True,
                .DefaultValue = ""}
        },
            New ParameterKeyPair With {
            .Name = "UserName",
            .ParameterMetadata = New SDParameterMetadata() With {
                    .Caption = "Username",
                    .ParameterType = "Text",
                    .Required = True,
                    .DefaultValue = ""}
        },
            New ParameterKeyPair With {
            .Name = "EncryptedPassword",
            .ParameterMetadata = New SDParameterMetadata() With {
                    .Caption = "Password",
                    .ParameterType = "Text",
                    .Required = False,
                    .DefaultValue = ""}
        },
            New ParameterKeyPair With {
            .Name = "EncryptedPrivateKey",
            .ParameterMetadata = New SDParameterMetadata() With {
                    .Caption = "Private Key",
                    .ParameterType = "Text",
                    .Required = False,
                    .DefaultValue = ""}
        },
            New ParameterKeyPair With {
            .Name = "Port",
            .ParameterMetadata = New SDParameterMetadata() With {
                    .Caption = "Port Number",
                    .ParameterType = "Number",
                    .Required = False,
                    .DefaultValue = "22"}
        }
        }

        EmailServer = "#DX(EmailConnection,URL)"
        SEC___UserName = "#DX(EmailConnection,UserName)"
        PWDDXSTatement = "#DX(EmailConnection,EncryptedPassword)"


        ' With _Typename already set, this gives "New Email".
        ObjectName = "New " & TypeName
    End Sub
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return True
    End Function


    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean

        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        ' Upper-casing makes the match case-insensitive: a token "username" becomes "USERNAME" and
        ' returns SEC___UserName, by default "#DX(EmailConnection,UserName)".
        Select Case DXS.Token.ToUpper()
            Case "USERNAME"
                Return SEC___UserName
            Case "ENCRYPTEDPASSWORD"
                Return Jelszo
            Case Else
                ' Any other token, URL included, marks the statement Failed and returns Nothing,
                ' so callers must check ResolutionStatus rather than rely on the string.
                DXS.ResolutionStatus = DXStatement.EnumResolutionStatus.Failed
                Return Nothing
        End Select
    End Function

End Class
