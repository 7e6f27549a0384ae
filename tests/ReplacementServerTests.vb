Imports System.Threading

''' <summary>
''' The HTTP API, SuccessFactors OData (V2, V4) and SAP connections against their replacement servers
''' (stubs/ServiceStubs), through the program's own connection and table classes. The SAP server serves
''' HTTPS on port 18443, set up by .ci/servers.sh (stubs/ServiceStubs/setup-tls.sh).
''' </summary>
Public Class ReplacementServerTests

    ''' <summary>
    ''' SAP tests start their stub on this fixed port instead of FreePort(), and SapConnection
    ''' builds its URL from the same constant, so the two must stay equal. Because the port is
    ''' fixed, two SAP stubs running at the same moment would compete for it.
    ''' </summary>
    Private Const SapPort As Integer = 18443

    ''' <summary>
    ''' A script inside a process, as a run has it: messages of its objects go to the process log.
    ''' </summary>
    Private Shared Function NewScript() As BL_Project
        ' The test stops here if signing in fails, before any object is built, so a later failure
        ' cannot be a sign-in problem in disguise.
        Assert.True(SignInToCloud())
        Dim Script As New BL_Project
        ' The status object is given its owner, the script itself. Messages() later reads each
        ' item's DXstatus.MyMessages.
        Script.DXstatus = New C_DXSTATUS_Project With {.MyOwner = Script}
        ' Gives the script a process key of its own, so it runs as part of a process rather than
        ' on its own.
        Script.MyLocalProcess.MyProcessKey = SSObjectKey.NewObjectKey(New SDCustomerProcess, Nothing)
        Return Script
    End Function

    Private Shared Function StartServer(Mode As String, Port As Integer, Options As String) As StubProcess
        ' Each mode ("api", "odata", "sap") reads its starting data from its own folder,
        ' stubs/ServiceStubs/data/<Mode>, under the repository root.
        Dim Seed = Path.Combine(RepoRoot, "stubs", "ServiceStubs", "data", Mode)
        ' The command line is: mode, port, a new temp folder, the options, then the seed folder.
        ' For example, StartServer("api", 5000, "--user a") gives: api 5000 "<new folder>" --user
        ' a --seed "<root>/stubs/ServiceStubs/data/api". Each start gets its own new folder.
        Return New StubProcess(StubExe("ServiceStubs"), $"{Mode} {Port} ""{NewTempFolder()}"" {Options} --seed ""{Seed}""", Port)
    End Function

    Private Shared Function Run(Of T)(Work As Func(Of Task(Of T))) As T
        ' Task.Run unwraps the Func(Of Task(Of T)) and runs the work on the thread pool, and the
        ' test thread then blocks for the result. The awaits inside the work therefore do not
        ' resume on the test thread's context, which could otherwise wait on itself.
        Return Task.Run(Work).GetAwaiter.GetResult()
    End Function

    Private Shared Function Messages(Item As _BL_GENERICITem_BaseClass) As String
        ' Each message is joined as its text, " | ", then its technical detail, one message per
        ' line. This is why assertions match strings such as "API Error | <body>" and "OData Error
        ' | Unauthorized".
        Return String.Join(vbLf, Item.DXstatus.MyMessages.Select(Function(m) m.MessageText & " | " & m.TechnicalDetail))
    End Function

    Private Shared Function Column(DT As DataTable, Name As String) As List(Of String)
        ' Every value is turned into text and has trailing spaces cut. This lets padded
        ' fixed-width SAP values compare equal, for example "Miller    " becomes "Miller". A
        ' DBNull value gives "".
        Return DT.Rows.Cast(Of DataRow).Select(Function(r) r(Name).ToString.TrimEnd).ToList
    End Function

#Region "HTTP API"

    Private Shared Function ApiTable(Script As BL_Project, Port As Integer, Entity As String) As BLT_API
        ' The credentials and the X-Api-Key header must match the options the api stub is started
        ' with. Every test starts it with the same "--user apiuser --password apipw --header
        ' X-Api-Key:k123".
        Dim Conn = CType(Script.AddToRegistry(New BLC_API With {.RootURL = $"http://127.0.0.1:{Port}", .Preface = "/v2/", .SEC___UserName = "apiuser", .PWDDXSTatement = "apipw",
                                                                 .RequestHeaders = "X-Api-Key:k123", .ContentHeaders = "Content-Type:application/json"}, BL_Project.EnumScenario.NewObject), BLC_API)
        ' ResponseArrayRoot "items" matches the stub's "--array-root items", so the rows are read
        ' from the "items" array of the answer.
        Dim Table = CType(Script.AddToRegistry(New BLT_API With {.Entity = Entity, .ResponseArrayRoot = "items"}, BL_Project.EnumScenario.NewObject), BLT_API)
        ' The table and the connection are registered separately and linked only here. All tables
        ' made from one script each get their own connection.
        Table.APIConnection = Conn
        Return Table
    End Function

    <Fact>
    Public Sub Api_FieldsAndImport_ReadTheArrayAtTheResponseRoot()
        Dim Port = FreePort()
        ' These options must agree with what ApiTable sets.
        ' Api_Import_ReportsAnAnswerOtherThan200AndReturnsNothing changes the header afterwards to
        ' make the stub refuse.
        Using Server = StartServer("api", Port, "--user apiuser --password apipw --header X-Api-Key:k123 --array-root items")
            Dim Table = ApiTable(NewScript(), Port, "products")

            ' GetFields must succeed before Fields is read. On failure the table's messages are
            ' shown as the assertion text.
            Assert.True(Run(Function() Table.GetFields(CancellationToken.None)), Messages(Table))
            Assert.Equal({"id", "name", "category", "price", "inStock"}, Table.Fields.Select(Function(f) f.FieldName))

            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                Assert.Equal({"Widget", "Gadget", "Manual"}, Column(DT, "name"))
                ' The price comes back as the text "9.5", not as a number.
                Assert.Equal("9.5", DT.Rows(0)("price"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Api_PostAndPut_SendTheScriptAndReadTheAnswer()
        Dim Port = FreePort()
        Using Server = StartServer("api", Port, "--user apiuser --password apipw --header X-Api-Key:k123 --array-root items")
            Dim Script = NewScript()
            Dim Post = ApiTable(Script, Port, "products")
            Post.APIUploadMethod = BLT_API.EnumAPIMethod.APIPOST
            ' For a POST, URIOverride carries the JSON body. After the three seeded products, the
            ' server answers with the new record, whose id is "4".
            Post.URIOverride = "{""name"": ""Lamp"", ""category"": ""home"", ""price"": 15}"
            Using DT = Run(Function() Post.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                Assert.Equal({"4"}, Column(DT, "id"))
            End Using

            ' The PUT has no body. The change travels in the entity path's query string, and the
            ' answer echoes the new price "30".
            Dim Put = ApiTable(Script, Port, "products/2?price=30")
            Put.APIUploadMethod = BLT_API.EnumAPIMethod.APIPUT
            Using DT = Run(Function() Put.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                Assert.Equal({"30"}, Column(DT, "price"))
            End Using

            ' A third table reads the list again on the same running server. It confirms that the
            ' PUT changed product 2 to 30 and that the POSTed "Lamp" was added last with price 15.
            Dim Read = ApiTable(Script, Port, "products")
            Using DT = Run(Function() Read.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.Equal({"Widget", "Gadget", "Manual", "Lamp"}, Column(DT, "name"))
                Assert.Equal({"9.5", "30", "12.25", "15"}, Column(DT, "price"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Api_Import_ReportsAnAnswerOtherThan200AndReturnsNothing()
        Dim Port = FreePort()
        Using Server = StartServer("api", Port, "--user apiuser --password apipw --header X-Api-Key:k123 --array-root items")
            Dim Table = ApiTable(NewScript(), Port, "products")
            ' The header is changed on the connection after it was built. The stub then answers
            ' with something other than 200, so Import returns Nothing and the error body appears
            ' in the message's technical detail.
            Table.APIConnection.RequestHeaders = "X-Api-Key:wrong"

            Assert.Null(Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)))
            Assert.Contains("API Error | {""error"":""Header X-Api-Key is missing or wrong""}", Messages(Table))
        End Using
    End Sub

#End Region

#Region "SuccessFactors OData"

    Private Shared Sub SetODataConnection(Conn As _BLC_Connection_BaseClass, Port As Integer)
        ' Properties are set by name through SetConnectionProperties. Calling this again
        ' re-applies all four, which the new-table test uses to restore a URL it cleared.
        Conn.SetConnectionProperties("URL", $"http://127.0.0.1:{Port}")
        Conn.SetConnectionProperties("CompanyId", "ACME")
        Conn.SetConnectionProperties("UserName", "sfadmin")
        ' The password is held only in the form BL_DXSecurityAES.EncryptPassword produces. The
        ' tests use the same call wherever a password or key is stored.
        Conn.SetConnectionProperties("EncryptedPassword", BL_DXSecurityAES.EncryptPassword("Pw1", "DX"))
    End Sub

    ''' <summary>
    ''' The EntitySet choices the table's property grid offers once the table is opened for maintenance: VT_Edit_Table
    ''' locks the table and calls PrepareForMaintenance, whose metadata fetch runs in the background (V2) or under the
    ''' table's lock (V4). A message box the list shows on an error is closed.
    ''' </summary>
    Private Shared Function EntitySets(Table As _BLT_Table_BaseClass) As List(Of String)
        ' LockObject fills in this releaser. Disposing it gives the lock back.
        Dim Lock As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
        Assert.True(LockManagement.LockObject(Table, Lock, TaskContext.GetCurrentTaskId))
        Table.PrepareForMaintenance()
        ' The wait lasts at most 30 seconds. It polls every 50 ms until DX.Count() is 0 and the
        ' lock's recursion has fallen back to 1, meaning the background fetch (V2) or the nested
        ' hold under the table's lock (V4) is done. After the deadline it goes on anyway, and the
        ' list may then be short.
        Dim Until = Date.UtcNow.AddSeconds(30)
        Do While (DX.Count() > 0 OrElse LockManagement.GetLockDetails(Table).Recursion > 1) AndAlso Date.UtcNow < Until
            Thread.Sleep(50)
        Loop
        ' The lock is released before the grid is built and the list is read.
        Lock.Dispose()
        ' Starting 3 seconds in and then every second, the timer closes every open form through
        ' BeginInvoke on that form's own thread. This keeps any dialog the list raises from
        ' blocking the test.
        Using Closer As New Timer(Sub() System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList.ForEach(Sub(f) f.BeginInvoke(New Action(AddressOf f.Close))), Nothing, 3000, 1000),
              Grid As New System.Windows.Forms.PropertyGrid With {.SelectedObject = Table}
            ' The grid starts at its selected item, so the loop climbs parents until it reaches
            ' the root.
            Dim Root = Grid.SelectedGridItem
            Do While Root.Parent IsNot Nothing
                Root = Root.Parent
            Loop
            ' EntitySet sits one level below the root's category items. Single requires exactly
            ' one item with that label.
            Dim Entity = Root.GridItems.Cast(Of System.Windows.Forms.GridItem).SelectMany(Function(c) c.GridItems.Cast(Of System.Windows.Forms.GridItem)).Single(Function(x) x.Label = "EntitySet")
            ' The list is obtained the way the grid's drop-down gets it: by asking the property's
            ' converter for its standard values, with the grid item as the descriptor context.
            Return Entity.PropertyDescriptor.Converter.GetStandardValues(CType(Entity, System.ComponentModel.ITypeDescriptorContext)).Cast(Of String).ToList
        End Using
    End Function

    Private Shared Function ODataTable(Script As BL_Project, Port As Integer, Entity As String) As BLT_SuccessFactors_ODATA
        ' This is the V2 pair. ODataV4Table builds the same pair with the V4 classes, and both use
        ' SetODataConnection.
        Dim Conn = CType(Script.AddToRegistry(New BLC_SuccessFactors_ODATA, BL_Project.EnumScenario.NewObject), BLC_SuccessFactors_ODATA)
        SetODataConnection(Conn, Port)
        Dim Table = CType(Script.AddToRegistry(New BLT_SuccessFactors_ODATA With {.Entity = Entity}, BL_Project.EnumScenario.NewObject), BLT_SuccessFactors_ODATA)
        Table.ODATAConnection = Conn
        Return Table
    End Function

    Private Shared Function ODataV4Table(Script As BL_Project, Port As Integer, Entity As String) As BLT_SuccessFactors_ODATAV4
        Dim Conn = CType(Script.AddToRegistry(New BLC_SuccessFactors_ODATAV4, BL_Project.EnumScenario.NewObject), BLC_SuccessFactors_ODATAV4)
        SetODataConnection(Conn, Port)
        Dim Table = CType(Script.AddToRegistry(New BLT_SuccessFactors_ODATAV4 With {.Entity = Entity}, BL_Project.EnumScenario.NewObject), BLT_SuccessFactors_ODATAV4)
        Table.ODATAConnection = Conn
        Return Table
    End Function

    <Fact>
    Public Sub ODataV2_EntitiesFieldsAndImport_FollowThePagesWithSelectAndFilter()
        Dim Port = FreePort()
        ' With "--page-size 2" the stub answers in pages of two. The four matching users therefore
        ' come in two pages, and all four appear only if the import follows every page.
        Using Server = StartServer("odata", Port, "--user sfadmin --password Pw1 --company ACME --page-size 2")
            Dim Table = ODataTable(NewScript(), Port, "User")
            ' The connection check has to pass before the metadata calls below.
            Assert.True(Run(Function() Table.ODATAConnection.Check(True)))

            Assert.Equal({"EmpJob", "User"}, Run(Function() Table.GetListOfTables(CancellationToken.None)))

            Run(Function() Table.GetFields(CancellationToken.None))
            Assert.Equal({"userId", "firstName", "lastName", "email", "department", "hireDate", "salary", "status", "lastModifiedDateTime"}, Table.Fields.Select(Function(f) f.FieldName))
            ' Only userId is flagged as key in the V2 metadata.
            Assert.Equal({"userId"}, Table.Fields.Where(Function(f) f.Key).Select(Function(f) f.FieldName))
            ' The caption comes from the service's metadata, not from the field name.
            Assert.Equal("User ID", Table.Fields(0).Caption)

            For Each F In Table.Fields
                ' Include decides which fields become columns. The import then returns exactly
                ' these three columns in field order.
                F.Include = {"userId", "lastName", "salary"}.Contains(F.FieldName)
            Next
            ' The filter is an OData filter expression. Of the five seeded users, four have status
            ' 'A'.
            Table.Filter = "status eq 'A'"
            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                Assert.Equal({"userId", "lastName", "salary"}, DT.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
                Assert.Equal({"u1001", "u1002", "u1004", "u1005"}, Column(DT, "userId"))
                ' The second row (u1002) keeps the salary as the text "4100.50", trailing zero
                ' included.
                Assert.Equal("4100.50", DT.Rows(1)("salary"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ODataV2_NewTable_OffersTheEntitySetsOnceItsConnectionIsSet_AndImportsTheChosenOne()
        Dim Port = FreePort()
        Using Server = StartServer("odata", Port, "--user sfadmin --password Pw1 --company ACME")
            ' A Nothing entity stands for a table that has just been added and has no EntitySet
            ' chosen yet.
            Dim Table = ODataTable(NewScript(), Port, Nothing)
            ' With the URL cleared there is no service to ask, so the first list is empty.
            Table.ODATAConnection.SuccessFactorsURL = Nothing
            Assert.Empty(EntitySets(Table))

            ' Re-applying the connection properties restores the URL, after which the list holds
            ' both sets.
            SetODataConnection(Table.ODATAConnection, Port)
            Assert.Equal({"EmpJob", "User"}, EntitySets(Table))
            Table.Entity = "EmpJob"
            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                ' Only a non-empty result is required here. On failure the table's messages become
                ' the assertion text.
                Assert.True(DT IsNot Nothing AndAlso DT.Rows.Count > 0, Messages(Table))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ODataV2_OAuth2_TheSignedAssertionGetsTheTokenTheImportReadsWith()
        Dim Folder = NewTempFolder()
        ' This builds a 2048-bit RSA key pair and a self-signed certificate for CN=CLIENT42, valid
        ' from a day ago to a day ahead and signed with SHA256WITHRSA.
        Dim KeyGen As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator
        KeyGen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom, 2048))
        Dim Keys = KeyGen.GenerateKeyPair()
        Dim CertGen As New Org.BouncyCastle.X509.X509V3CertificateGenerator
        CertGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        CertGen.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=CLIENT42"))
        CertGen.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=CLIENT42"))
        CertGen.SetNotBefore(Date.UtcNow.AddDays(-1))
        CertGen.SetNotAfter(Date.UtcNow.AddDays(1))
        CertGen.SetPublicKey(Keys.Public)
        Dim Certificate = CertGen.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", Keys.Private)).GetEncoded()
        ' The DER bytes are written to client.cer, which the stub is pointed at with
        ' "--client-cert" together with "--client-id CLIENT42".
        File.WriteAllBytes(Path.Combine(Folder, "client.cer"), Certificate)
        ' The private key is written as PEM into memory. Flushing makes sure the whole PEM text is
        ' in the StringWriter before it is read.
        Dim PrivateKey As New StringWriter
        Dim Pem As New Org.BouncyCastle.OpenSsl.PemWriter(PrivateKey)
        Pem.WriteObject(Keys.Private)
        Pem.Writer.Flush()

        Dim Port = FreePort()
        Using Server = StartServer("odata", Port, $"--user sfadmin --password Pw1 --company ACME --client-id CLIENT42 --client-cert ""{Path.Combine(Folder, "client.cer")}""")
            Dim Table = ODataTable(NewScript(), Port, "User")
            With Table.ODATAConnection
                .APIAuthenticationType = BLC_SuccessFactors_ODATA.AuthenticationType.Oauth2SAMLBearerAssertion
                ' The password is emptied, so the import can only read data by way of the signed
                ' assertion and the token it yields.
                .SetConnectionProperties("EncryptedPassword", "")
                .ClientID = "CLIENT42"
                ' The certificate is given as base64 of the same DER bytes the stub received.
                .OAuthCertificate = Convert.ToBase64String(Certificate)
                ' The PEM private key is stored encrypted, the same way as the passwords.
                .SetConnectionProperties("EncryptedPrivateKey", BL_DXSecurityAES.EncryptPassword(PrivateKey.ToString, "DX"))
            End With

            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                ' With no filter, all five seeded users are read.
                Assert.Equal({"u1001", "u1002", "u1003", "u1004", "u1005"}, Column(DT, "userId"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ODataV2_Import_ReportsARefusedRequestAndReturnsNothing()
        Dim Port = FreePort()
        Using Server = StartServer("odata", Port, "--user sfadmin --password Pw1 --company ACME")
            Dim Table = ODataTable(NewScript(), Port, "User")
            ' Only the password differs from the stub's "--password Pw1", so the request is
            ' refused as unauthorized.
            Table.ODATAConnection.SetConnectionProperties("EncryptedPassword", BL_DXSecurityAES.EncryptPassword("wrong", "DX"))

            Assert.Null(Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)))
            Assert.Contains("OData Error | Unauthorized", Messages(Table))
        End Using
    End Sub

    <Fact>
    Public Sub ODataV4_EntitiesFieldsAndImport_ReadTheV4Service()
        Dim Port = FreePort()
        Using Server = StartServer("odata", Port, "--user sfadmin --password Pw1 --company ACME")
            Dim Table = ODataV4Table(NewScript(), Port, "EmpJob")

            ' V4 lists the same two sets as V2.
            Assert.Equal({"EmpJob", "User"}, Run(Function() Table.GetListOfTables(CancellationToken.None)))
            ' A leading asterisk keeps the names that end with the text.
            Table.Entity = "*job"
            ' "*job" still matches "EmpJob", whose end is "Job", so the matching ignores case.
            ' "User" is dropped.
            Assert.Equal({"EmpJob"}, Run(Function() Table.GetListOfTables(CancellationToken.None)))
            ' The real entity is put back before fields are fetched.
            Table.Entity = "EmpJob"

            Run(Function() Table.GetFields(CancellationToken.None))
            Assert.Equal({"userId", "startDate", "seqNumber", "jobTitle", "fte", "isFulltimeEmployee", "standardHours"}, Table.Fields.Select(Function(f) f.FieldName))
            ' EmpJob has a two-part key.
            Assert.Equal({"userId", "startDate"}, Table.Fields.Where(Function(f) f.Key).Select(Function(f) f.FieldName))

            ' In V4 the boolean is written as the bare literal false.
            Table.Filter = "isFulltimeEmployee eq false"
            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                Assert.Equal({"u1002"}, Column(DT, "userId"))
                ' The fte value comes back as the text "0.8".
                Assert.Equal("0.8", DT.Rows(0)("fte"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' An expanded navigation without a partner (a partner is optional in OData V4) gives its fields as one with a partner does.
    ''' </summary>
    <Fact>
    Public Sub ODataV4_AnExpandedNavigationWithoutPartner_GivesItsFields()
        ' The CSDL is written inline: User has a "jobs" collection navigation to EmpJob with no
        ' Partner attribute, and no server is involved.
        Dim Csdl = "<edmx:Edmx Version=""4.0"" xmlns:edmx=""http://docs.oasis-open.org/odata/ns/edmx""><edmx:DataServices><Schema Namespace=""S"" xmlns=""http://docs.oasis-open.org/odata/ns/edm"">" &
            "<EntityType Name=""User""><Key><PropertyRef Name=""userId""/></Key><Property Name=""userId"" Type=""Edm.String"" Nullable=""false""/><NavigationProperty Name=""jobs"" Type=""Collection(S.EmpJob)""/></EntityType>" &
            "<EntityType Name=""EmpJob""><Key><PropertyRef Name=""seqNumber""/></Key><Property Name=""seqNumber"" Type=""Edm.Int32"" Nullable=""false""/></EntityType>" &
            "<EntityContainer Name=""C""><EntitySet Name=""User"" EntityType=""S.User""/><EntitySet Name=""EmpJob"" EntityType=""S.EmpJob""/></EntityContainer></Schema></edmx:DataServices></edmx:Edmx>"
        Dim Model = Microsoft.OData.Edm.Csdl.CsdlReader.Parse(Xml.XmlReader.Create(New StringReader(Csdl)))
        ' Port 0 is never contacted, because GetFieldsFromModel works on the parsed model alone.
        Dim Table = ODataV4Table(NewScript(), 0, "User")
        ' The $expand in the entity text adds the navigation itself ("jobs") and each expanded
        ' field, named with a path such as "jobs/seqNumber".
        Assert.Equal({"userId", "jobs", "jobs/seqNumber"}, Table.GetFieldsFromModel(Model, "User?$expand=jobs").Select(Function(f) f.FieldName))
    End Sub

    <Fact>
    Public Sub ODataV4_NewTable_OffersTheEntitySets()
        Dim Port = FreePort()
        Using Server = StartServer("odata", Port, "--user sfadmin --password Pw1 --company ACME")
            Dim Table = ODataV4Table(NewScript(), Port, Nothing)

            ' Unlike V2, the V4 list starts with a placeholder entry before the sets.
            Assert.Equal({"<No metadata accessed yet>", "EmpJob", "User"}, EntitySets(Table))
        End Using
    End Sub

    <Fact>
    Public Sub ODataV2AndV4_Connections_StayApartByType()
        Dim Script = NewScript()
        ' Both connections are registered in one script, under different names.
        Dim V2 = Script.AddToRegistry(New BLC_SuccessFactors_ODATA With {.ObjectName = "SF2"}, BL_Project.EnumScenario.NewObject)
        Dim V4 = Script.AddToRegistry(New BLC_SuccessFactors_ODATAV4 With {.ObjectName = "SF4"}, BL_Project.EnumScenario.NewObject)

        ' A table's connection list (V_DXCollections) lists the script's objects of its connection property's type.
        Assert.Same(V2, Script.GetObjects(GetType(BLC_SuccessFactors_ODATA)).Single)
        ' Each type query returns exactly one object, its own connection, so neither query picks
        ' up the other type.
        Assert.Same(V4, Script.GetObjects(GetType(BLC_SuccessFactors_ODATAV4)).Single)
        ' Reflection finds exactly these two connection classes with "SuccessFactors" in the name
        ' among the BLC classes that have Connect. They are sorted so the order is fixed.
        Assert.Equal({"BLC_SuccessFactors_ODATA", "BLC_SuccessFactors_ODATAV4"}, BL_Reflection.FindClassesByNameAndMethod("BLC", "Connect").Select(Function(t) t.Name).Where(Function(n) n.Contains("SuccessFactors")).OrderBy(Function(n) n))
        ' The V4 connection is written to XML and read back as the V4 type.
        Dim Back = CType(DXXML.DeSerializeDXObject_from_String(DXXML.SerializeDXObject_to_String(V4), GetType(BLC_SuccessFactors_ODATAV4)), BLC_SuccessFactors_ODATAV4)
        ' The V4-specific Preface and object type survive the round trip, so a saved V4 connection
        ' loads again as V4.
        Assert.Equal({"/learning/public-api/odatav4/", "DXCODATAV4"}, {Back.Preface, Back.objecttype})
    End Sub

#End Region

#Region "SAP"

    Private Shared Function SapConnection(Script As BL_Project, Password As String) As BLC_SAP
        Dim Conn = CType(Script.AddToRegistry(New BLC_SAP, BL_Project.EnumScenario.NewObject), BLC_SAP)
        ' The SOAP URL uses the fixed SapPort over HTTPS.
        Conn.SOAPConnection = $"https://localhost:{SapPort}/sap/bc/srt/rfc/sap/zdx"
        Conn.SEC___SAPUser = "SAPUSER"
        ' A wrong password here is how the refused-logon test gets its error.
        Conn.SetConnectionProperties("EncryptedPassword", BL_DXSecurityAES.EncryptPassword(Password, "DX"))
        Return Conn
    End Function

    Private Shared Function SapTable(Script As BL_Project, Conn As BLC_SAP, Name As String) As BLT_SAP_TABLE
        ' SAPTableName takes either a table name or a whole SELECT statement, as
        ' SapQuery_FieldsAndImport_TakeTheSelectListAndWhere shows.
        Dim Table = CType(Script.AddToRegistry(New BLT_SAP_TABLE With {.SAPTableName = Name}, BL_Project.EnumScenario.NewObject), BLT_SAP_TABLE)
        Table.SAPConn = Conn
        Return Table
    End Function

    <Fact>
    Public Sub SapTable_FieldsAndImport_CutTheFixedWidthRecords()
        Using Server = StartServer("sap", SapPort, "--user SAPUSER --password Secret1")
            Dim Script = NewScript()
            Dim Conn = SapConnection(Script, "Secret1")
            ' The connection check must pass before fields or data are asked for.
            Assert.True(Run(Function() Conn.Check(True)))
            Dim Table = SapTable(Script, Conn, "ZDX_EMPLOYEE")

            Assert.True(Run(Function() Table.GetFields(CancellationToken.None)), Messages(Table))
            ' Each field is paired with its type. GBDAT is a Date and BETRG is a Number; the rest
            ' are Text.
            Assert.Equal({"PERNR:Text", "NACHN:Text", "VORNA:Text", "GBDAT:Date", "ORGEH:Text", "BETRG:Number"}, Table.Fields.Select(Function(f) f.FieldName & ":" & f.FieldType))

            ' Here the filter value is written in double quotes.
            Table.Filter = "ORGEH = ""SALES"""
            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                ' Two employees belong to SALES. Column trims their padded names.
                Assert.Equal({"Miller", "Rossi"}, Column(DT, "NACHN"))
                ' Unlike the API and OData imports, SAP values arrive typed, as Date and Decimal,
                ' and are not text.
                Assert.Equal(#1980-01-15#, DirectCast(DT.Rows(0)("GBDAT"), Date))
                Assert.Equal(4200D, DirectCast(DT.Rows(0)("BETRG"), Decimal))
            End Using

            ' A record wider than one 1024-character item comes in two items.
            Dim Notes = SapTable(Script, Conn, "ZDX_NOTES")
            ' At 1200 characters the record spans 1024 + 176, and the two items are joined back
            ' into one TEXT value.
            Using DT = Run(Function() Notes.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                Assert.Equal(1200, DT.Rows(0)("TEXT").ToString.Length)
                Assert.StartsWith("Long note", DT.Rows(0)("TEXT").ToString)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SapQuery_FieldsAndImport_TakeTheSelectListAndWhere()
        Using Server = StartServer("sap", SapPort, "--user SAPUSER --password Secret1")
            Dim Script = NewScript()
            ' The statement's select list, alias and WHERE decide both the fields and the rows.
            Dim Table = SapTable(Script, SapConnection(Script, "Secret1"), "SELECT PERNR, NACHN AS LASTNAME FROM ZDX_EMPLOYEE WHERE ORGEH = 'FIN'")

            Run(Function() Table.GetFields(CancellationToken.None))
            ' The alias LASTNAME replaces NACHN as the field name.
            Assert.Equal({"PERNR", "LASTNAME"}, Table.Fields.Select(Function(f) f.FieldName))

            Using DT = Run(Function() Table.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None))
                Assert.NotNull(DT)
                ' PERNR keeps its leading zeros because it is read as text.
                Assert.Equal({"00000002"}, Column(DT, "PERNR"))
                Assert.Equal({"Schmidt"}, Column(DT, "LASTNAME"))
            End Using
            ' The same statement is split over CRLF line breaks and must still give the same
            ' fields.
            Dim Lines = SapTable(Script, Table.SAPConn, "SELECT PERNR, NACHN AS LASTNAME FROM" & vbCrLf & "ZDX_EMPLOYEE WHERE" & vbCrLf & "ORGEH = 'FIN'")
            Run(Function() Lines.GetFields(CancellationToken.None))
            Assert.Equal({"PERNR", "LASTNAME"}, Lines.Fields.Select(Function(f) f.FieldName))
        End Using
    End Sub

    <Fact>
    Public Sub SapBatch_TheRecordingBecomesTheScriptAndItsFields()
        Using Server = StartServer("sap", SapPort, "--user SAPUSER --password Secret1")
            Dim Script = NewScript()
            ' The batch is created as a target, with the recording's name set.
            Dim Batch = CType(Script.AddToRegistry(New BLT_SAP_BATCH With {.BatchName = "ZDXEMP", .IsTarget = True}, BL_Project.EnumScenario.NewObject), BLT_SAP_BATCH)
            Batch.SAPConn = SapConnection(Script, "Secret1")

            ' What GetScript does once the recording's name is entered.
            Batch.SAPConn.Connect(False, "")
            ' The GET_FIELDS call for the recording fills SAPScriptNew with the recorded script.
            Run(Function() BL_SAP_Common.SAPSOAPAsync(Batch, _BLT_Table_BaseClass.EnumImportMode.GetFields, "SAP BATCH", "ZDXEMP", "GET_FIELDS", ""))
            Assert.StartsWith("TRANSACTION(ZDXEMP)", Batch.SAPScriptNew)
            ' A field of the recording appears in the script as a #[NAME]# placeholder.
            Assert.Contains("FIELD(ZDX_EMPLOYEE-NACHN,#[NACHN]#)", Batch.SAPScriptNew)

            ' After the script is filled, the batch's fields are the four recorded ones.
            Assert.True(Run(Function() Batch.GetFields(CancellationToken.None)), Messages(Batch))
            Assert.Equal({"PERNR", "NACHN", "VORNA", "ORGEH"}, Batch.Fields.Select(Function(f) f.FieldName))
        End Using
    End Sub

    <Fact>
    Public Sub SapTable_Import_ReportsTheServersMessagesAndARefusedLogon()
        Using Server = StartServer("sap", SapPort, "--user SAPUSER --password Secret1")
            Dim Script = NewScript()
            ' Both tables below run in one script, each with a connection of its own.
            Dim Missing = SapTable(Script, SapConnection(Script, "Secret1"), "ZDX_MISSING")
            Assert.Null(Run(Function() Missing.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)))
            Assert.Contains("Table ZDX_MISSING does not exist", Messages(Missing))
            ' Besides the server's own text, the messages include a count of the server's
            ' messages.
            Assert.Contains("User messages exist (1)", Messages(Missing))

            ' This connection differs only by its wrong password, so the logon is refused and
            ' Import returns Nothing.
            Dim Refused = SapTable(Script, SapConnection(Script, "wrong"), "ZDX_EMPLOYEE")
            Assert.Null(Run(Function() Refused.Import(_BLT_Table_BaseClass.EnumImportMode.ImportAll, CancellationToken.None)))
            Assert.Contains("SAP Communication Error", Messages(Refused))
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Exports read their rows from the internal SQL Server database, which no machine here runs: each
    ''' export gets as far as that read and reports it the way the code does.
    ''' </summary>
    <Fact>
    Public Sub Exports_GoAsFarAsTheInternalDatabase()
        Dim Port = FreePort()
        ' The OData stub takes a free port, while the SAP stub always uses SapPort.
        Using OData = StartServer("odata", Port, "--user sfadmin --password Pw1 --company ACME"),
              Sap = StartServer("sap", SapPort, "--user SAPUSER --password Secret1")
            Dim Script = NewScript()
            ' Setting SQLLocalDB as the internal data connection is what brings each export to the
            ' point of reading the internal database.
            Script.MyIntDataConn = New BLCI_SQLLocalDB With {.MyScript = Script}

            Dim V2 = ODataTable(Script, Port, "User")
            V2.IsTarget = True
            ' The export body is a template: #[userId]# marks where each row's userId goes, in the
            ' same placeholder form the SAP batch script uses.
            V2.URIOverride = "{ ""__metadata"":{ ""uri"":""User"", ""type"":""SFOData.User"" }, ""userId"": ""#[userId]#"" }"
            ' The V2 export returns False and reports an internal table error.
            Assert.False(Run(Function() V2.Export(_BLT_Table_BaseClass.EnumImportMode.ExportAll, CancellationToken.None)))
            Assert.Contains("Internal Table Error", Messages(V2))

            Dim Conn = SapConnection(Script, "Secret1")
            Dim Table = SapTable(Script, Conn, "ZDX_EMPLOYEE")
            Table.IsTarget = True
            ' The SAP export's result is not checked, only the two messages it leaves behind.
            Run(Function() Table.Export(_BLT_Table_BaseClass.EnumImportMode.ExportAll, CancellationToken.None))
            Assert.Contains("No Data is available to export", Messages(Table))
            Assert.Contains("Internal Table Error", Messages(Table))
        End Using
    End Sub

End Class
