' Defines three send-step classes on _BLS_SENDObject_BaseClass, each reporting a fixed object type
' string, send type and Send direction, and each holding one typed connection that base-class code
' can reach through GenericConnection. Every typed connection setter passes the new and old values
' to UpdateMyChildsParents before storing the new one, so the typed and generic paths share one
' backing field. Settings reach a PropertyGrid through ComponentModel attributes, and connection
' references are excluded from JSON serialization. The S3 class's ExecuteChild resolves tags,
' connection details and the payload through DXCP, then passes them to
' AWS_S3_Communication.SendS3.
Imports System.ComponentModel

Partial Public Class BLS_Send_S3
    Inherits _BLS_SENDObject_BaseClass
    ''' <summary>
    ''' The objecttype property returns this constant, so every instance of the S3 class reports the
    ''' same type string.
    ''' </summary>
    Public Const ConstObjectType As String = "DXSSendS3"
    ''' <summary>
    ''' Hidden from the grid and ignored by both JSON and XML serialization, so the value is never
    ''' read back from stored data and always comes from the constant.
    ''' </summary>
    <ComponentModel.Browsable(False), Text.Json.Serialization.JsonIgnore, Xml.Serialization.XmlIgnore> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
    ''' <summary>
    ''' Type is a read-only initialized property, so SendToS3 is fixed for every instance, while
    ''' Name can still be reassigned even though the grid hides it.
    ''' </summary>
    <ComponentModel.Category("General"), ComponentModel.Browsable(False)> Overrides ReadOnly Property Type As _BLS_SENDObject_BaseClass.SendTypes = _BLS_SENDObject_BaseClass.SendTypes.SendToS3
    <ComponentModel.Category("General"), ComponentModel.Browsable(False)> Overrides Property Name As String = "Send file to AWS S3"


    ''' <summary>
    ''' The direction is fixed at Send, and unlike Type and Name it stays visible in the General
    ''' category.
    ''' </summary>
    <ComponentModel.Category("General")> Overrides ReadOnly Property SendorReceive As _BLS_SENDObject_BaseClass.TransmitDirection = _BLS_SENDObject_BaseClass.TransmitDirection.Send
    'Classic approach using the Windows Forms PropertyGrid control
    ' Classic approach using UI editor to select class instance
    <ComponentModel.DisplayName("S3 Connection "), ComponentModel.Category("Connection"), ComponentModel.Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor)), ComponentModel.Description("Choose an AWS S3 connection"), Text.Json.Serialization.JsonIgnore>
    Public Property S3Conn As BLC_S3
        Set(value As BLC_S3)
            ' The parent bookkeeping runs while the field still holds the outgoing connection;
            ' assigning the field first would pass the new value as both arguments.
            UpdateMyChildsParents(value, _S3Conn)
            _S3Conn = value
        End Set
        Get
            Return _S3Conn
        End Get
    End Property
    ''' <summary>
    ''' Backing field shared by S3Conn and GenericConnection. ExecuteChild reads region, bucket and
    ''' credentials from it whenever a source is set, so a connection must be assigned before
    ''' running.
    ''' </summary>
    Private _S3Conn As BLC_S3
    ''' <summary>
    ''' Resolved at run time with ResolveVariablesAndPropertiesAsWell, so it may hold variable or
    ''' property references instead of a literal key.
    ''' </summary>
    <ComponentModel.DisplayName("S3 Key"), ComponentModel.Category("S3"), ComponentModel.Description("Key of the object within the S3 Bucket")> Public Property S3BucketKey As String
    <ComponentModel.DisplayName("Filepath"), ComponentModel.Category("Upload"), ComponentModel.Description("If no Base64 string DX Statement is specified, then this is the Local Path to the file to be sent to S3.")> Public Property SourcePath As String
    ''' <summary>
    ''' When this is neither Nothing nor empty, it wins and SourcePath is not read. Its resolved
    ''' text goes through Convert.FromBase64String, which throws FormatException on text that is not
    ''' valid Base64.
    ''' </summary>
    <ComponentModel.DisplayName("DX Statement for Base64 encoded string"), ComponentModel.Category("Upload"), ComponentModel.Description("A Base64 encoded string from a field variable or other DX Statement or Scriplets to send. (Do not paste Base64 string directly into this field). The FilePath setting will be ignored is this setting is used")> Public Property SourceBase64String As String
    ''' <summary>
    ''' These tags act as templates: ExecuteChild builds a new Tag for each one with a resolved key
    ''' and value, and leaves this list unchanged.
    ''' </summary>
    <ComponentModel.DisplayName("Tags to Send"), ComponentModel.Category("S3"), ComponentModel.Description("Tags to send to S3 Object")> Public Property S3Tags As New List(Of Amazon.S3.Model.Tag)

    ''' <summary>
    ''' The setter routes through S3Conn so UpdateMyChildsParents still runs. Passing a connection
    ''' that is not a BLC_S3 fails at the implicit conversion with InvalidCastException.
    ''' </summary>
    <Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore, ComponentModel.Browsable(False)> Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return S3Conn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            S3Conn = value
        End Set
    End Property

    ''' <summary>
    ''' The body is empty, so calling DeleteSendObject on an S3 step has no effect in this class.
    ''' </summary>
    Public Overrides Sub DeleteSendObject()
    End Sub

    ''' <summary>
    ''' Resolves tags first, then uses exactly one source: the Base64 text if it is non-empty,
    ''' otherwise SourcePath if it is non-empty, otherwise SendS3 is not called. Both calls resolve
    ''' region and bucket with DXStatementsOnly, and the key with variables and properties. Any path
    ''' that finishes returns True, and exceptions from DXCP, decoding or SendS3 propagate to the
    ''' caller.
    ''' </summary>
    Public Overrides Async Function ExecuteChild(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' Create a new list to store the tags to send
        Dim LocS3Tags As New List(Of Amazon.S3.Model.Tag)

        ' Loop through each tag in the S3Tags collection
        For Each LocTag In S3Tags
            ' Create a new tag object
            Dim LocAWSTag As New Amazon.S3.Model.Tag
            ' Add the key and value of the tag to the new tag object
            LocAWSTag.Key = DXCP(LocTag.Key, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing)
            ' Tag keys and values resolve variables and properties but not secure properties,
            ' unlike the credentials and sources. For example, two entries in S3Tags produce two
            ' resolved tags in LocS3Tags, in the same order.
            LocAWSTag.Value = DXCP(LocTag.Value, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing)
            ' Add the new tag object to the list of tags to send
            LocS3Tags.Add(LocAWSTag)
        Next

        ' Check if the source base64 string is not empty
        If SourceBase64String IsNot Nothing AndAlso SourceBase64String <> "" Then
            ' Send the file to S3 using the source base64 string
            AWS_S3_Communication.SendS3(MySendStep, DXCP(S3Conn.S3RegionName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), DXCP(S3Conn.S3Bucket, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), DXCP(S3BucketKey, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing), New Amazon.Runtime.BasicAWSCredentials(DXCP(S3Conn.SEC___S3AccessKeyID, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DXCP(S3Conn.Jelszo, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)), System.Convert.FromBase64String(DXCP(SourceBase64String, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)), LocS3Tags)
            ' Check if the source path is not empty
        ElseIf DXC.NZ(SourcePath, "") > "" Then
            ' Send the file to S3 using the source path
            AWS_S3_Communication.SendS3(MySendStep, DXCP(S3Conn.S3RegionName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), DXCP(S3Conn.S3Bucket, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), DXCP(S3BucketKey, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing), New Amazon.Runtime.BasicAWSCredentials(DXCP(S3Conn.SEC___S3AccessKeyID, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DXCP(S3Conn.Jelszo, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)), DXCP(SourcePath, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), LocS3Tags)
        End If
        ' Return true to indicate that the method executed successfully
        Return Await Task.FromResult(True)
    End Function

End Class

Partial Public Class BLS_Send_SFTPFile
    Inherits _BLS_SENDObject_BaseClass

    ''' <summary>
    ''' The objecttype property of the SFTP class returns this constant, which differs from the
    ''' other two classes' values.
    ''' </summary>
    Public Const ConstObjectType As String = "OLDDXSSendSftp"
    <ComponentModel.Browsable(False), Text.Json.Serialization.JsonIgnore, Xml.Serialization.XmlIgnore> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    ''' <summary>
    ''' Type is fixed at SendFileUsingSFTP. Type and Name carry no Browsable(False) here, so the
    ''' grid shows them, unlike in the other two classes.
    ''' </summary>
    Overrides ReadOnly Property Type As _BLS_SENDObject_BaseClass.SendTypes = _BLS_SENDObject_BaseClass.SendTypes.SendFileUsingSFTP
    Overrides Property Name As String = "Send file to SFTP"

    Overrides ReadOnly Property SendorReceive As _BLS_SENDObject_BaseClass.TransmitDirection = _BLS_SENDObject_BaseClass.TransmitDirection.Send

    'Classic approach using the Windows Forms PropertyGrid control
    <ComponentModel.DisplayName("SFTP Connection "), ComponentModel.Category("Connection"), ComponentModel.Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor)), Text.Json.Serialization.JsonIgnore, ComponentModel.Description("Choose an SFTP Connection")>
    Public Property SFTPConn As BLC_SFTP
        Set(value As BLC_SFTP)
            ' Same order as in the S3 setter: bookkeeping sees the outgoing connection before the
            ' field is overwritten.
            UpdateMyChildsParents(value, _SFTPConn)
            _SFTPConn = value
        End Set
        Get
            Return _SFTPConn
        End Get
    End Property
    Private _SFTPConn As BLC_SFTP
    ''' <summary>
    ''' Gives base-class code untyped access to SFTPConn, and the setter goes through SFTPConn so
    ''' parent bookkeeping is kept.
    ''' </summary>
    <Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore, ComponentModel.Browsable(False)> Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return SFTPConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            SFTPConn = value
        End Set
    End Property


    <ComponentModel.DisplayName("Source File Path"), ComponentModel.Category("File"), ComponentModel.Description("Local path of the file")> Public Property SourceFilePath As String
    <ComponentModel.DisplayName("Target File Path"), ComponentModel.Category("File"), ComponentModel.Description("SFTP Server path of the file")> Public Property TargetFilePath As String
    <ComponentModel.DisplayName("File Compression Method"), ComponentModel.Category("File"), ComponentModel.Description("Method of Compressing the file before sending over")> Public Property CompressionMethod As DXCompression.EnumCompressionType
    ''' <summary>
    ''' Kept as a plain string property beside the compression method in the File category.
    ''' </summary>
    <ComponentModel.DisplayName("File Compression Password"), ComponentModel.Category("File"), ComponentModel.Description("If the file is compressed, a password can be assigned to it to protect it")> Public Property CompressionPassword As String

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create instances, and the
    ''' initializers for Type and Name run as part of it.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides Sub DeleteSendObject()
    End Sub

    Public Overrides Async Function ExecuteChild(CT As Threading.CancellationToken) As Task(Of Boolean)
    End Function

End Class

Partial Public Class BLS_Send_WebAutomationSelenium
    Inherits _BLS_SENDObject_BaseClass
    Public Const ConstObjectType As String = "DXSSendWeb"
    <ComponentModel.Browsable(False), Text.Json.Serialization.JsonIgnore, Xml.Serialization.XmlIgnore> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    ''' <summary>
    ''' Both are hidden from the grid; Type stays fixed at WebAutomationSelenium while Name remains
    ''' assignable.
    ''' </summary>
    <ComponentModel.Browsable(False)> Overrides ReadOnly Property Type As _BLS_SENDObject_BaseClass.SendTypes = _BLS_SENDObject_BaseClass.SendTypes.WebAutomationSelenium
    <ComponentModel.Browsable(False)> Overrides Property Name As String = "Selenium Web Automation"

    Overrides ReadOnly Property SendorReceive As _BLS_SENDObject_BaseClass.TransmitDirection = _BLS_SENDObject_BaseClass.TransmitDirection.Send

    ' Classic approach using the Windows Forms PropertyGrid control
    ' Classic approach using UI editor to select class instance
    <ComponentModel.DisplayName("WEB Connection "), ComponentModel.Category("Connection"), ComponentModel.Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor)), ComponentModel.Description("Choose a WEB Connection. Each Web Connection can store multiple user ids and password as needed for the web sites"), Text.Json.Serialization.JsonIgnore>
    Public Property WEBConn As BLC_WEBAutomation
        Set(value As BLC_WEBAutomation)
            ' Same order as the other setters, so UpdateMyChildsParents receives both the incoming
            ' and the outgoing WEB connection.
            UpdateMyChildsParents(value, _WEBConn)
            _WEBConn = value
        End Set
        Get
            Return _WEBConn
        End Get
    End Property
    Private _WEBConn As BLC_WEBAutomation
    ''' <summary>
    ''' Typed alias for WEBConn that keeps base-class access and the parent bookkeeping on one path.
    ''' </summary>
    <Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore, ComponentModel.Browsable(False)> Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return WEBConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            WEBConn = value
        End Set
    End Property

    ''' <summary>
    ''' In the grid, the script is edited through DXLanguageWebScripting, which is registered as the
    ''' UI type editor.
    ''' </summary>
    <ComponentModel.DisplayName("WebScript"), ComponentModel.Category("WebAutomation"), ComponentModel.Editor(GetType(DXLanguageWebScripting), GetType(System.Drawing.Design.UITypeEditor)), ComponentModel.Description("If sending by WebAutomation, insert the script here")> Public Property WebScript As String

    ''' <summary>
    ''' A plain Boolean, so a new instance starts with False.
    ''' </summary>
    <ComponentModel.DisplayName("Browser Runs in Background"), ComponentModel.Category("WebAutomation"), ComponentModel.Description("Run Web Browser in the Background")> Public Property BackGround As Boolean

    Public Overrides Sub DeleteSendObject()
    End Sub

    Public Overrides Async Function ExecuteChild(CT As Threading.CancellationToken) As Task(Of Boolean)
        Return Await Task.FromResult(True)
    End Function

End Class
