' Defines a workflow step that moves one file between the local machine and an SFTP server, in
' whichever direction SendOrReceive selects. The step holds a BLC_SFTP connection that is also
' exposed through the base class's generic connection property, and it rebinds that connection
' after JSON loading. Execute checks the connection, picks the compression password and resolves
' both paths. It then hands everything to SFTPCommunication.SendSFTP and returns that call's
' result.
Imports System.ComponentModel

Public Class BLS_NewSend_SFTPFile
    Inherits _BLS_NewSend_BaseClass
    Public Const ConstTypeName = "SendSFTP"
    Public Const ConstObjectType = "DXSSendSftp"
    ''' <summary>
    ''' Returns a fixed constant and is hidden from the grid and from both serializers, so it cannot
    ''' be edited or persisted.
    ''' </summary>
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore, System.Xml.Serialization.XmlIgnore> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property
#Region "Name and Group"
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property TypeGroup As String
        Get
            Return _TypeGroup
        End Get
    End Property
    Private _TypeGroup As String = "Send"
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property TypeName As String
        Get
            Return _typename
        End Get
    End Property
    Private _typename As String = ConstTypeName
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property Version As String
        Get
            Return _version
        End Get
    End Property
    Private _version As String = ""
    <Browsable(False), System.Xml.Serialization.XmlIgnore, System.Text.Json.Serialization.JsonIgnore> Public Overrides ReadOnly Property IconName() As Drawing.Image
        Get
            Return _image
        End Get
    End Property
    Private _image As Drawing.Image = My.Resources.SDResources.SFTP_Directory
#End Region
#Region "SFTP Connection"
    <DisplayName("SFTP Connection "), Category("Connection"), Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor)), System.Text.Json.Serialization.JsonIgnore, Description("Choose an SFTP Connection")>
    Public Property SFTPConn As BLC_SFTP
        Set(value As BLC_SFTP)
            ' Runs before the field is overwritten, so UpdateMyChildsParents receives both the new
            ' connection and the one being replaced.
            UpdateMyChildsParents(value, _SFTPConn)
            _SFTPConn = value
        End Set
        Get
            Return _SFTPConn
        End Get
    End Property
    Private _SFTPConn As BLC_SFTP
    ''' <summary>
    ''' Exposes the SFTP connection under the base type. The setter goes through SFTPConn, so parent
    ''' bookkeeping still runs. The value is implicitly narrowed to BLC_SFTP, so assigning any other
    ''' connection type throws at runtime.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore, System.Text.Json.Serialization.JsonIgnore, Browsable(False)> Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return SFTPConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            SFTPConn = value
        End Set
    End Property
#End Region
#Region "Send mode"
    Public Enum EnumSendReceive
        Send = 0
        Receive = 1
    End Enum

    ''' <summary>
    ''' Decides which path is local. In Send mode the source is local and the target remote; in
    ''' Receive mode it is the reverse. Execute resolves each path according to this setting.
    ''' </summary>
    <DisplayName("Send to or Receive from SFTP server"), Category("File"), Description("Send File to SFTP server or Receive the file from SFTP server. Depending on this settings, the Source File Path maybe Local (Send) or Remote (Receive)")>
    Public Property SendOrReceive As EnumSendReceive = EnumSendReceive.Send
