Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports Org.BouncyCastle.Bcpg
Imports Org.BouncyCastle.Bcpg.OpenPgp
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security

''' <summary>
''' The compress / PGP-encode step, the SharePoint send step and its drive list, the AI step and the
''' assistant call, each run in a script the way the script window holds it: a project with its cloud
''' process (signed in against the cloud stand-in), the step added to the project's registry.
''' </summary>
Public Class ConversionAITests

    ''' <summary>
    ''' Organisation key read through SSObjectKey.GetObjectKey both when NewScript creates the cloud
    ''' process and when the AI test calls the assistant, so every test works under the same
    ''' organisation.
    ''' </summary>
    Private Const OrgKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"

    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so this constructor runs before
    ''' every test: each test signs in again and starts with background execution switched on.
    ''' </summary>
    Public Sub New()
        ' A failed sign-in fails the test here, before any script or step is built.
        Assert.True(SignInToCloud())
        ' A run without a window: messages that would ask the user (MessageBox) are only logged.
        DX.InitialGlobalExecutionParameters.Background = True
    End Sub

    ''' <summary>
    ''' A new script with its process, as CScriptWorker.GetScriptFromExecutionParametersAsync makes one for a
    ''' customer; the process is saved to the cloud first, as the script's own status updates need it there.
    ''' </summary>
    Private Shared Function NewScript() As BL_Project
        ' The async setup runs on a pool thread and the caller blocks on it. The awaits inside
        ' resume on pool threads, not on the calling context that GetResult is holding.
        Return Task.Run(Async Function()
                            Dim Org = SSObjectKey.GetObjectKey(OrgKey)
                            ' The same organisation key is given as both arguments. The returned
                            ' process key is saved and then handed to the script status below.
                            Dim ProcessKey = Await SDCustomerProcess.CreateProcess(Org, Org)
                            ' Saved before the status is created, because the status is bound to
                            ' this process key two lines further on.
                            Await ProcessKey.Save(True)
                            Dim Script = New BL_Project
                            ' The status needs MyOwner pointing back at the project before the
                            ' project registers itself and before the status is bound to the
                            ' process.
                            Script.DXstatus = New C_DXSTATUS_Project()
                            Script.DXstatus.MyOwner = Script
                            ' The project registers itself with MatchObject, while every step and
                            ' connection in these tests is registered with NewObject.
                            Script.AddToRegistry(Script, BL_Project.EnumScenario.MatchObject)
                            Await Script.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(ProcessKey)
                            Return Script
                        End Function).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Runs every sub-step of the step under its lock with no cancellation, blocking until done. It
    ''' returns the step's own success flag, so tests assert True or False and then read the step's
    ''' messages.
    ''' </summary>
    Private Shared Function Run(DXStep As _BLS_StepType_BaseClass) As Boolean
        Return Task.Run(Function() DXStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None)).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Each message becomes "Severity MessageText TechnicalDetail" on its own line. For example, an
    ''' xError message with text "Unable to Send or Receive Sharepoint file" and detail
    ''' "ClientSecretCredential authentication failed" yields the single line the SharePoint test
    ''' looks for.
    ''' </summary>
    Private Shared Function Messages(DXO As _BL_GENERICITem_BaseClass) As String
        Return String.Join(vbLf, DXO.DXstatus.MyMessages.Select(Function(m) $"{m.Severity} {m.MessageText} {m.TechnicalDetail}"))
    End Function

    ''' <summary>
    ''' File.WriteAllText replaces any existing file, and the full path is returned so it can be set
    ''' straight onto a step.
    ''' </summary>
    Private Shared Function NewFile(Folder As String, Name As String, Content As String) As String
        Dim FilePath = Path.Combine(Folder, Name)
        File.WriteAllText(FilePath, Content)
        Return FilePath
    End Function

#Region "Compress or Encode File"

    <Fact>
    Public Sub ConvertStep_PgpEncryptsToThePublicKey_AndThePrivateKeyReadsItBack()
        Dim Script = NewScript()
        Dim Folder = NewTempFolder()
        Dim Source = NewFile(Folder, "salaries.csv", "id;amount" & vbLf & "1;100" & vbLf)

        ' A 2048-bit RSA key with public exponent 65537 and prime certainty 12; only the test
        ' holds the private half.
        Dim Generator = GeneratorUtilities.GetKeyPairGenerator("RSA")
        Generator.Init(New RsaKeyGenerationParameters(BigInteger.ValueOf(&H10001), New SecureRandom(), 2048, 12))
        Dim KeyPair = New PgpKeyPair(PublicKeyAlgorithmTag.RsaGeneral, Generator.GenerateKeyPair(), Date.UtcNow)
        ' The secret key in the ring is protected with AES-256 and a throwaway passphrase; only
        ' the public ring is exported and given to the step.
        Dim Rings = New PgpKeyRingGenerator(PgpSignature.PositiveCertification, KeyPair, "receiver@example.com", SymmetricKeyAlgorithmTag.Aes256, "x".ToCharArray, True, Nothing, Nothing, New SecureRandom())
        Dim PublicKeyText As String
        Using Buffer As New MemoryStream
            ' The armored stream must be closed before Buffer is read, so that its closing armor
            ' lines are flushed into the buffer. That is why ToArray comes after the inner Using.
            Using Armor As New ArmoredOutputStream(Buffer)
                Rings.GeneratePublicKeyRing().Encode(Armor)
            End Using
            PublicKeyText = Text.Encoding.ASCII.GetString(Buffer.ToArray)
        End Using

        ' For the PGP method the armored public key text goes in TargetCompressionPassword; no
        ' password is involved.
        Dim ConvertStep = New BLS_NewSend_ConvertFile With {
            .SourceFilePath = Source,
            .TargetFilePath = Path.Combine(Folder, "salaries.csv.pgp"),
            .TargetCompressionMethod = DXCompression.EnumCompressionType.PGP_AES256_Zip,
            .TargetCompressionPassword = PublicKeyText}
        Script.AddToRegistry(ConvertStep, BL_Project.EnumScenario.NewObject)

        ' Messages is passed as the failure text, so a failing run shows everything the step
        ' logged.
        Assert.True(Run(ConvertStep), Messages(ConvertStep))
        Assert.Contains("File copy/decompression succeeded", Messages(ConvertStep))

        ' GetDecoderStream accepts armored or binary input. The file is then unpacked layer by
        ' layer: encrypted data list, public-key packet, Zip-compressed data and literal data.
        Using Encrypted = PgpUtilities.GetDecoderStream(File.OpenRead(ConvertStep.TargetFilePath))
            Dim EncryptedList = CType(New PgpObjectFactory(Encrypted).NextPgpObject(), PgpEncryptedDataList)
            Dim Data = CType(EncryptedList(0), PgpPublicKeyEncryptedData)
            ' The session key was encrypted to the generated key, proved by the matching key id.
            Assert.Equal(KeyPair.KeyId, Data.KeyId)
            Dim Compressed = CType(New PgpObjectFactory(Data.GetDataStream(KeyPair.PrivateKey)).NextPgpObject(), PgpCompressedData)
            Assert.Equal(CompressionAlgorithmTag.Zip, Compressed.Algorithm)
            Dim Literal = CType(New PgpObjectFactory(Compressed.GetDataStream()).NextPgpObject(), PgpLiteralData)
            ' The literal packet carries the source's bare file name, without its folder.
            Assert.Equal("salaries.csv", Literal.FileName)
            Using Reader As New StreamReader(Literal.GetInputStream())
                Assert.Equal(File.ReadAllText(Source), Reader.ReadToEnd())
            End Using
            ' Checked after the literal has been read to its end, because the integrity check
            ' covers the whole decrypted stream.
            Assert.True(Data.IsIntegrityProtected AndAlso Data.Verify())
        End Using
    End Sub

    <Fact>
    Public Sub ConvertStep_ZipsWithAnAesPassword_AndASecondStepUnzipsIt()
        Dim Script = NewScript()
        Dim Folder = NewTempFolder()
        Dim Source = NewFile(Folder, "report.txt", "payroll report" & vbLf)

        Dim Compress = New BLS_NewSend_ConvertFile With {
            .SourceFilePath = Source,
            .TargetFilePath = Path.Combine(Folder, "report.zip"),
            .TargetCompressionMethod = DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword,
            .TargetCompressionPassword = "Zip-Passw0rd"}
        Script.AddToRegistry(Compress, BL_Project.EnumScenario.NewObject)
        Assert.True(Run(Compress), Messages(Compress))

        Using Zip As New ZipFile(Compress.TargetFilePath)
            Dim Entry = Zip.GetEntry("report.txt")
            ' The entry is encrypted with a 256-bit AES key, not legacy Zip encryption.
            Assert.True(Entry.IsCrypted)
            Assert.Equal(256, Entry.AESKeySize)
        End Using

        ' A second step reads the archive by giving the source method and password. The target is
        ' a folder into which entries are extracted under their own names, as the final assertion
        ' reads back.
        Dim Decompress = New BLS_NewSend_ConvertFile With {
            .SourceFilePath = Compress.TargetFilePath,
            .SourceCompressionMethod = DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword,
            .SourceCompressionPassword = "Zip-Passw0rd",
            .TargetFilePath = Path.Combine(Folder, "unzipped")}
        Script.AddToRegistry(Decompress, BL_Project.EnumScenario.NewObject)
        Assert.True(Run(Decompress), Messages(Decompress))

        Assert.Equal(File.ReadAllText(Source), File.ReadAllText(Path.Combine(Folder, "unzipped", "report.txt")))
    End Sub

    <Fact>
    Public Sub ConvertStep_ZipsAFolderGivenWithATrailingSeparator_NextToTheFolder()
        Dim Script = NewScript()
        Dim Data = Path.Combine(NewTempFolder(), "data")
        Directory.CreateDirectory(Data)
        NewFile(Data, "a.txt", "a")
        ' No TargetFilePath is given and the source ends with a separator. The archive still lands
        ' beside the folder as "data.zip", so the trailing separator is ignored when the name is
        ' derived.
        Dim Compress = New BLS_NewSend_ConvertFile With {
            .SourceFilePath = Data & Path.DirectorySeparatorChar,
            .TargetCompressionMethod = DXCompression.EnumCompressionType.ZipCompression}
        Script.AddToRegistry(Compress, BL_Project.EnumScenario.NewObject)
        Assert.True(Run(Compress), Messages(Compress))

        Using Zip As New ZipFile(Data & ".zip")
            Assert.NotNull(Zip.GetEntry("a.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertStep_ReportsTheFailure_WhenTheKeyIsNoPublicKey()
        Dim Script = NewScript()
        Dim Folder = NewTempFolder()
        ' The PGP method is given text that cannot be parsed as a public key.
        Dim ConvertStep = New BLS_NewSend_ConvertFile With {
            .SourceFilePath = NewFile(Folder, "a.csv", "1;2"),
            .TargetFilePath = Path.Combine(Folder, "a.csv.pgp"),
            .TargetCompressionMethod = DXCompression.EnumCompressionType.PGP_AES256_Zip,
            .TargetCompressionPassword = "not a key"}
        Script.AddToRegistry(ConvertStep, BL_Project.EnumScenario.NewObject)

        Assert.False(Run(ConvertStep))

        Assert.Contains("xError File copy/decompression failed", Messages(ConvertStep))
        ' The encryption error is logged on the ScriptWorker's status, not on the step, so the two
        ' assertions read different message lists.
        Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages.ToArray, Function(m) m.MessageText = "Unable to encrypt")
    End Sub

#End Region

#Region "SharePoint"

    ''' <summary>
    ''' No SharePoint service can be reached from here: the credential's token request to the sign-in host
    ''' fails (name resolution, with the client library's own retries), and the step reports it its way.
    ''' </summary>
    Private Shared Function NewGraphConnection(Script As BL_Project) As BLC_GRAPH
        ' Registered before its properties are set, so the connection already belongs to the
        ' script when its parameters are filled.
        Dim Conn = New BLC_GRAPH
        Script.AddToRegistry(Conn, BL_Project.EnumScenario.NewObject)
        Conn.SharepointServerURL = "example.sharepoint.com:/sites/hr"
        Conn.TenantId = "00000000-0000-0000-0000-00000000000a"
        Conn.ClientId = "00000000-0000-0000-0000-00000000000b"
        ' First throws if the connection has no ClientSecret parameter. The secret is stored
        ' already encrypted through BL_DXSecurityAES.EncryptPassword.
        Conn.UserParameterList.First(Function(p) p.Name = "ClientSecret").Value = BL_DXSecurityAES.EncryptPassword("client-secret", "DX")
        Return Conn
    End Function

    <Fact>
    Public Sub GraphSendStep_RefusesAReadOnlyConnection_AndReportsTheFailedTransfer()
        Dim Script = NewScript()
        Dim Conn = NewGraphConnection(Script)
        Dim SendStep = New BLS_NewSend_GraphFile With {
            .SourceFilePath = NewFile(NewTempFolder(), "upload.csv", "1;2"),
            .TargetFilePath = "Reports/upload.csv",
            .DriveId = "Documents::b!drive"}
        Script.AddToRegistry(SendStep, BL_Project.EnumScenario.NewObject)
        SendStep.GraphConn = Conn

        ' The connection starts read-only, so the step refuses to use it as a target before any
        ' transfer is tried, as the DoesNotContain check confirms.
        Assert.False(Run(SendStep))
        Assert.Contains("xError Readonly Connection is not allowed for Target", Messages(SendStep))
        Assert.DoesNotContain("Unable to Send or Receive Sharepoint file", Messages(SendStep))

        ' With read-only cleared the step gets as far as authenticating, and it fails on the
        ' credential's token request.
        Conn.ReadOnlyConnection = False
        Assert.False(Run(SendStep))
        Assert.Contains("xError Unable to Send or Receive Sharepoint file ClientSecretCredential authentication failed", Messages(SendStep))
    End Sub

    <Fact>
    Public Sub GraphDriveList_ReportsOnTheConnection_AndOffersNoDrives()
        Dim Script = NewScript()
        Dim Conn = NewGraphConnection(Script)

        ' The drive list loads asynchronously. It is blocked on from a pool thread, and its error
        ' is logged on the connection rather than on a step.
        Task.Run(Function() V_PropertyGridCombo_Graph_DropDowns.InitializeValuesAsync(Conn)).GetAwaiter.GetResult()

        Assert.Contains("xError Unable to connect to SharePoint ClientSecretCredential authentication failed", Messages(Conn))
        ' After the failed load, a freshly made dropdown given no context offers an empty list.
        Assert.Empty(New V_PropertyGridCombo_Graph_DropDowns().GetStandardValues(Nothing))
    End Sub

#End Region

#Region "AI"

    <Fact>
    Public Sub AIStep_RunsWithoutCondition_AndIsSkippedWhenItsConditionCannotBeEvaluated()
        Dim Script = NewScript()
        Dim AIStep = New BLS_AI
        Script.AddToRegistry(AIStep, BL_Project.EnumScenario.NewObject)

        ' A step with no Condition runs and reports success.
        Assert.True(Run(AIStep), Messages(AIStep))

        ' The condition goes to the script's internal SQL Server database, which does not run here.
        AIStep.Condition = "1 = 1"
        ' Once a condition is set it must be evaluated through the internal database, and that
        ' failure makes the step return False.
        Assert.False(Run(AIStep))
        Assert.Contains("xError Could not interpret Condition", Messages(AIStep))
    End Sub

    <Fact>
    Public Sub CallAI_SendsThePromptWithItsTokens_ThroughTheCloudApi_AndReadsTheAnswer()
        ' CallAI reads prompt files from this folder under the application's base directory, so
        ' the test writes its own prompts there before calling.
        Dim Prompts = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DX_BL\SmartData Local (DX)\Steps\AI\Prompts")
        Directory.CreateDirectory(Prompts)
        ' The system prompt carries a ##SCHEMA## placeholder, which is filled from the requested
        ' response type.
        File.WriteAllText(Path.Combine(Prompts, "SmartDataSystemPrompt.txt"), "Reply only with JSON of this shape: ##SCHEMA##")
        File.WriteAllText(Path.Combine(Prompts, "TestGreeting.txt"), "Greet ##name## from ##Team##.")
        Dim Org = SSObjectKey.GetObjectKey(OrgKey)
        ' The token keys differ in case from the placeholders in the prompt. The expected answer
        ' shows that both placeholders are still replaced, so matching ignores case.
        Dim Tokens As New Dictionary(Of String, String) From {{"Name", "Ada"}, {"team", "Payroll"}}

        Dim Reply = Task.Run(Function() AIAutomation.CallAI(Of AIAutomation.AIResponseObjectSimpleMessage)(Org, "TestGreeting", Tokens)).GetAwaiter.GetResult()
        Assert.NotNull(Reply)
        ' EndsWith is used because the answer puts some text and a colon before the resolved
        ' prompt.
        Assert.EndsWith(": Greet Ada from Payroll.", Reply.Answer)

        ' An unknown prompt name makes CallAI return Nothing instead of throwing. The failure,
        ' naming the missing file, is logged on the ScriptWorker's status.
        Dim Missing = Task.Run(Function() AIAutomation.CallAI(Of AIAutomation.AIResponseObjectSimpleMessage)(Org, "NoSuchPrompt", Tokens)).GetAwaiter.GetResult()
        Assert.Null(Missing)
        Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages.ToArray, Function(m) m.MessageText = "Error calling AI API" AndAlso m.TechnicalDetail.Contains("NoSuchPrompt.txt"))
    End Sub

#End Region

End Class
