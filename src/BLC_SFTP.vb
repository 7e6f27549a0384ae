' Describes an SFTP connection kept as a cloud object: server, user name, password statement,
' private key, compression password and port are not held in fields but read and written by key
' through the base class connection-property methods. The constructor fixes the type name,
' version, icon, connection type and kind, and builds the parameter list whose names are the same
' keys those properties use. GetConnectionInfo combines the stored values into an SSH.NET
' ConnectionInfo, choosing private-key or password authentication, while Connect itself is not
' supported. The class is compiled only for .NET Core targets.
#If NETCOREAPP Then

Imports Renci.SshNet
Public Class BLC_SFTP

    Inherits _BLC_Connection_BaseClass


    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Overrides ReadOnly Property objecttype() As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Constant returned by objecttype, so every instance reports the same object type regardless
    ''' of its settings.
    ''' </summary>
    Public Const ConstObjectType As String = "DXCSFTP"
    Public Const ConstTypeName As String = "SFTP"
    Private _Typename As String
    Private _Version As String
    Private _image As Image
    Private _ConnectionType As EnumConnectiontype
    Private _ConnectionKind As EnumConnectionKind
    ''' <summary>
    ''' Filled by the constructor; each entry's Name must equal a key used by the cloud-backed
    ''' properties below, or the prompted value and the property read would refer to different
    ''' entries.
    ''' </summary>
    Private _UserParameterList As List(Of ParameterKeyPair)

    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _Typename
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Overrides ReadOnly Property Version() As String
        Get
            Return _Version
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Overrides Property ConnectionType() As EnumConnectiontype
        Get
            Return [_ConnectionType]
        End Get
        Set(value As EnumConnectiontype)
            _ConnectionType = value
        End Set
    End Property
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Overrides Property ConnectionKind() As EnumConnectionKind
        Get
            Return [_ConnectionKind]
        End Get
        Set(value As EnumConnectionKind)
            _ConnectionKind = value
        End Set
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property UserParameterList As List(Of ParameterKeyPair)
        Get
            Return _UserParameterList
        End Get
        Set(value As List(Of ParameterKeyPair))
            _UserParameterList = value
        End Set
    End Property

#Region "DB part of connection object - CLOUD OBJECT"

    ''' <summary>
    ''' SFTP Server
    ''' </summary>
    <System.ComponentModel.DisplayName("SFTPServer")>
    <System.ComponentModel.Category("SFTPAutomation")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Editor(GetType(DXLanguageGeneralTextWithDXTokens), GetType(System.Drawing.Design.UITypeEditor))>
    <System.ComponentModel.Description("The SFTP Server address")>
    Property SFTPServer() As String
        Get
            ' Getter and setter share the key "URL", which is also the Name of the first
            ' UserParameterList entry; renaming one side without the other separates them.
            Return GetConnectionPropertiesfromCloud("URL")
        End Get
        Set(ByVal value As String)
            SetConnectionProperties("URL", value)
        End Set
    End Property

    <System.ComponentModel.DisplayName("Username")>
    <System.ComponentModel.Category("SFTPAutomation")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("Username can be stored in this connection if necessary")>
    Property SEC___UserName() As String
        Get
            ' Read by GetConnectionInfo both as the connection user and as the user for the chosen
            ' authentication method.
            Return GetConnectionPropertiesfromCloud("UserName")
        End Get
        Set(ByVal value As String)
            SetConnectionProperties("UserName", value)
        End Set
    End Property

    ''' <summary>
    ''' SFTP PrivateKey Authentication
    ''' </summary>
    <System.ComponentModel.DisplayName("PrivateKey")>
    <System.ComponentModel.Category("SFTPAutomation")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("SSH Private Key")>
    Property SEC___PrivateKey() As String
        Get
            ' GetConnectionInfo treats Nothing or a whitespace-only value as no key and falls back
            ' to password authentication.
            Return GetConnectionPropertiesfromCloud("EncryptedPrivateKey")
        End Get
        Set(ByVal value As String)
            SetConnectionProperties("EncryptedPrivateKey", value)
        End Set
    End Property

    ''' <summary>
    ''' Compression Password
    ''' </summary>
    <System.ComponentModel.DisplayName("Compression Password")>
    <System.ComponentModel.Category("SFTPAutomation")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("Compression Password")>
    Property CompressionPassword() As String
        Get
            ' Stored under "EncryptedZipPassword", the same key as the optional Compression
            ' Password parameter; nothing else in this class reads it.
            Return GetConnectionPropertiesfromCloud("EncryptedZipPassword")
        End Get
        Set(ByVal value As String)
            SetConnectionProperties("EncryptedZipPassword", value)
        End Set
    End Property

    ''' <summary>
    ''' SFTP Server Port
    ''' </summary>
    <System.ComponentModel.DisplayName("SFTP Server Port")>
    <System.ComponentModel.Category("SFTPAutomation")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("SFTP Server Port")>
    Property PortString() As String
        Get
            ' Kept as text; GetConnectionInfo parses it and uses 22 when parsing fails.
            Return GetConnectionPropertiesfromCloud("Port")
        End Get
        Set(ByVal value As String)
            SetConnectionProperties("Port", value)
        End Set
    End Property

    ''' <summary>
    ''' Secret: DELUXE Password ...
    ''' </summary>
    <System.ComponentModel.DisplayName("Autoexecution #DX Statement for Password")>
    <System.ComponentModel.Category("SFTPAutomation")>
    <System.Xml.Serialization.XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.Description("Do not enter passwords here! #DX Statement that retrieves the Password for the User during autoexecution, or if it is left empty, DX will ask the user to supply the password the first time it needs it. If the password should change, resetting the DX Object will make DX prompt for the password again.")>
    Property PWDDXSTatement() As String
        Get
            ' This stored value is what GetConnectionInfo uses, through Jelszo, either as the
            ' login password or as the private key passphrase.
            Return GetConnectionPropertiesfromCloud("EncryptedPassword")
        End Get
        Set(ByVal value As String)
            SetConnectionProperties("EncryptedPassword", value)
        End Set
    End Property