#End Region
    <DisplayName("Source File Path"), Category("File"), Description("Source Path of the file. If Sending, this is a local file, if receiving then this is the remote SFTP path"), Editor(GetType(V_UIFileDialog), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SourceFilePath As String
    <DisplayName("Target File Path"), Category("File"), Editor(GetType(V_UIFileDialog), GetType(System.Drawing.Design.UITypeEditor)), Description("Target File path. If sending, this is the SFTP path, if Receiving, this is a local path")>
    Public Property TargetFilePath As String
    <DisplayName("File Compression Method"), Category("Compression"), Description("Method of Encrypting and Compressing the file before sending over or decompressing after it is received")>
    Public Property CompressionMethod As DXCompression.EnumCompressionType
    <DisplayName("File Compression Password/Public Key"), Category("Compression"), Description("If the file is compressed or PGP encrypted, a password (or a PUBLIC KEY) can be assigned to protect it. When Receiving the file, this is the decryption password ")>
    Public Property CompressionPassword As String
    Public Enum PostFileProcessingMode
        None = 0
        Rename = 1
        RenameAndArchive = 2
    End Enum
    <DisplayName("Action after file transfer"), Category("Action"), Description("Action to be taken on the file after successful transfer: Rename will rename the Source file by appending a time stamp. RenameAndArchive will rename the file by appending a time stamp only and it will also  move it to the 'Archived' folder if it exists (it will automatically create the folder if it does not exist).")>
    Public Property PostFileProcessing As PostFileProcessingMode = PostFileProcessingMode.None
    Public Sub New()
        ObjectName = "New SendSFTP"
    End Sub
    ''' <summary>
    ''' XML loading needs only the base follow-up. Any serialization type other than XML or Json
    ''' does nothing here, not even the base call.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(ByVal Scenario As BL_Project.EnumScenario, ByVal SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                MyBase.SerializationFollowUp(Scenario, SerializationType)
            Case BL_Project.SerializationType.Json
                ' The JSON key stands in for the connection, which is ignored by the JSON
                ' serializer. It is looked up here and written to the field directly, bypassing
                ' the setter, so Nothing is passed as the previous connection. The key is cleared
                ' so a second call does not resolve it again.
                If _genericConnectionJsonKey IsNot Nothing Then
                    _SFTPConn = FindMyDXobjectIfexists(_genericConnectionJsonKey)
                    UpdateMyChildsParents(_SFTPConn, Nothing)
                    _genericConnectionJsonKey = Nothing
                End If
                MyBase.SerializationFollowUp(Scenario, SerializationType)
        End Select
    End Sub
    Protected Overrides Async Function Execute(ByVal SubStepMode As _BLS_StepType_Interface.EnumSubStep, ByVal CT As System.Threading.CancellationToken) As Task(Of Boolean)
        Dim FinalPassword As String = Nothing

        ' Only sending writes to the server, so a read-only connection blocks Send but still
        ' allows Receive.
        If SendOrReceive = EnumSendReceive.Send Then
            If SFTPConn.ReadOnlyConnection = True Then
                DXstatus.Add(C_Message.Level.xError, "Readonly Connection is not allowed for Target", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
        End If

        ' The step's own password wins when it is not empty. For example, if CompressionPassword
        ' is empty and the connection holds one, the connection's password is used as is. If the
        ' step has a value, it is resolved at full depth including secure properties. With no
        ' compression, Nothing is passed.
        If CompressionMethod <> DXCompression.EnumCompressionType.None Then
            If DXC.NZ(CompressionPassword, "") = "" AndAlso SFTPConn.CompressionPassword IsNot Nothing Then
                FinalPassword = SFTPConn.CompressionPassword
            ElseIf CompressionPassword IsNot Nothing Then
                FinalPassword = DXCP(CompressionPassword, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)    '--- we need the real password to compress or decompress
            End If
        Else
            FinalPassword = Nothing
        End If


        ' The remote path is resolved through DXCP using DXStatementsOnly, while the local path
        ' goes through BLC_Folder.FinalFilePath. With Receive, SourceFilePath is the remote one
        ' and TargetFilePath the local one; Send swaps them. The cancellation token is passed
        ' through unchanged.
        Return Await SFTPCommunication.SendSFTP(Me, SFTPConn, SendOrReceive, CompressionMethod, FinalPassword, If(SendOrReceive = EnumSendReceive.Receive, DXCP(SourceFilePath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), BLC_Folder.FinalFilePath(SourceFilePath)), If(SendOrReceive = EnumSendReceive.Send, DXCP(TargetFilePath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), BLC_Folder.FinalFilePath(TargetFilePath)), CT)

    End Function

End Class
