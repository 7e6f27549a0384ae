' Defines a connection-less send step that rewrites one local file into another in two passes
' through CommonConvertFile.ConvertFile. The first pass decompresses or decrypts the source with
' the source method and password. The second pass compresses or encrypts that result with the
' target method and password into the target path. Both paths go through BLC_Folder.FinalFilePath
' before use, and each file produced is registered on the status cleanup list. Outcome is reported
' as DXstatus messages and as the Boolean result of Execute, which turns any exception into False.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' This step simply takes the input file/data and converts and/or re-encrypts it to the output
''' </summary>
Public Class BLS_NewSend_ConvertFile
    Inherits _BLS_NewSend_BaseClass

    ''' <summary>
    ''' Returned by TypeName, while ConstObjectType below is returned by objecttype, so both
    ''' identifying strings come from these two constants.
    ''' </summary>
    Public Const ConstTypeName As String = "SendConvertFile"
    Public Const ConstObjectType As String = "DXSConvertFile"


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
    Public Overrides ReadOnly Property IconName As Image = My.Resources.SDResources.File_Transform

    ''' <summary>
    ''' Always returns Nothing and the setter discards whatever it is given, because this step only
    ''' reads and writes files through local paths.
    ''' </summary>
    Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass
        Get
            Return Nothing
        End Get
        Set(value As _BLC_Connection_BaseClass)
            'No Connection
        End Set
    End Property

    Public Enum EnumSourceType
        File = 1
        Data = 2

    End Enum


    <DisplayName("SourceType"), Category("Source"), Description("The source is a file or data?")>
    Public Property SourceType As EnumSourceType = EnumSourceType.File

    <DisplayName("Base64 Source Data"), Description("Source data string"), Category("Source")>
    Public Property SourceData As String

    <DisplayName("Source File Name"), Category("Source"), Description("Source file Name"), Editor(GetType(V_UIFileDialog), GetType(UITypeEditor))>
    Public Property SourceFilePath As String

    ''' <summary>
    ''' None is 1, not 0, so a variable of this enum left at its language default of 0 matches no
    ''' member; the encoding properties below therefore set None explicitly.
    ''' </summary>
    Public Enum EnumEncodingType
        None = 1
        Base64 = 10

    End Enum

    <DisplayName("Source Encoding"), Category("Source Format"), Description("The encoding of the Source Data or File")>
    Public Property SourceEncoding As EnumEncodingType = EnumEncodingType.None

    <DisplayName("Source Encryption/Compression"), Category("Source Format"), Description("How was the Source Encrypted and/or Compressed?")>
    Public Property SourceCompressionMethod As DXCompression.EnumCompressionType = DXCompression.EnumCompressionType.None

    <DisplayName("Source Compression Password or Key"), Category("Source Format"), Description("If the file or Data is compressed or encrypted, this is the decryption password or private key ")>
    Public Property SourceCompressionPassword As String

    <DisplayName("Target File Name"), Category("Target"), Editor(GetType(V_UIFileDialog), GetType(UITypeEditor)), Description("Target File Name.")>
    Public Property TargetFilePath As String

    <DisplayName("Target File Encryption/Compression Method"), Category("Target Format"), Description("Method of Encrypting and Compressing the file before sending over or decompressing after it is received")>
    Public Property TargetCompressionMethod As DXCompression.EnumCompressionType = DXCompression.EnumCompressionType.None

    <DisplayName("File Compression Password/Public Key"), Category("Target Format"), Description("If the file is compressed or PGP encrypted, a password (or a PUBLIC KEY) can be assigned to protect it. When Receiving the file, this is the decryption password ")>
    Public Property TargetCompressionPassword As String

    <DisplayName("Target File Encoding"), Category("Target Format"), Description("The encoding of the Target File")>
    Public Property TargetEncoding As EnumEncodingType = EnumEncodingType.None

    Public Sub New()
        MyBase.New()
        ObjectName = "New SendConvertFile"
    End Sub


    ''' <summary>
    ''' Neither serialization type triggers any work here, since there is no connection to re-link
    ''' after loading.
    ''' </summary>
    Public Overrides Sub SerializationFollowUp(Scenario As BL_Project.EnumScenario, SerializationType As BL_Project.SerializationType)
        Select Case SerializationType
            Case BL_Project.SerializationType.XML
                'DO NOTHING
            Case BL_Project.SerializationType.Json
        End Select
    End Sub


    ''' <summary>
    ''' Returns True only when neither pass throws and the second pass yields a non-Nothing path.
    ''' </summary>
    Protected Overrides Async Function Execute(SubStepMode As _BLS_StepType_Interface.EnumSubStep, CT As CancellationToken) As Task(Of Boolean)
        Dim ConvertedFilePath As String = Nothing
        Dim DestinationFilePath As String

        ' The first pass uses the Decompress direction with the source settings. When
        ' TargetCompressionMethod has the value 0, that pass writes straight to the final target
        ' path. Otherwise it is given Nothing as its output path, and its returned path feeds the
        ' second pass.
        Try

            'CONVERSION
            ConvertedFilePath = CommonConvertFile.ConvertFile(Me, CommonConvertFile.Compressiondirection.Decompress, SourceCompressionMethod, BLC_Folder.FinalFilePath(SourceFilePath), SourceCompressionPassword, If(TargetCompressionMethod = 0, BLC_Folder.FinalFilePath(TargetFilePath), Nothing))
            ' The first result is registered before it is checked for Nothing, under the same
            ' cleanup type and label used for the second result.
            DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.ImportedFromExternalSystem, "SFTP Received File", ConvertedFilePath) 'non keep intermediate files
            DXstatus.Add(C_Message.Level.xInformation, "File copy/decompression succeeded", C_Message.InteractionLevel.TechnicalSilent)

            ' The second pass reads whatever path the first pass returned, applies the target
            ' method and password in the Compress direction, and always writes toward the final
            ' target path.
            DestinationFilePath = CommonConvertFile.ConvertFile(Me, CommonConvertFile.Compressiondirection.Compress, TargetCompressionMethod, ConvertedFilePath, TargetCompressionPassword, BLC_Folder.FinalFilePath(TargetFilePath))
            DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.ImportedFromExternalSystem, "SFTP Received File", DestinationFilePath) 'non keep intermediate files
            ' Only the second pass's result is tested; a Nothing result logs an error and fails
            ' the step without throwing.
            If DestinationFilePath Is Nothing Then
                DXstatus.Add(C_Message.Level.xError, "File copy/decompression failed", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Else
                DXstatus.Add(C_Message.Level.xInformation, "File copy/decompression succeeded", C_Message.InteractionLevel.TechnicalSilent)
            End If
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Convert Step failed " & ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
        Return True
    End Function


End Class