#End Region


#Region "object specific properties"


#End Region


    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property UserDisplayGeneratedFinalPath As String
        Get
            ' Runs the raw server value through DXCP at DXStatementsOnly depth; BLT_SFTP appends a
            ' bracketed directory to this result for its display path.
            Return DXCP(SFTPServer, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Jelszo As String
        Get
            ' Returns exactly the value of PWDDXSTatement with no further processing.
            Return PWDDXSTatement
        End Get
    End Property


    Sub New()

        ' _Typename must be assigned before the ObjectName line, because TypeName reads this
        ' field; moved later, the name would become "New " alone.
        _Typename = ConstTypeName
        _Version = "2022/001"
        _image = My.Resources.SDResources.SFTP_Directory

        ConnectionType = EnumConnectiontype.SFTP
        ConnectionKind = EnumConnectionKind.CloudObject

        ' The Port entry's default of "22" agrees with the fallback port in GetConnectionInfo;
        ' only the password entry uses the DXPassword input type.
        UserParameterList = New List(Of ParameterKeyPair) From {
            New ParameterKeyPair With {.Name = "URL", .ParameterMetadata = New SDParameterMetadata With {.Caption = "SFTP Server Address", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "UserName", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Username", .ParameterType = "Text", .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "EncryptedPassword", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Password", .ParameterType = BL_USERConstants.EnumInputType.DXPassword.ToString, .Required = True, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "EncryptedZipPassword", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Compression Password", .ParameterType = "Text", .Required = False, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "EncryptedPrivateKey", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Private Key", .ParameterType = "Text", .Required = False, .DefaultValue = ""}},
            New ParameterKeyPair With {.Name = "Port", .ParameterMetadata = New SDParameterMetadata With {.Caption = "Port Number", .ParameterType = "Number", .Required = False, .DefaultValue = "22"}}
        }
        ObjectName = "New " & TypeName
    End Sub

    ''' <summary>
    ''' Always returns True without contacting the server; p_DeepCheck has no effect.
    ''' </summary>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)

        Dim RetVal As Boolean = True

        Return RetVal
    End Function
    Public Overrides Function Connect(ConnectToServerOnly As Boolean, Optional ConnStringOverride As String = "") As Boolean
        ' Throws NotSupportedException for any arguments; connections are built from
        ' GetConnectionInfo instead.
        Throw New NotSupportedException()
    End Function


    ''' <summary>
    ''' Returns the SFTP Connection Info used when creating connections
    ''' </summary>
    ''' <returns>Renci.SshNet.ConnectionInfo</returns>
    Public Function GetConnectionInfo() As Renci.SshNet.ConnectionInfo

        Dim iPort As Integer = 22
        Dim sPrivateKey = SEC___PrivateKey
        Dim sEncryptedPassword = PWDDXSTatement
        Dim sPort = PortString
        Dim iTmpPort As Integer
        ' For example "2222" gives port 2222, while "" or "abc" fails TryParse and leaves 22; any
        ' Integer is accepted here with no range check.
        If Integer.TryParse(sPort, iTmpPort) Then iPort = iTmpPort


        Dim RetVal As Renci.SshNet.ConnectionInfo


        ' A key present means key authentication; otherwise the user name and Jelszo are sent as a
        ' password login.
        If sPrivateKey Is Nothing OrElse sPrivateKey.Trim = "" Then
            RetVal = New Renci.SshNet.ConnectionInfo(SFTPServer.Replace("HTTPS://", "", StringComparison.InvariantCultureIgnoreCase), iPort, SEC___UserName, New PasswordAuthenticationMethod(SEC___UserName, Jelszo))
        Else


            ' The key text is encoded as UTF-8 into a memory stream, and PrivateKeyFile is built
            ' inside the Using block so it reads the stream before disposal; Jelszo serves as the
            ' key passphrase.
            Using stream As System.IO.MemoryStream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(sPrivateKey))
                RetVal = New Renci.SshNet.ConnectionInfo(SFTPServer.Replace("HTTPS://", "", StringComparison.InvariantCultureIgnoreCase), iPort, SEC___UserName, New PrivateKeyAuthenticationMethod(SEC___UserName, New PrivateKeyFile(stream, Jelszo)))
            End Using

        End If


        ' Applied after either branch, so both authentication paths share the same encoding and
        ' timeout.
        RetVal.Encoding = System.Text.Encoding.UTF8
        ' The timeout comes from a shared script-worker setting, e.g. 30 gives a 30-second
        ' TimeSpan.
        RetVal.Timeout = New TimeSpan(0, 0, DX.ScriptWorker.ConnectionTimeOutInSeconds)

        Return RetVal


    End Function
End Class
#End If
