' Defines a web automation connection whose starting URL, username and password statement are not
' held in fields but are read and written through the base class's
' GetConnectionPropertiesfromCloud and SetConnectionProperties. The constructor fixes the type
' name, version, icon, connection type and kind, and declares three parameters whose names match
' the keys those properties use. GetDXObjectProperty maps DX statement tokens onto the same three
' properties. Check and Connect do no work and always report success.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Xml.Serialization

Public Class BLC_WEBAutomation
    Inherits _BLC_Connection_BaseClass

#Region "Properties"
    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Returned by objecttype. ConstTypeName below is copied into _Typename by the constructor and
    ''' also ends up in the default ObjectName.
    ''' </summary>
    Public Const ConstObjectType As String = "DXCWebAutomation"
    Public Const ConstTypeName As String = "Web Automation"
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    ''' <summary>
    ''' Filled by the constructor. Each entry's Name is the same key string the URL, SEC___UserName
    ''' and PWDDXSTatement properties pass to the connection-property calls, so the two sets of keys
    ''' must stay in step.
    ''' </summary>
    Private _UserParameterList As List(Of ParameterKeyPair)
    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides Property ConnectionType As EnumConnectiontype
        Get
            Return _ConnectionType
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides Property ConnectionKind As EnumConnectionKind
        Get
            Return _ConnectionKind
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public Overrides Property UserParameterList() As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

    <Category("WebAutomation")>
    <DisplayName("URL")>
    <Description("The Main Website for the Web Automation can be stored here")>
    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Editor(GetType(DXLanguageGeneralTextWithDXTokens), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property URL As String
        Get
            ' Nothing is cached locally, so each read goes back to
            ' GetConnectionPropertiesfromCloud under the key "URL" and reflects whatever
            ' SetConnectionProperties last stored there.
            Dim rStr As String = GetConnectionPropertiesfromCloud("URL")

            Return rStr

        End Get
        Set(value As String)
            SetConnectionProperties("URL", value)

        End Set
    End Property

    <Category("WebAutomation")>
    <DisplayName("Username")>
    <Description("Username can be stored in this connection if necessary")>
    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property SEC___UserName As String
        Get
            ' Uses the key "UserName", which matches the second constructor parameter and, after
            ' upper-casing, the USERNAME token in GetDXObjectProperty.
            Dim rStr As String = GetConnectionPropertiesfromCloud("UserName")

            Return rStr

        End Get
        Set(value As String)
            SetConnectionProperties("UserName", value)

        End Set
    End Property
    <Category("WebAutomation")>
    <DisplayName("Autoexecution #DX Statement for Password")>
    <Description("Do not enter passwords here! #DX Statement that retrieves the Password for the SuccessFactors User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the password again.")>
    <Browsable(False)>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property PWDDXSTatement As String
        Get
            ' The key "EncryptedPassword" holds the #DX statement described above, not a typed
            ' password. It is the same key as the third parameter and the ENCRYPTEDPASSWORD token.
            Dim rStr As String = GetConnectionPropertiesfromCloud("EncryptedPassword")

            Return rStr

        End Get
        Set(value As String)
            SetConnectionProperties("EncryptedPassword", value)

        End Set
    End Property
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' The stored URL is passed through DXCP at DXStatementsOnly depth, so the displayed
            ' path is the URL after that resolution step rather than the raw text.
            Return DXCP(URL, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)

        End Get
    End Property
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Browsable(False)>
    Public ReadOnly Property Jelszo As String
        Get
            ' Returns exactly what PWDDXSTatement reads, with no further processing.
            ' GetDXObjectProperty answers the ENCRYPTEDPASSWORD token through this property.
            Return PWDDXSTatement
        End Get
    End Property

#End Region


#Region "Constructors"
    Sub New()
        _Typename = BLC_WEBAutomation.ConstTypeName
        _Version = "2016/001"
        _image = My.Resources.SDResources.Excel
        Me.ConnectionType = EnumConnectiontype.WEB_Automation
        Me.ConnectionKind = EnumConnectionKind.CloudObject
        ' Parameters are declared in the order URL, UserName, EncryptedPassword. The first two are
        ' Required Text parameters, while the password is optional and typed DXPassword.
        Me.UserParameterList = New List(Of ParameterKeyPair) From
        {
            New ParameterKeyPair With
            {
                .Name = "URL",
                .ParameterMetadata = New SDParameterMetadata With
                {
                    .Caption = "Starting URL",
                    .ParameterType = "Text",
                    .Required = True,
                    .DefaultValue = ""
                }
            },
            New ParameterKeyPair With
            {
                .Name = "UserName",
                .ParameterMetadata = New SDParameterMetadata With
                {
                    .Caption = "Username",
                    .ParameterType = "Text",
                    .Required = True,
                    .DefaultValue = ""
                }
            },
            New ParameterKeyPair With
            {
                .Name = "EncryptedPassword",
                .ParameterMetadata = New SDParameterMetadata With
                {
                    .Caption = "Password",
                    .ParameterType = "DXPassword",
                    .Required = False,
                    .DefaultValue = ""
                }
            }
        }
        ' This must run after _Typename is set at the top of the constructor. TypeName then
        ' returns "Web Automation" and the name becomes "New Web Automation", whereas running it
        ' earlier would give "New " with nothing after it.
        Me.ObjectName = "New " & TypeName
    End Sub

#End Region

#Region "Methods"

    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' p_DeepCheck is ignored, and the method contains no Await, so the task completes at once
        ' with True.
        Dim res As Boolean = True

        Return res

    End Function

    ''' <summary>
    ''' Both arguments are ignored, and the call reports success without opening anything.
    ''' </summary>
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        ' The browser session is opened by the web automation run itself
        Return True
    End Function

    Public Overrides Function GetDXObjectProperty(DXS As DXStatement, Resolution As DXStatement.ResolutionDepth) As String
        ' The token is upper-cased before matching, so "UserName", "username" and "USERNAME" all
        ' reach the SEC___UserName case.
        Select Case DXS.Token.ToUpper
            Case "URL"
                Return URL
            Case "USERNAME"
                Return SEC___UserName
            Case "ENCRYPTEDPASSWORD"
                Return Jelszo
            Case Else
                ' An unknown token marks the statement as Failed and returns Nothing, so a caller
                ' can tell it apart from a known property whose stored value is empty.
                DXS.ResolutionStatus = DXStatement.EnumResolutionStatus.Failed
                Return Nothing
        End Select
    End Function


#End Region

End Class
