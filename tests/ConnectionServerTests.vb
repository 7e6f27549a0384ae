Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The connections whose servers run on this machine, each against the server .ci/servers.sh starts on
''' 127.0.0.1 (SFTP, MariaDB through unixODBC, moto for S3 and DynamoDB, a web page for Chromium, exim for
''' SMTP). CI runs that script first; a test whose server does not answer fails and says so.
''' </summary>
Public Class ConnectionServerTests

    ''' <summary>
    ''' Root of the files the server script leaves behind: the SFTP key files and the mail store.
    ''' The CI_SERVERS_DIR environment variable overrides the default path. It is read once, when
    ''' the class is first used.
    ''' </summary>
    Private Shared ReadOnly ServersDir As String = If(Environment.GetEnvironmentVariable("CI_SERVERS_DIR"), "/tmp/ci-servers")
    ''' <summary>
    ''' Login and folder of the SFTP test account. ServerFolder logs in with this password directly,
    ''' and the tests hand the same password to the connection as its EncryptedPassword value.
    ''' </summary>
    Private Const SftpPort As Integer = 2222
    Private Const SftpUser As String = "sftpuser"
    Private Const SftpPassword As String = "SftpPass-1"
    Private Const SftpFolder As String = "/home/sftpuser/test"
    ''' <summary>
    ''' NewScript and UseCloudConnection create their cloud objects in this partition. The
    ''' scheduled-process key in NewScript is this prefix plus a fixed suffix, so both kinds of
    ''' object share one partition.
    ''' </summary>
    Private Const CloudPartition As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"

    ''' <summary>
    ''' Fails the current test with a readable message when nothing accepts a TCP connection on the
    ''' given local port. Opening and disposing a TcpClient is the whole check; nothing is sent.
    ''' Only a SocketException is turned into that message; any other exception propagates as it is.
    ''' </summary>
    Private Shared Sub RequireServer(Port As Integer, Name As String)
        Try
            Using C As New TcpClient("127.0.0.1", Port)
            End Using
        Catch ex As SocketException
            Assert.Fail($"{Name} does not answer on 127.0.0.1:{Port}. Start the local servers first: sudo bash .ci/servers.sh")
        End Try
    End Sub

    ''' <summary>
    ''' A script holding the given objects, registered as the script window registers new ones, with a process made
    ''' the way a script is opened for a run: SDCustomerProcess.CreateProcess for the seed's scheduled process, saved,
    ''' then NewDXScriptStatusAsync (its internal database can't be created here; that is logged and the run goes on).
    ''' </summary>
    Private Shared Async Function NewScript(ParamArray Items() As _BL_GENERICITem_BaseClass) As Task(Of BL_Project)
        ' Asserted first, so a failed sign-in shows up as its own message rather than as a failed
        ' save further down.
        Assert.True(SignInToCloud(), "sign-in to the cloud stand-in failed")
        Dim Script As New BL_Project
        ' The status object is pointed back at its script before any item is registered or any
        ' process is created.
        Script.DXstatus.MyOwner = Script
        ' Items are registered in argument order. The tests pass a connection before the table or
        ' step that uses it.
        For Each Item In Items
            Script.AddToRegistry(Item, BL_Project.EnumScenario.NewObject)
        Next
        ' Every script in this class is built against the same scheduled-process key:
        ' CloudPartition plus a fixed suffix.
        Dim ProcessKey = Await SDCustomerProcess.CreateProcess(SSObjectKey.GetObjectKey(CloudPartition & "#ScheduledProcess#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a07"), Nothing)
        ' Save must report OK before the key is attached to the local process and handed to
        ' NewDXScriptStatusAsync.
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await ProcessKey.Save(False))
        Script.MyLocalProcess.MyProcessKey = ProcessKey
        ' A False result fails the test here, before any test body has run.
        Assert.True(Await Script.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(ProcessKey))
        Return Script
    End Function

    ''' <summary>
    ''' Collects every message at xError severity or above from the item's status. Each message
    ''' gives its text and technical detail joined by a space, one message per line, and there is an
    ''' empty string when there are none. Tests use the result as an assertion's failure message or
    ''' search it with Assert.Contains.
    ''' </summary>
    Private Shared Function Errors(Item As _BL_GENERICITem_BaseClass) As String
        Return String.Join(vbLf, Item.DXstatus.MyMessages.Where(Function(m) m.Severity >= C_Message.Level.xError).Select(Function(m) m.MessageText & " " & m.TechnicalDetail))
    End Function

    ''' <summary>
    ''' A cloud Connection object of the connection's type saved through the cloud stand-in, then chosen for the
    ''' connection the way the parameter dialog does (RunTimeParameterValue + GetCurrentCloudObjectForThisConnection).
    ''' Secret values are stored encrypted, as the dialog stores them.
    ''' </summary>
    Private Shared Async Function UseCloudConnection(Conn As _BLC_Connection_BaseClass, Values As Dictionary(Of String, String)) As Task
        ' Signed in here as well, because SftpConnection and the web automation test call this
        ' before NewScript runs.
        Assert.True(SignInToCloud(), "sign-in to the cloud stand-in failed")
        ' Name and type name come from the connection's type. The owner and last-modified user are
        ' the signed-in user, and the timestamp is stored in UTC.
        Dim Cloud As New CustomerConnection With {.Name = "CI " & Conn.ConnectionType.ToString, .ConnectionTypeName = Conn.ConnectionType.ToString,
            .Owner = SSAPI.CurrentCognitoUser.Username, .Status = "Active", .LastModifiedAt = Now.ToUniversalTime, .LastModifiedBy = SSAPI.CurrentCognitoUser.Username}
        ' One entry per UserParameterList parameter, in that order. Parameters the caller gave no
        ' value for are still added, with a Nothing value, so the cloud object carries the full
        ' list.
        For Each P In Conn.UserParameterList
            Dim V As String = Nothing
            ' A value is encrypted only when the caller supplied it and the name starts with
            ' Encrypted or the metadata type is DXPassword. For example, EncryptedPassword is
            ' encrypted, while URL, UserName and Port are stored as given. AndAlso skips
            ' encryption when TryGetValue found nothing and left V as Nothing.
            If Values.TryGetValue(P.Name, V) AndAlso (P.Name.StartsWith("Encrypted") OrElse P.ParameterMetadata.ParameterType = "DXPassword") Then V = BL_DXSecurityAES.EncryptPassword(V, "DX")
            Cloud.Parameters.Add(New ParameterKeyPair With {.Name = P.Name, .Value = V, .ParameterMetadata = P.ParameterMetadata})
        Next
        ' The new object key lives in CloudPartition. Save must return OK before its key string is
        ' handed to the connection.
        Dim Key = SSObjectKey.NewObjectKey(Cloud, CloudPartition)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await Key.Save(True))
        ' Setting the key string as the runtime value and then fetching the current cloud object
        ' is how the connection receives the saved parameters.
        Conn.RunTimeParameterValue = Key.ToKeyString
        Assert.True(Await Conn.GetCurrentCloudObjectForThisConnection(False), "the connection did not take its parameters from the cloud object")
    End Function

