' Defines a step that moves a file between a local path and SharePoint through a BLC_GRAPH
' connection, in the direction chosen by SendOrReceive. The connection lives in GraphConn, is
' exposed again as GenericConnection, and is re-linked after JSON loading from a stored key,
' because GraphConn itself is excluded from JSON. Execute refuses to send over a read-only
' connection, picks a compression password, and resolves the source and target paths according to
' direction. It then hands everything to BLT_GRAPH.SendFileAsync, whose result becomes the step's
' result.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization
Imports Microsoft.Data.SqlClient.DataClassification
Imports Renci.SshNet

''' <summary>
''' Classes that send files to SharePoint
''' </summary>
Public Class BLS_NewSend_GraphFile
    Inherits _BLS_NewSend_BaseClass


    Public Const ConstTypeName As String = "SendGraph"
    Public Const ConstObjectType As String = "DXSSendGraph"

    <Browsable(False), JsonIgnore, XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False), JsonIgnore> Public Overrides ReadOnly Property TypeGroup As String = "Send"
    <Browsable(False), JsonIgnore> Public Overrides ReadOnly Property TypeName As String = ConstTypeName
    <Browsable(False), JsonIgnore> Public Overrides ReadOnly Property Version As String = ""

    <XmlIgnore, JsonIgnore, Browsable(False)>
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.SharePoint


    <DisplayName("SharePoint Connection "), Category("Connection"), Description("Choose an SharePoint Connection"), Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(UITypeEditor)), JsonIgnore>
    Public Property GraphConn() As BLC_GRAPH
        Set(value As BLC_GRAPH)
            ' UpdateMyChildsParents receives the new connection and the still-current old one
            ' before the field is overwritten; assigning _GraphConn directly bypasses this call.
            UpdateMyChildsParents(value, _GraphConn)
            _GraphConn = value
        End Set
        Get
            Return _GraphConn
        End Get
    End Property
    Private _GraphConn As BLC_GRAPH

    <Browsable(False), XmlIgnore, JsonIgnore>
    Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return GraphConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ' Routed through the GraphConn setter so parent links are updated too; the base-typed
            ' value is converted to BLC_GRAPH on assignment.
            GraphConn = value 'back to the connection
        End Set
    End Property


    <DisplayName("Send to or Receive from SharePoint"), Category("File"), Description("Send File to SharePoint server or Receive the file from SharePoint server. " &
    "Depending on this settings, the Source File Path maybe Local (Send) or Remote (Receive)")>
    Public Property SendOrReceive As BLS_NewSend_SFTPFile.EnumSendReceive = BLS_NewSend_SFTPFile.EnumSendReceive.Send


    <DisplayName("Source File Path"), Category("File"), Description("Source Path of the file. If Sending, this is a local file, if receiving then this is the remote SharePoint path")>
    <Editor(GetType(V_UIFileDialog), GetType(UITypeEditor))>
    Public Property SourceFilePath As String

    <DisplayName("Target File Path"), Category("File"), Description("Target File path. If sending, this is the SharePoint path, if Receiving, this is a local path"), Editor(GetType(V_UIFileDialog), GetType(UITypeEditor))>
    Public Property TargetFilePath As String

    <DisplayName("DriveId"), Category("SendGraph"), Description("Name of the Drive on Sharepoint"), TypeConverter(GetType(V_PropertyGridCombo_Graph_DropDowns))>
    Public Property DriveId As String = "TextFile.txt"

    <DisplayName("You may Use SendConvertFile step instead! : File Encryption/Compression Method"), Category("File"), Description("Method of Encrypting and Compressing the file before sending over or decompressing after it is received")>
    Public Property CompressionMethod As DXCompression.EnumCompressionType

    <DisplayName("Obsolete, Use SendConvertFile step instead! File Compression Password/Public Key"), Category("File"), Description("If the file is compressed or PGP encrypted, a password (or a PUBLIC KEY) can be assigned to protect it. When Receiving the file, this is the decryption password ")>
    Public Property CompressionPassword As String

    Public Sub New()
        MyBase.New()
        ObjectName = "New SendGraph"
    End Sub

    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                MyBase.SerializationFollowUp(Scenario, SerializationType)
            Case BL_Project.SerializationType.Json
                ' The connection is looked up again by its stored key, linked with no previous
                ' connection to replace, and the key is then cleared so a repeated call does not
                ' redo the lookup.
                If _genericConnectionJsonKey IsNot Nothing Then
                    _GraphConn = FindMyDXobjectIfexists(_genericConnectionJsonKey)
                    UpdateMyChildsParents(_GraphConn, Nothing)
                    _genericConnectionJsonKey = Nothing
                End If
                MyBase.SerializationFollowUp(Scenario, SerializationType)
        End Select
    End Sub


    ''' <summary>
    ''' Returns False both for a refused send and whenever SendFileAsync reports failure.
    ''' </summary>
    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As CancellationToken) As Task(Of Boolean)
        Dim CompPassword As String
        ' Only sending is blocked on a read-only connection. Returning Nothing from a Task(Of
        ' Boolean) function yields False.
        If SendOrReceive = BLS_NewSend_SFTPFile.EnumSendReceive.Send AndAlso GraphConn.ReadOnlyConnection Then 'Target Connection
            DXstatus.Add(C_Message.Level.xError, "Readonly Connection is not allowed for Target", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If
        ' The enum is tested as a Boolean, so any value other than 0 counts as compressing. A
        ' password on the connection wins over the step's own CompressionPassword, which is
        ' resolved by DXCP including secure properties. For example, if the connection has a
        ' password, the step's password is never read.
        If CompressionMethod Then
            If GraphConn.CompressionPassword IsNot Nothing Then
                CompPassword = GraphConn.CompressionPassword
            Else
                CompPassword = DXCP(CompressionPassword, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing)
            End If
        Else
            CompPassword = Nothing
        End If

        ' On Receive the source is a remote path resolved by DXCP for DX statements only;
        ' otherwise it is local and goes through FinalFilePath. The target is resolved by DXCP
        ' when SendOrReceive has the value 0 and through FinalFilePath otherwise.
        Dim success = Await BLT_GRAPH.SendFileAsync(Me, GraphConn, SendOrReceive, CompressionMethod,
            CompPassword, DriveId,
                If(SendOrReceive = BLS_NewSend_SFTPFile.EnumSendReceive.Receive, DXCP(SourceFilePath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing),
                BLC_Folder.FinalFilePath(SourceFilePath)), If(SendOrReceive = 0, DXCP(TargetFilePath, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing),
                BLC_Folder.FinalFilePath(TargetFilePath)))

        Return success

    End Function


End Class