#Region "SFTP"

    ''' <summary>
    ''' Writes the server address, user and port into the caller's dictionary, overwriting any such
    ''' entries, and saves them with the caller's secrets as a cloud connection. The server check
    ''' comes first, so a missing sshd fails before any cloud work starts.
    ''' </summary>
    Private Shared Async Function SftpConnection(Values As Dictionary(Of String, String)) As Task(Of BLC_SFTP)
        RequireServer(SftpPort, "sshd (SFTP)")
        Dim Conn As New BLC_SFTP
        Values("URL") = "127.0.0.1"
        Values("UserName") = SftpUser
        Values("Port") = SftpPort.ToString
        Await UseCloudConnection(Conn, Values)
        Return Conn
    End Function

    ''' <summary>
    ''' Reads a key file from ServersDir/sftp as text. The tests pass that text as
    ''' EncryptedPrivateKey, and UseCloudConnection encrypts it because of its name.
    ''' </summary>
    Private Shared Function SftpKey(Name As String) As String
        Return File.ReadAllText(Path.Combine(ServersDir, "sftp", Name))
    End Function

    ''' <summary>The test user's folder on the server, seen through SFTP (the tests may run as another local user).</summary>
    Private Shared Function ServerFolder() As Renci.SshNet.SftpClient
        ' Logs in with the password, apart from the connection under test, so the assertions see
        ' the server's state without going through the code being tested. The caller owns the
        ' connected client and disposes it.
        Dim Client As New Renci.SshNet.SftpClient("127.0.0.1", SftpPort, SftpUser, SftpPassword)
        Client.Connect()
        Return Client
    End Function

    ''' <summary>
    ''' Lists the remote in folder through the table, using password authentication only. A single
    ''' hello.txt row must come back, not a directory, with a positive size, so that file must
    ''' already exist on the server.
    ''' </summary>
    <Fact>
    Public Async Function SFTP_TableImport_ListsTheRemoteDirectory_WithPassword() As Task
        Dim Conn = Await SftpConnection(New Dictionary(Of String, String) From {{"EncryptedPassword", SftpPassword}})
        Dim Table As New BLT_SFTP With {.SFTPConnection = Conn, .PathToDirectory = SftpFolder & "/in", .LocationType = BLT_SFTP.EnumLocationType.RemoteSFTPDirectory}
        Await NewScript(Conn, Table)

        Using Listing = Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)
            Assert.True(Listing IsNot Nothing, Errors(Table))
            ' Single throws when the filter matches no row or several rows, so exactly one
            ' hello.txt entry is required.
            Dim Hello = Listing.Select("FileName = 'hello.txt'").Single
            Assert.False(CBool(Hello("IsDirectory")))
            Assert.True(CLng(Hello("FileSize")) > 0)
        End Using
    End Function

    ''' <summary>
    ''' Uploads with a private key plus the password through a connection switched out of read-only.
    ''' Afterwards it checks the bytes on the server and that the local source was renamed rather
    ''' than left in place.
    ''' </summary>
    <Fact>
    Public Async Function SFTP_SendStep_UploadsWithKey_AndRenamesTheSource() As Task
        Dim Conn = Await SftpConnection(New Dictionary(Of String, String) From {{"EncryptedPrivateKey", SftpKey("id_ed25519")}, {"EncryptedPassword", SftpPassword}})
        ' Cleared because the read-only test below shows a send through a read-only connection is
        ' refused.
        Conn.ReadOnlyConnection = False
        Dim Local = Path.Combine(NewTempFolder(), "out.csv")
        File.WriteAllText(Local, "id;name" & vbLf & "1;alpha" & vbLf)
        ' The N format gives 32 hex digits without dashes. The unique name keeps runs apart and
        ' lets the Finally block delete exactly this file.
        Dim Remote = $"{SftpFolder}/up_{Guid.NewGuid:N}.csv"
        Dim SendStep As New BLS_NewSend_SFTPFile With {.SFTPConn = Conn, .SendOrReceive = BLS_NewSend_SFTPFile.EnumSendReceive.Send,
            .SourceFilePath = Local, .TargetFilePath = Remote, .PostFileProcessing = BLS_NewSend_SFTPFile.PostFileProcessingMode.Rename}
        Await NewScript(Conn, SendStep)

        Using Server = ServerFolder()
            Try
                Assert.True(Await SendStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None), Errors(SendStep))
                ' The bytes are read back through the independent client and must match the local
                ' content exactly, line endings included.
                Assert.Equal("id;name" & vbLf & "1;alpha" & vbLf, Text.Encoding.UTF8.GetString(Server.ReadAllBytes(Remote)))
                ' With Rename, the source file is gone and exactly one file whose name starts with
                ' out.csv_ sits beside where it was.
                Assert.False(File.Exists(Local))
                Assert.Single(Directory.GetFiles(Path.GetDirectoryName(Local), "out.csv_*"))
            Finally
                ' Removes the uploaded file whether or not the assertions passed. Exists is
                ' checked first because a failed upload leaves nothing to delete.
                If Server.Exists(Remote) Then Server.DeleteFile(Remote)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Downloads from a fresh remote folder using the id_rsa_enc key together with the password. It
    ''' then expects the remote source to have moved into an Archived subfolder with a renamed name.
    ''' </summary>
    <Fact>
    Public Async Function SFTP_SendStep_ReceivesWithEncryptedKey_AndArchivesTheRemoteFile() As Task
        Dim Conn = Await SftpConnection(New Dictionary(Of String, String) From {{"EncryptedPrivateKey", SftpKey("id_rsa_enc")}, {"EncryptedPassword", SftpPassword}})
        Dim Folder = $"{SftpFolder}/down_{Guid.NewGuid:N}"
        Dim Local = Path.Combine(NewTempFolder(), "in.csv")
        Dim SendStep As New BLS_NewSend_SFTPFile With {.SFTPConn = Conn, .SendOrReceive = BLS_NewSend_SFTPFile.EnumSendReceive.Receive,
            .SourceFilePath = $"{Folder}/data.csv", .TargetFilePath = Local, .PostFileProcessing = BLS_NewSend_SFTPFile.PostFileProcessingMode.RenameAndArchive}
        ' The local target already holds 200 characters. The assertion below expects exactly the
        ' remote content, so the download must replace the file, not append to it.
        File.WriteAllText(Local, New String("x"c, 200))
        Await NewScript(Conn, SendStep)

        Using Server = ServerFolder()
            ' The remote folder and file are made through the independent client, inside the Using
            ' block, so the Finally block can reach them for cleanup.
            Server.CreateDirectory(Folder)
            Server.WriteAllBytes($"{Folder}/data.csv", Text.Encoding.UTF8.GetBytes("id;name" & vbLf & "2;beta" & vbLf))
            Try
                Assert.True(Await SendStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None), Errors(SendStep))
                Assert.Equal("id;name" & vbLf & "2;beta" & vbLf, File.ReadAllText(Local))
                Assert.False(Server.Exists($"{Folder}/data.csv"))
                ' After RenameAndArchive, data.csv is gone from the folder and exactly one entry
                ' starting with data.csv_ is in Folder/Archived.
                Assert.Single(Server.ListDirectory($"{Folder}/Archived"), Function(f) f.Name.StartsWith("data.csv_"))
            Finally
                ' Archived is handled before its parent, so Folder holds no subfolder when it is
                ' removed. Each folder has its files deleted before DeleteDirectory, and a folder
                ' that was never created is skipped.
                For Each RemoteFolder In {$"{Folder}/Archived", Folder}
                    If Not Server.Exists(RemoteFolder) Then Continue For
                    For Each F In Server.ListDirectory(RemoteFolder).Where(Function(x) Not x.IsDirectory).ToList
                        Server.DeleteFile(F.FullName)
                    Next
                    Server.DeleteDirectory(RemoteFolder)
                Next
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Leaves ReadOnlyConnection as the setup leaves it, which the first assertion requires to be
    ''' True. The step must then fail with the read-only message, and nothing may appear on the
    ''' server.
    ''' </summary>
    <Fact>
    Public Async Function SFTP_SendStep_RefusesToSendThroughAReadOnlyConnection() As Task
        Dim Conn = Await SftpConnection(New Dictionary(Of String, String) From {{"EncryptedPassword", SftpPassword}})
        Dim Local = Path.Combine(NewTempFolder(), "out.csv")
        File.WriteAllText(Local, "id" & vbLf)
        Dim Remote = $"{SftpFolder}/ro_{Guid.NewGuid:N}.csv"
        Dim SendStep As New BLS_NewSend_SFTPFile With {.SFTPConn = Conn, .SourceFilePath = Local, .TargetFilePath = Remote}
        Await NewScript(Conn, SendStep)

        Assert.True(Conn.ReadOnlyConnection)
        Assert.False(Await SendStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None))
        Assert.Contains("Readonly Connection is not allowed for Target", Errors(SendStep))
        Using Server = ServerFolder()
            Assert.False(Server.Exists(Remote))
        End Using
    End Function

#End Region

#Region "ODBC"

    ''' <summary>
    ''' Must agree with the Port part of the connection string below: RequireServer probes this
    ''' number, while the driver uses the string.
    ''' </summary>
    Private Const OdbcPort As Integer = 3307
    ''' <summary>
    ''' Carries no Pwd part. Callers add the password separately, either as the EncryptedPassword
    ''' parameter or appended, as QueryItems does.
    ''' </summary>
    Private Const OdbcConnectionString As String = "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=citest;Uid=citest"

    ''' <summary>
    ''' The connection as Edit Input Parameters leaves it: its connection string, and the password part Connect
    ''' appends, both stored encrypted in its parameter list.
    ''' </summary>
    Private Shared Function OdbcConnection(Optional ConnectionString As String = OdbcConnectionString, Optional Password As String = "Pwd=CiTestPw-1") As BLC_ODBC
        ' Both values are encrypted under the same key name. Passing Nothing as Password skips the
        ' password parameter entirely; the connection-string-only test relies on that.
        RequireServer(OdbcPort, "MariaDB (ODBC)")
        Dim Conn As New BLC_ODBC
        Conn.SetConnectionProperties("EncryptedConnectionString", BL_DXSecurityAES.EncryptPassword(ConnectionString, "DX"))
        If Password IsNot Nothing Then Conn.SetConnectionProperties("EncryptedPassword", BL_DXSecurityAES.EncryptPassword(Password, "DX"))
        Return Conn
    End Function

    ''' <summary>
    ''' Queries the server directly, with the password appended, bypassing the connection under
    ''' test. It returns the first column of the first row, or Nothing when no row comes back, as
    ''' for the DELETE used in cleanup.
    ''' </summary>
    Private Shared Function QueryItems(SQL As String) As Object
        Using C As New System.Data.Odbc.OdbcConnection(OdbcConnectionString & ";Pwd=CiTestPw-1")
            C.Open()
            Using Cmd As New System.Data.Odbc.OdbcCommand(SQL, C)
                Return Cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks and connects first, so a connection problem is reported through the connection's own
    ''' messages. It then imports citest.items and expects the seeded values for ids 1 and 2.
    ''' </summary>
    <Fact>
    Public Async Function ODBC_TableImport_ReadsTheRows() As Task
        Dim Conn = OdbcConnection()
        Dim Table As New BLT_ODBC With {.ODBCConn = Conn, .ODBCTableName = "citest.items"}
        Await NewScript(Conn, Table)

        Assert.True(Await Conn.Check(), Errors(Conn))
        Assert.True(Conn.Connect(False), Errors(Conn))
        Using Rows = Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)
            Assert.True(Rows IsNot Nothing AndAlso Rows.Columns.Contains("name"), Errors(Table))
            Assert.Equal("alpha", Rows.Select("id = 1").Single()("name"))
            ' CDec converts the column's value before it is compared with the decimal literal.
            Assert.Equal(2.25D, CDec(Rows.Select("id = 2").Single()("price")))
        End Using
    End Function

    <Fact>
    Public Async Function ODBC_ConnectionStringOfTheInputParameters_ConnectsWithoutAPassword() As Task
        ' Here the password sits inside the connection string itself, and no EncryptedPassword
        ' value is set.
        Dim Conn = OdbcConnection(OdbcConnectionString & ";Pwd=CiTestPw-1", Nothing)
        Await NewScript(Conn)

        ' The parameter list still names both parameters, in this order, even though only the
        ' connection string was given a value.
        Assert.Equal({"EncryptedConnectionString", "EncryptedPassword"}, Conn.UserParameterList.Select(Function(p) p.Name))
        Assert.True(Await Conn.Check(), Errors(Conn))
        Assert.True(Conn.Connect(False), Errors(Conn))
    End Function

    ''' <summary>
    ''' Fields must come back in table column order, and the preview must return at least one row.
    ''' </summary>
    <Fact>
    Public Async Function ODBC_FieldsAndPreview_TakeMySQLSyntaxOnMariaDB() As Task
        Dim Conn = OdbcConnection()
        Dim Table As New BLT_ODBC With {.ODBCConn = Conn, .ODBCTableName = "citest.items"}
        Await NewScript(Conn, Table)

        Assert.True(Await Table.GetFields(CancellationToken.None), Errors(Table))
        Assert.Equal({"id", "name", "qty", "price"}, Table.Fields.Select(Function(f) f.FieldName))
        Using Rows = Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.Preview, CancellationToken.None)
            Assert.True(Rows IsNot Nothing AndAlso Rows.Rows.Count > 0, Errors(Table))
        End Using
    End Function

    <Fact>
    Public Async Function ODBC_TableExport_BuildsTheUpdateOnTheServer_ThenNeedsTheInternalDatabase() As Task
        Dim Conn = OdbcConnection()
        ' Cleared so the read-only rule does not stop the export before it reaches the server.
        Conn.ReadOnlyConnection = False
        Dim Table As New BLT_ODBC With {.ODBCConn = Conn, .ODBCTableName = "citest.items", .IsTarget = True}
        Await NewScript(Conn, Table)

        ' Connect and the command builder's UPDATE run against MariaDB; the rows to write come from the internal
        ' SQL Server, which can't run here, so the export stops there and says so.
        Assert.False(Await Table.Export(_BLT_Table_BaseClass.EnumImportMode.ExportAll, CancellationToken.None))
        Assert.Contains("Internal Table Error", Errors(Table))
    End Function

    <Fact>
    Public Async Function ODBC_WrongPassword_ConnectFailsAndTheImportGivesNothing() As Task
        ' The connection string is right but the password part is not, so the server rejects the
        ' login.
        Dim Conn = OdbcConnection(Password:="Pwd=wrong")
        Dim Table As New BLT_ODBC With {.ODBCConn = Conn, .ODBCTableName = "citest.items"}
        Await NewScript(Conn, Table)

        ' The connection and the table report the failure with different wording. Import returns
        ' Nothing rather than throwing.
        Assert.False(Conn.Connect(False))
        Assert.Contains("Unable to Connect to ODBC Data Source", Errors(Conn))
        Assert.Null(Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
        Assert.Contains("Unable to connect to ODBC datasource", Errors(Table))
    End Function

    <Fact>
    Public Async Function ODBC_SendStep_RunsTheStatement() As Task
        Dim Conn = OdbcConnection()
        ' Next excludes its upper bound, so the id runs from 1000 to 999999, away from the seeded
        ' rows. If a leftover row already has this id, the INSERT fails.
        Dim Id = New Random().Next(1000, 1000000)
        Dim SendStep As New BLS_SendStep
        Await NewScript(Conn, SendStep)
        ' The send type is set after NewScript has registered the step. The SQL send object is
        ' then reached through SendObject, cast to the ODBC send type, to give it its connection
        ' and statement.
        SendStep.SetSendtype(New BLS_Send_ODBC_SQL)
        CType(SendStep.SendObject, BLS_Send_ODBC_SQL).ODBCConn = Conn
        ' The table is named without the citest prefix, so it resolves through the Database part
        ' of the connection string.
        CType(SendStep.SendObject, BLS_Send_ODBC_SQL).SQLScript = $"INSERT INTO items (id, name, qty, price) VALUES ({Id}, 'sent', 5, 0.50)"

        Try
            Assert.True(Await SendStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None), Errors(SendStep))
            Assert.Equal("sent", QueryItems($"SELECT name FROM items WHERE id = {Id}"))
        Finally
            ' Runs in Finally, so a failed assertion still removes the row. Deleting an id that
            ' was never inserted changes nothing.
            QueryItems($"DELETE FROM items WHERE id = {Id}")
        End Try
    End Function

#End Region

#Region "S3 and DynamoDB"

    Private Const MotoPort As Integer = 5000

    ''' <summary>
    ''' The AWS SDK reaches moto through the endpoint settings .ci/servers.sh writes to env.sh (set here too when the
    ''' run did not source it), and fills its collections as the program's App.config asks (AWSInitializeCollections).
    ''' </summary>
    Private Shared Sub UseMoto()
        ' Each entry is split on '=' into a name and a value, none of which contains another '='.
        ' A variable is set only when it is absent, so values already in the environment win.
        RequireServer(MotoPort, "moto_server (S3, DynamoDB)")
        For Each V In {"AWS_ACCESS_KEY_ID=test", "AWS_SECRET_ACCESS_KEY=test", "AWS_REGION=us-east-1", $"AWS_ENDPOINT_URL_S3=http://127.0.0.1:{MotoPort}", $"AWS_ENDPOINT_URL_DYNAMODB=http://127.0.0.1:{MotoPort}"}
            If Environment.GetEnvironmentVariable(V.Split("="c)(0)) Is Nothing Then Environment.SetEnvironmentVariable(V.Split("="c)(0), V.Split("="c)(1))
        Next
        ' A process-wide SDK setting, applied again on every call.
        Amazon.AWSConfigs.InitializeCollections = True
    End Sub

    <Fact>
    Public Async Function S3_SendStep_UploadsTheFileWithItsTags() As Task
        UseMoto()
        ' Region, bucket and credentials are set on the connection directly, not through a cloud
        ' object. Nothing here creates ci-bucket, so it must already exist on the moto server.
        Dim Conn As New BLC_S3 With {.S3RegionName = "us-east-1", .S3Bucket = "ci-bucket", .SEC___S3AccessKeyID = "test", .PWDDXSTatement = "test"}
        Dim SendStep As New BLS_SendStep
        Await NewScript(Conn, SendStep)
        SendStep.SetSendtype(New BLS_Send_S3)
        Dim Send = CType(SendStep.SendObject, BLS_Send_S3)
        Dim Local = Path.Combine(NewTempFolder(), "report.csv")
        File.WriteAllText(Local, "id;name" & vbLf & "3;gamma" & vbLf)
        Dim Key = $"ci/{Guid.NewGuid:N}.csv"
        Send.S3Conn = Conn
        Send.S3BucketKey = Key
        Send.SourcePath = Local
        ' The single tag added here is read back below through GetObjectTagging, which must report
        ' Source as CI.
        Send.S3Tags.Add(New Amazon.S3.Model.Tag With {.Key = "Source", .Value = "CI"})

        Assert.True(Await SendStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None), Errors(SendStep))
        ' A separate client, configured only with the region, reaches moto through the endpoint
        ' variables UseMoto ensures.
        Using Client As New Amazon.S3.AmazonS3Client(New Amazon.S3.AmazonS3Config With {.RegionEndpoint = Amazon.RegionEndpoint.USEast1})
            Dim Stored = Await Client.GetObjectAsync("ci-bucket", Key)
            Using Reader As New StreamReader(Stored.ResponseStream)
                Assert.Equal("id;name" & vbLf & "3;gamma" & vbLf, Reader.ReadToEnd())
            End Using
            Dim Tags = Await Client.GetObjectTaggingAsync(New Amazon.S3.Model.GetObjectTaggingRequest With {.BucketName = "ci-bucket", .Key = Key})
            Assert.Equal("CI", Tags.Tagging.Single(Function(t) t.Key = "Source").Value)
        End Using
    End Function

    <Fact>
    Public Async Function DynamoDB_TableImport_ReadsTheItemsOfASelect() As Task
        UseMoto()
        Dim Conn As New BLC_DynamoDB With {.RegionName = "us-east-1", .SEC___AccessKeyID = "test", .PWDDXSTatement = "test"}
        ' A table name containing a dash must be double-quoted in PartiQL, written doubled inside
        ' the VB string. The seeded table must hold exactly one item with id '2', name beta and
        ' qty 20.
        Dim Table As New BLT_DynamoDB With {.DynamoDBConn = Conn, .PartiQL = "SELECT * FROM ""ci-table"" WHERE id = '2'"}
        Await NewScript(Conn, Table)

        Using Rows = Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)
            Assert.True(Rows IsNot Nothing AndAlso Rows.Rows.Count = 1, Errors(Table))
            Assert.Equal("beta", Rows.Rows(0)("name").ToString)
            ' Both values are compared as text, so the check holds whatever column type the import
            ' gives them.
            Assert.Equal("20", Rows.Rows(0)("qty").ToString)
        End Using
    End Function

    <Fact>
    Public Async Function DynamoDB_TableImport_RefusesAnUpdateStatement() As Task
        UseMoto()
        Dim Conn As New BLC_DynamoDB With {.RegionName = "us-east-1", .SEC___AccessKeyID = "test", .PWDDXSTatement = "test"}
        ' The statement is an UPDATE. Import must refuse it, returning Nothing and logging the
        ' select-only message.
        Dim Table As New BLT_DynamoDB With {.DynamoDBConn = Conn, .PartiQL = "UPDATE ""ci-table"" SET qty = 0 WHERE id = '1'"}
        Await NewScript(Conn, Table)

        Assert.Null(Await Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
        Assert.Contains("Import step needs to be a select statement", Errors(Table))
    End Function

#End Region

#Region "Web automation"

    Private Const WebPort As Integer = 8088

    <Fact>
    Public Async Function WebAutomation_TableScriptRow_FillsTheFormAndReadsTheResult() As Task
        RequireServer(WebPort, "the web page server")
        ' The Selenium variable SE_OFFLINE is set to true only when the environment does not
        ' already set it.
        If Environment.GetEnvironmentVariable("SE_OFFLINE") Is Nothing Then Environment.SetEnvironmentVariable("SE_OFFLINE", "true")
        Dim Conn As New BLC_WEBAutomation
        ' The script below refers to these parameters through ##...## placeholders, while #[name]#
        ' and #[color]# refer to columns of the data row.
        Await UseCloudConnection(Conn, New Dictionary(Of String, String) From {
            {"URL", $"http://127.0.0.1:{WebPort}/index.html"}, {"UserName", "ci"}, {"EncryptedPassword", "WebPass-1"}})
        ' The script opens the page, fills in the user name from the row, types the password and
        ' picks the row's color. It ticks the checkbox, clicks the primary button and reads the
        ' result into a Greeting column. Finally it moves to the next page and checks its message.
        Dim Table As New BLT_WebAutomation With {.WEBConn = Conn, .IsTarget = True, .BackGround = True, .WebScript = String.Join(vbLf, {
            "URL(##URL##)",
            "FIELD(ID,username,#[name]#)",
            "TYPE(NAME,password,##EncryptedPassword##)",
            "SELECTVALUE(ID,color,#[color]#)",
            "CLICK(XPATH,//input[@type='checkbox'])",
            "CLICK(CSS,button.btn.primary)",
            "GETFIELD(ID,result,Greeting)",
            "CLICK(ID,next)",
            "CHECKFIELD(CLASS,message,Second page reached)"})}
        Await NewScript(Conn, Table)
        Dim Data As New DataTable
        Data.Columns.Add("name")
        Data.Columns.Add("color")
        Data.Rows.Add("alpha", "Green")

        ' What WebExport does for each row once it has the rows and the status table, which come from the internal
        ' SQL Server (GetData, BL_UploadStatus.Init) and so can't be had here.
        Table.DXstatus.CurrentDataRow = Data.Rows(0)
        ' The script text goes through DXCP before the browser sees it, resolving variables and
        ' properties. The browser is disposed when the Using block ends.
        Using Browser As New WebAutomation(Table, Table.BackGround)
            Dim Result = Await Browser.ExecuteScript(Table.DXCP(Table.WebScript, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing), 1, 1, 1, 0, False, Nothing, Data.Rows(0), Table.DXstatus, CancellationToken.None)
            ' Only Ok passes; any other status fails the test with the table's error messages.
            Assert.True(Result = WebAutomation.EnumWebScriptExecutionStatus.Ok, Errors(Table))
        End Using
        ' The expected text joins the row's name with the chosen color in lower case: alpha and
        ' Green give "Hello alpha (green)".
        Assert.Equal("Hello alpha (green)", Table.CurrentDataTable.Rows(0)("Greeting"))
    End Function

    ''' <summary>
    ''' Runs one script for two rows in a single browser. The first title matches the page. The
    ''' second does not, so the optional check misses, the NOTFOUND branch runs, and LOGERROR fails
    ''' that row.
    ''' </summary>
    <Fact>
    Public Async Function WebAutomation_AnOptionalCheckThatMissesLetsTheScriptFailTheRow() As Task
        RequireServer(WebPort, "the web page server")
        If Environment.GetEnvironmentVariable("SE_OFFLINE") Is Nothing Then Environment.SetEnvironmentVariable("SE_OFFLINE", "true")
        ' This table has no connection; the page address is written into the script itself.
        Dim Table As New BLT_WebAutomation With {.IsTarget = True, .BackGround = True, .WebScript = String.Join(vbLf, {
            $"URL(http://127.0.0.1:{WebPort}/index.html)",
            "CHECKFIELD?(ID,title,#[title]#)",
            "IFELEMENT(NOTFOUND)",
            "CLICK?(ANYTEXT,Ann's form)",
            "LOGERROR(Title differs)",
            "ENDIF"})}
        Await NewScript(Table)
        Dim Data As New DataTable
        Data.Columns.Add("title")
        Data.Rows.Add("CI Form")
        Data.Rows.Add("Another Form")

        ' Results are collected in row order, so the expected list reads Ok for CI Form, then
        ' Failed for Another Form.
        Dim Results As New List(Of WebAutomation.EnumWebScriptExecutionStatus)
        Using Browser As New WebAutomation(Table, Table.BackGround)
            For Each Row As DataRow In Data.Rows
                ' The current data row is set before each run, as in the test above.
                Table.DXstatus.CurrentDataRow = Row
                Results.Add(Await Browser.ExecuteScript(Table.DXCP(Table.WebScript, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing), 2, 2, 2, 0, False, Nothing, Row, Table.DXstatus, CancellationToken.None))
            Next
        End Using
        Assert.Equal(New List(Of WebAutomation.EnumWebScriptExecutionStatus) From {WebAutomation.EnumWebScriptExecutionStatus.Ok, WebAutomation.EnumWebScriptExecutionStatus.Failed}, Results)
        ' The logged text carries an Error prefix before the LOGERROR message.
        Assert.Contains("Error Title differs", Errors(Table))
    End Function

#End Region

#Region "Email"

    Private Const SmtpPort As Integer = 587
    Private Const MailUser As String = "mailer@example.test"
    Private Const MailPassword As String = "MailPass-1"

    ''' <summary>The message exim stored for this subject (it delivers each message to its own file).</summary>
    Private Shared Function ReceivedMail(Subject As String) As String
        ' Polls the Maildir new folder every 200 ms for up to 15 seconds. It returns the full text
        ' of the first file containing the subject header, or Nothing once time runs out. The loop
        ' scans at least once, and a GUID subject keeps older messages from matching.
        Dim Folder = Path.Combine(ServersDir, "mail", "Maildir", "new")
        Dim Until = Date.UtcNow.AddSeconds(15)
        Do
            For Each F In Directory.GetFiles(Folder)
                Dim Text = File.ReadAllText(F)
                If Text.Contains("Subject: " & Subject) Then Return Text
            Next
            Thread.Sleep(200)
        Loop While Date.UtcNow < Until
        Return Nothing
    End Function

    <Fact>
    Public Async Function Email_SendStep_DeliversTheMessage() As Task
        RequireServer(SmtpPort, "exim (SMTP)")
        ' The server settings as a saved script carries them: the grid hides them and they are not read from a cloud
        ' connection's parameters.
        Dim Conn As New BLC_Email With {.EmailServer = "localhost", .SEC___UserName = MailUser, .PWDDXSTatement = MailPassword}
        ' The step is registered before its send type is chosen. The send object is then cast back
        ' to set its connection, recipients, subject and HTML body.
        Dim SendStep As New BLS_SendStep
        Await NewScript(Conn, SendStep)
        SendStep.SetSendtype(New BLS_Send_Email)
        Dim Subject = $"CI send step {Guid.NewGuid:N}"
        Dim Send = CType(SendStep.SendObject, BLS_Send_Email)
        Send.EmailConn = Conn
        ' Two recipients separated by a semicolon. The stored message must mention the second.
        Send.EmailAddress = "ops@example.test;audit@example.test"
        Send.EmailSubject = Subject
        Send.EmailTemplate = "<p>Import finished</p>"

        Assert.True(Await SendStep.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None), Errors(SendStep))
        Dim Mail = ReceivedMail(Subject)
        Assert.True(Mail IsNot Nothing, "no message arrived in " & Path.Combine(ServersDir, "mail", "Maildir", "new"))
        Assert.Contains("From: " & MailUser, Mail)
        Assert.Contains("audit@example.test", Mail)
        ' The template is HTML, so the message must carry a text/html part.
        Assert.Contains("text/html", Mail)
    End Function

    <Fact>
    Public Async Function Email_ManualStep_SendsTheInstructionsWithTheAttachment() As Task
        RequireServer(SmtpPort, "exim (SMTP)")
        Dim Attachment = Path.Combine(NewTempFolder(), "errors.csv")
        File.WriteAllText(Attachment, "id;error" & vbLf & "7;missing name" & vbLf)
        Dim Subject = $"CI manual step {Guid.NewGuid:N}"
        ' The manual step carries its own mail settings and takes no connection, so it is the only
        ' item registered.
        Dim Manual As New BLS_ManualStep With {.EmailServer = "localhost", .SEC___UserName = MailUser, .PWDDXSTatement = MailPassword,
            .EmailAddress = "ops@example.test", .EmailSubject = Subject, .EmailAttachmentPath = Attachment,
            .Instructions = "Please correct the rows in the attachment", .MessageType = C_Message.InteractionLevel.EndUser}
        Await NewScript(Manual)

        Assert.True(Await Manual.ASyncExecuteWithLock(_BLS_StepType_Interface.EnumSubStep.All, CancellationToken.None), Errors(Manual))
        Dim Mail = ReceivedMail(Subject)
        Assert.True(Mail IsNot Nothing, "no message arrived in " & Path.Combine(ServersDir, "mail", "Maildir", "new"))
        Assert.Contains("Please correct the rows in the attachment", Mail)
        Assert.Contains("errors.csv", Mail)
        ' The attachment's bytes must appear base64-encoded in the message. Line breaks are
        ' removed from the message first, because MIME wraps base64 across lines.
        Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(Attachment)), Mail.Replace(vbCrLf, "").Replace(vbLf, ""))
    End Function

#End Region

End Class
