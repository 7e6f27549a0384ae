' Moves data between a transfer table and an OData V4 service, in both directions. As a source, it
' downloads the service's $metadata, parses it into an Edm model, and uses that model to build
' field lists or an entity catalog. It also pages through JSON result sets and flattens them into
' a DataTable. As a target, it wraps every exported row in its own changeset inside multipart
' $batch requests of up to 90 rows, then maps each response part back to its row. The connection
' object supplies the base URL, path preface, token and headers, which GetURLBase and
' GetResourceURIFragment combine with Entity and URIOverride. ReadModelData caches the parsed
' model per metadata URI for all of these paths.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports Microsoft.OData.Edm
Imports Microsoft.OData.Edm.Vocabularies
Partial Public Class BLT_SuccessFactors_ODATAV4
    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "SuccessFactors ODATAV4"
    Public Const ConstObjectType As String = "DXTSFODATAV4"

    ''' <summary>
    ''' Chooses the verb and the $batch query used by ExportToWebRequest. Check forces NotApplicable
    ''' on source tables, and that value falls into the Case Else branches: a plain $batch with the
    ''' full Entity text as the request path.
    ''' </summary>
    Enum EnumODataV4UploadMethod
        NotApplicable
        Delete
        UpsertIncremental
        UpsertFullPurge
    End Enum

    <Browsable(False), JsonIgnore, XmlIgnore> Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False), JsonIgnore> Overrides ReadOnly Property TypeName As String = ConstTypeName

    <Browsable(False), JsonIgnore> Overrides ReadOnly Property Version As String = "2016/001"


    <Browsable(False), XmlIgnore, JsonIgnore> Overrides ReadOnly Property IconName As Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' Each instance loads its own copy of the resource image when it is constructed.
    ''' </summary>
    Private _image As Image = My.Resources.SDResources.Successfactors

    <Category("SuccessFactors ODATAV4")>
    <Description("DX Connection to the OData Service. Use Dropdown to select or change DX Connections."),
      DisplayName("DX Connection"), Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    <JsonIgnore>
    Public Property ODATAConnection As BLC_SuccessFactors_ODATAV4
        Set(value As BLC_SuccessFactors_ODATAV4)
            ' The new and the previous connection are both handed over before the backing field is
            ' replaced, so the old value must still be in _ODATAConnection at this point.
            UpdateMyChildsParents(value, _ODATAConnection)
            _ODATAConnection = value
        End Set
        Get
            Return _ODATAConnection
        End Get
    End Property

    Private _ODATAConnection As BLC_SuccessFactors_ODATAV4

    ''' <summary>
    ''' Has two roles. For sources it is the query text handed to GetResourceURIFragment. For
    ''' targets it is the JSON body inserted into every changeset, where #[Field]# placeholders
    ''' stand for row values; GetScript writes this template and GetFields scans it for field
    ''' variables.
    ''' </summary>
    <Category("SuccessFactors ODATAV4")>
    <Description("For Source tables, this string either overrides or appends the automatically generated URI. (Use ? as the first character to indicate complete override). For Target Tables, this is the JSon script used for the upload")>
    <DisplayName("Additional OData Instructions")>
    <Editor(GetType(DXLanguageODataURL), GetType(Drawing.Design.UITypeEditor))>
    Property URIOverride As String

    ''' <summary>
    ''' Alias with no storage of its own: reads and writes go straight to URIOverride, so both names
    ''' always hold the same text.
    ''' </summary>
    <Category("SuccessFactors ODATAV4")>
    <Description("For Importing, this string overrides or appends the automatically generated URI. For Exports, this is a payload that can be parametrized with fields (#[fdfdf])")>
    <DisplayName("OData Atom Override")>
    <Editor(GetType(DXLanguageODataAtom), GetType(Drawing.Design.UITypeEditor))>
    <Browsable(False)>
    Property ATOM As String
        Get
            Return URIOverride
        End Get
        Set(value As String)
            URIOverride = value
        End Set
    End Property

    <Category("SuccessFactors ODATAV4")>
    <Description("This is the final URI that is generated from the Entity, Filters, Included Fields, Navigations, and the Additional Instructions ")>
    <XmlIgnore, JsonIgnore>
    <Browsable(True)>
    <DisplayName("Generated Final Uri")>
    Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' Targets build the fragment in ExportAll mode and sources in GetFields mode. The
            ' result is unescaped for display, so the %3A that GetResourceURIFragment puts in
            ' place of colons shows again as ':'.
            Dim FinalUri = BL_WebServices_Common.URLHelper(GetURLBase, GetResourceURIFragment(If(IsTarget, EnumImportMode.ExportAll, EnumImportMode.GetFields)))
            Return Uri.UnescapeDataString(DXC.NZ(FinalUri, ""))
        End Get
    End Property

    <Category("SuccessFactors ODATAV4")>
    <Description("The base object for the query (e.g. EmpJob). If the connection is set up, the drop down will contain all the Entities available in the SuccessFactor system. Asterisk may be used to search for patterns: e.g. '*User', 'Job*', or '*USA*' ")>
    <DisplayName("EntitySet")>
    <TypeConverter(GetType(V_PropertyGridCombo_SuccessFactors_ODATAV4_DropDowns))>
    Public Property Entity As String

    <Category("SuccessFactors ODATAV4")>
    <Description("How OData will upload the data:  Upsert with Incremental will not delete the existing records first, but just update or insert new records.  Upsert with Full Purge will first delete the records and then insert the items")>
    <DisplayName("Odata Upload Operation")>
    Public Property OdataUploadMethod As EnumODataV4UploadMethod = EnumODataV4UploadMethod.UpsertIncremental


    <DebuggerStepThrough>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' Source tables never upload, so the upload method is reset before the base check runs.
        ' Checking a table therefore also writes this property.
        If IsTarget = False Then OdataUploadMethod = BLT_SuccessFactors_ODATAV4.EnumODataV4UploadMethod.NotApplicable
        If Await MyBase.Check(p_DeepCheck) = False Then Return False
        Return True
    End Function

    <DebuggerStepThrough>
    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)

        ' There is nothing to ask the user, so the wizard always completes successfully.
        Return Await Task.FromResult(True)
    End Function

    Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        ' The new connection goes through the ODATAConnection setter so parent links are updated,
        ' and that same instance is returned.
        ODATAConnection = New BLC_SuccessFactors_ODATAV4
        Return ODATAConnection
    End Function

    ''' <summary>
    ''' Base-class view of ODATAConnection. Setting it converts to the typed connection class, so a
    ''' value of another connection class fails the conversion at run time.
    ''' </summary>
    <XmlIgnore, JsonIgnore, Browsable(False)>
    Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return ODATAConnection
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ODATAConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Source fields come from the connection's metadata model; target fields come from the
    ''' placeholders in the upload script (see GetFields).
    ''' </summary>
    <XmlIgnore, Browsable(False)>
    Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromConnection
    <XmlIgnore, Browsable(False)>
    Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromScript

    ''' <summary>
    ''' One client per table instance, reused for the metadata and data GET requests. Its timeout is
    ''' read from the script worker setting when the instance is constructed; headers are added to
    ''' each request rather than as client defaults.
    ''' </summary>
    Private _HTTPCLient As New HttpClient With {.Timeout = New TimeSpan(0, 0, DX.ScriptWorker.ConnectionTimeOutInSeconds)}

    Public Sub New()
        ObjectName = "New " & TypeName
    End Sub

    ''' <summary>
    ''' Builds a default upload script for a target. It asks for an entity name, reads that entity's
    ''' fields from the metadata model, and writes a JSON object template into URIOverride.
    ''' </summary>
    Public Overrides Async Function GetScript() As Task(Of Boolean)
        ' The metadata can only be fetched once a connection exists and passes a non-deep check.
        If GenericConnection Is Nothing OrElse Await GenericConnection.Check(False) = False Then
            DXstatus.Add(C_Message.Level.xWarning, "To retrieve the Script, please set up the Connection first", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End If

        ' The current Entity is offered as the default. InputBox returns an empty string on
        ' Cancel, so cancelling ends here without changing the script.
        Dim ScriptEntity As String = InputBox("Enter the OData Target Entity Name", "Defaulting Odata Script", Entity)
        If ScriptEntity.Trim = "" Then Return False
        Dim Mytable As List(Of BLF_Field) = Nothing
        Try
            ' The timeout token covers only the metadata read. Any failure is rethrown to the
            ' caller unchanged.
            Using CT = DX.GetCT(DX.CancellationTimeOut.Connection)
                Mytable = Await GetTargetTableFields(ScriptEntity, EnumImportMode.GetFields, CT.Token)
            End Using
        Catch ex As Exception
            Throw
        Finally
        End Try

        Dim OdataContent As New List(Of String)

        ' Nothing means the entity is absent from the model or the model could not be read; the
        ' existing script is left untouched.
        If Mytable Is Nothing = True Then Return False

        ' First element of the template: a __metadata object whose uri is the entity name and
        ' whose type is that name after the "SFOData." prefix.
        OdataContent.Add($" {{ ""__metadata"":{{ ""uri"":""{ScriptEntity}"", ""type"":""SFOData.{ScriptEntity}""  }}")

        ' The name typed at the prompt is parsed as a URI, so a $select in it (for example
        ' "User?$select=userId") marks those fields as included. Only they are used then; without
        ' a $select every field is a candidate.
        Dim IncludeAllFields As Boolean
        If Mytable.Any(Function(x) x.Include = True) = True Then
            IncludeAllFields = False
        Else
            IncludeAllFields = True
        End If

        ' A field qualifies only if its annotation text, built in EntityToDXField as "name:value"
        ' pairs, contains an annotation named upsertable with the value true.
        For Each MyField In Mytable.Where(Function(x) (IncludeAllFields Or x.Include) And DXC.NZ(x.AdditionalInformation, "").Contains("upsertable:true"))
            OdataContent.Add($"   ""{MyField.FieldName}"": ""#[{MyField.FieldName}]#"" ")
        Next
        ' Example: entity User, where userId is upsertable and name is not, gives
        ' {"__metadata":{...},"userId": "#[userId]#" }, with each element on its own line.
        URIOverride = String.Join("," & vbCrLf, OdataContent) & "}"
        Return True
    End Function

    Public Overrides Sub PrepareForMaintenance()
        ' Loads the dropdown values; this returns without waiting for them. It starts on the caller,
        ' which holds the table's lock while it is maintained (VT_Edit_Table), so the lock
        ' InitializeValuesAsync takes is granted (a background task would be refused it).
        Dim Loading As Task = V_PropertyGridCombo_SuccessFactors_ODATAV4_DropDowns.InitializeValuesAsync(Me)
    End Sub

    ''' <summary>
    ''' For targets, the fields are the placeholders found in the upload script and not the service
    ''' model. Sources use the base implementation.
    ''' </summary>
    <DebuggerStepThrough>
    Public Overrides Async Function GetFields(CT As CancellationToken) As Task(Of Boolean)

        If IsTarget Then
            ' With no connection the method returns False without logging a message.
            If ODATAConnection Is Nothing Then Return False
            Await ODATAConnection.GetToken(Me)
            Dim ObjectLock As IDisposable = Nothing
            ' The lock is keyed by the current task id, or by an empty Guid when no task id is
            ' set. The token is fetched before the lock is requested.
            Dim IsLocked = LockManagement.LockObject(Me, ObjectLock, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
            If Not IsLocked Then
                DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Try
                ' The configuration timestamp is stored in UTC.
                ConfigLastChanged = Now.ToUniversalTime
                Dim Mytable As New DataTable
                ' Fills the table's columns from the field variables found in URIOverride; the
                ' table gets no rows.
                DXLangDXFieldVariables.GetFieldVariables(URIOverride, Me, Mytable)
                ' An empty result is logged but does not stop the method: the base field update
                ' still runs with a table that has no columns.
                If Mytable.Columns.Count = 0 Then
                    DXstatus.Add(C_Message.Level.xError, "Unable to find fields in Odata Script", C_Message.InteractionLevel.TechnicalSilent)
                End If
                ' Base overload that turns the table's columns into the step's field list.
                Dim FieldsStatus = Await GetFields(Mytable, CT)
                ' The status column is looked up by its type and not by its name, so a status
                ' field that has been renamed is not added a second time.
                If Fields.Any(Function(x) x.FieldType = "Upload Status") = False Then
                    Fields.Add(New BLF_Field With {.FieldName = "Export Status", .FieldLength = 0, .FieldType = "Upload Status", .Include = True})
                End If
                Return FieldsStatus
            Catch ex As Exception
                DXstatus.Add(C_Message.Level.xError, "Error during finding fields in Odata Script", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                ' The lock is released whether the field update succeeds, returns normally or
                ' throws.
                ObjectLock.Dispose()
            End Try
        End If

        Return Await MyBase.GetFields(CT)

    End Function
    ''' <summary>
    ''' Callers receive Nothing both when the connection is missing and when any step fails; only
    ''' the logged messages tell the two apart.
    ''' </summary>
    <DebuggerStepThrough>
    Overrides Async Function Import(p_Mode As EnumImportMode, CT As CancellationToken) As Task(Of DataTable)

        Try
            If ODATAConnection Is Nothing Then
                DXstatus.Add(C_Message.Level.xError, "OData Connection is missing", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return Nothing
            End If
            Await ODATAConnection.GetToken(Me)
            ' ReadOData decides from Entity and the mode whether to return the entity catalog,
            ' field definitions or data rows.
            Dim ic = Await ReadOData(p_Mode, CT)
            Return ic
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to import Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' There is no null check on the connection here: a missing connection raises inside the Try,
    ''' is logged, and the method returns False.
    ''' </summary>
    <DebuggerStepThrough>
    Overrides Async Function Export(p_mode As EnumImportMode, CT As CancellationToken) As Task(Of Boolean)

        Try
            Await ODATAConnection.GetToken(Me)
            ' The service root comes from the connection's URL after it passes through DXCP.
            Return Await ExportToWebRequest(p_mode, DXCP(ODATAConnection.SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly), CT)

        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Unable to Import Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the entity sets of the service for the EntitySet drop-down, filtered by any '*'
    ''' pattern in Entity. The filter ignores case because both sides are upper-cased.
    ''' </summary>
    <DebuggerStepThrough>
    Public Async Function GetListOfTables(CT As CancellationToken) As Task(Of List(Of String))
        Dim Coll As New List(Of String)
        Try
            If Coll Is Nothing OrElse Coll.Count = 0 Then
                Using DT = Await ReadOData(EnumImportMode.CheckOnly, CT)
                    If DT Is Nothing = False Then

                        ' The names come from the "Entity Name" column of the catalog read in
                        ' CheckOnly mode. They are sorted, de-duplicated while keeping the sort
                        ' order, and each one is prefixed with the path that GetEntityPath returns
                        ' for Entity.
                        Coll.AddRange(DT.Rows.OfType(Of DataRow).Select(Function(x) x.Item("Entity Name").ToString).ToList.OrderBy(Function(x) x).Distinct.Select(Function(x) BLD_ODataParts.GetEntityPath(Entity) & x))

                    End If
                End Using
            End If
        Catch ex As Exception
            ' Any read failure returns Nothing instead of an empty list.
            DXstatus.Add(C_Message.Level.xError, "Could not Import MetaData", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        Finally
        End Try

        ' An Entity without '*' returns the whole catalog.
        If DXC.NZ(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").Contains("*"c) = False Then Return Coll

        ' "*USA*" keeps names containing USA, "*User" keeps names ending in User, and "Job*" keeps
        ' names starting with Job. The prefix from GetEntityPath is part of the compared name.
        If DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).StartsWith("*"c) And DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).EndsWith("*"c) Then
            Return Coll.Where(Function(x) UCase(x).Contains(UCase(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).Trim("*"c)))).ToList
        End If
        If DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).StartsWith("*"c) Then
            Return Coll.Where(Function(x) UCase(x).EndsWith(UCase(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).TrimStart("*"c)))).ToList
        End If
        If DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).EndsWith("*"c) Then
            Return Coll.Where(Function(x) UCase(x).StartsWith(UCase(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).TrimEnd("*"c)))).ToList
        End If

        ' A '*' that is neither the first nor the last character matches none of the rules above,
        ' so the method returns Nothing.
        Return Nothing

    End Function
    ''' <summary>
    ''' Sends the rows from GetData to the service as multipart $batch requests. Every row becomes
    ''' one changeset holding the resolved script as its body, and each response is mapped back to
    ''' row identifiers in UploadStatus.
    ''' </summary>
    <DebuggerStepThrough>
    Public Async Function ExportToWebRequest(p_mode As EnumImportMode, SFURL As String, CT As CancellationToken) As Task(Of Boolean)

        Dim BatchBoundary As String = ""
        Dim BatchCount As Integer = 0
        Dim RecordCount As Integer = 0
        Dim RequestMethod As HttpMethod = HttpMethod.Post
        Dim BatchCommand As String
        ' Delete sends DELETE parts to plain $batch. Both upserts send POST parts and ask for
        ' upsert response details; the full-purge variant also passes purgeType=full.
        Select Case OdataUploadMethod
            Case EnumODataV4UploadMethod.Delete
                RequestMethod = HttpMethod.Delete
                BatchCommand = "$batch"
            Case EnumODataV4UploadMethod.UpsertFullPurge
                BatchCommand = "$batch?enableUpsertResponseExtensionInChangeset=true&purgeType=full"
            Case EnumODataV4UploadMethod.UpsertIncremental
                BatchCommand = "$batch?enableUpsertResponseExtensionInChangeset=true"
            Case Else
                BatchCommand = "$batch"
        End Select
        ' The batch endpoint is the service URL, then the connection preface, then the batch
        ' command.
        Dim BatchURL = BL_WebServices_Common.URLHelper(SFURL, DXCP(ODATAConnection.Preface, DXStatement.ResolutionDepth.DXStatementsOnly), BatchCommand)

        Using ExportTable As DataTable = Await GetData(p_mode)
            Dim BatchLines As New List(Of String)
            ' A separate client is created for each export. The connection headers are set as its
            ' defaults, so every batch request carries them.
            Using Client As New HttpClient With {.BaseAddress = New Uri(BL_WebServices_Common.URLHelper(SFURL, DXCP(ODATAConnection.Preface, DXStatement.ResolutionDepth.DXStatementsOnly)))}
                Dim Headers = Await ODATAConnection.GetWebHeaders(Me)
                For Each Header In Headers
                    Client.DefaultRequestHeaders.Add(Header.Item1, Header.Item2)
                Next
                Client.Timeout = New TimeSpan(0, 0, DX.ScriptWorker.ConnectionTimeOutInSeconds)

                ' Identifiers are 1-based row numbers given in row order. ProcessResponse numbers
                ' the response parts the same way, which ties each result to its row.
                Using UploadStatus = Await BL_UploadStatus.Init(Me, BL_UploadStatus.EnumLoggingMode.WithIdentifier)
                    Try
                        For Each Row As DataRow In ExportTable.Rows
                            ' The row is made current before its body is resolved further down.
                            DXstatus.CurrentDataRow = Row
                            BatchCount += 1
                            RecordCount += 1
                            ' A new boundary is made at the start of each batch, and the lines of
                            ' the previous batch are cleared.
                            If BatchCount = 1 Then
                                BatchBoundary = "batch_" & Guid.NewGuid().ToString()
                                BatchLines.Clear()
                            End If
                            BatchLines.Add("--" & BatchBoundary)
                            Dim ChangesetID = Guid.NewGuid().ToString()
                            UploadStatus.AddIdentifier(Row, RecordCount.ToString)

                            Dim EntityPath As String = Nothing
                            Dim EntityQuery As String = Nothing
                            ' Entity is split at '?' into a path and a query. Example:
                            ' "EmpJob?$format=json" gives the path EmpJob and the query
                            ' $format=json.
                            Dim EntityParts = DXC.NZ(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").Split("?")
                            If EntityParts.Length > 0 Then EntityPath = EntityParts(0)
                            If EntityParts.Length > 1 Then EntityQuery = EntityParts(1)
                            ' Delete keeps the path without its query. Incremental upsert turns
                            ' the example above into "upsert?$format=json", and full purge into
                            ' "upsert?purgeType=full&$format=json". NotApplicable sends the whole
                            ' Entity text.
                            Select Case OdataUploadMethod
                                Case EnumODataV4UploadMethod.Delete
                                Case EnumODataV4UploadMethod.UpsertFullPurge
                                    EntityPath = "upsert?purgeType=full" & If(EntityQuery IsNot Nothing, $"&{EntityQuery}", "")
                                Case EnumODataV4UploadMethod.UpsertIncremental
                                    EntityPath = "upsert" & If(EntityQuery IsNot Nothing, $"?{EntityQuery}", "")
                                Case Else
                                    EntityPath = DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly)
                            End Select

                            ' Every row gets its own changeset boundary, so each row is a separate
                            ' change unit within the batch.
                            Dim ChangesetBoundary = "changeset_" & ChangesetID
                            BatchLines.Add("Content-Type: multipart/mixed; boundary=" & ChangesetBoundary)
                            BatchLines.Add("")
                            BatchLines.Add("--" & ChangesetBoundary)
                            BatchLines.Add("Content-Transfer-Encoding: binary")
                            BatchLines.Add("Content-Type: application/http")
                            BatchLines.Add("")
                            ' HttpMethod.ToString yields the verb text, POST or DELETE, used in
                            ' the embedded request line.
                            BatchLines.Add($"{RequestMethod} {EntityPath} HTTP/1.1")
                            BatchLines.Add("Content-Type: application/json; charset=utf-8")
                            BatchLines.Add("accept: application/json")
                            BatchLines.Add("")
                            ' The body is the script resolved at the deepest level, which includes
                            ' secure properties.
                            BatchLines.Add(DXCP(URIOverride, DXStatement.ResolutionDepth.AllIncludingSecureProperties))
                            BatchLines.Add("--" & ChangesetBoundary & "--")
                            BatchLines.Add("")
                            BatchLines.Add("")

                            ' A batch is sent every 90 rows and once more at the last row.
                            ' Example: with 200 rows, batches go out after rows 90, 180 and 200.
                            ' An empty table sends nothing, but the status is still saved.
                            If BatchCount = 90 Or RecordCount = ExportTable.Rows.Count Then
                                ' RecordCount - BatchCount is the number of the row just before this
                                ' batch.
                                Dim BatchStart = RecordCount - BatchCount
                                BatchCount = 0
                                Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Exporting {RecordCount} out of {ExportTable.Rows.Count}", False)
                                ' The closing boundary ends the batch body that was opened at its
                                ' first row.
                                BatchLines.Add("--" & BatchBoundary & "--")
                                Using Content As New StringContent(String.Join(vbCrLf, BatchLines), Encoding.UTF8)
                                    ' The boundary is quoted in the Content-Type header and has to
                                    ' match the "--" lines written into the body.
                                    Content.Headers.ContentType = MediaTypeHeaderValue.Parse($"multipart/mixed; boundary=""{BatchBoundary}""")
                                    ' Both upload methods POST the batch itself; the DELETE verb
                                    ' only appears inside each changeset.
                                    Select Case RequestMethod
                                        Case HttpMethod.Delete
                                            Using Response = Await Client.PostAsync(BatchURL, Content, CT)
                                                ProcessResponse(Response, UploadStatus, BatchStart)
                                            End Using
                                        Case HttpMethod.Post
                                            Using Response = Await Client.PostAsync(BatchURL, Content, CT)
                                                ProcessResponse(Response, UploadStatus, BatchStart)
                                            End Using
                                    End Select
                                End Using
                            End If
                        Next
                    Catch ex As HttpRequestException
                        ' Any failure stops the loop. Rows from batches already sent keep their
                        ' results, and the status save below still runs. An inner WebException
                        ' status of 14 gets the "took too long" message; every other case logs one
                        ' end-user message and two technical messages.
                        Dim StatusCode As Integer? = TryCast(ex.InnerException, System.Net.WebException)?.Status
                        If StatusCode = 14 Then
                            DXstatus.Add(C_Message.Level.xError, "Web Request took too long to complete ", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                        Else
                            DXstatus.Add(C_Message.Level.xError, "Web Request could not be completed", C_Message.InteractionLevel.EndUser)
                            DXstatus.Add(C_Message.Level.xError, "Web Request could not be completed " & ex.ToString, ex.InnerException?.Message, C_Message.InteractionLevel.TechnicalSilent)
                            DXstatus.Add(C_Message.Level.xError, "Could not Export Data " & ex.Message, ex.InnerException?.Message, C_Message.InteractionLevel.TechnicalSilent)
                        End If
                    Catch ex As Exception
                        DXstatus.Add(C_Message.Level.xError, "OData Communication Error " & ex.ToString, ex.InnerException?.Message, C_Message.InteractionLevel.EndUser)
                        DXstatus.Add(C_Message.Level.xError, "OData Communication Error " & ex.ToString, ex.InnerException?.Message, C_Message.InteractionLevel.TechnicalSilent)
                    End Try

                    ' The return value is the outcome of saving the upload status, not of the HTTP
                    ' calls.
                    Return Await UploadStatus.SaveToTableOrLog(CT)
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Logs an overall message from the HTTP status, then splits the response body into one record
    ''' per changeset and attaches each one to its row's identifier. The method always returns True.
    ''' </summary>
    Private Function ProcessResponse(Response As HttpResponseMessage, UploadStatus As BL_UploadStatus, startCounter As Integer) As Boolean

        Select Case Response.StatusCode
            Case HttpStatusCode.OK, HttpStatusCode.Created, HttpStatusCode.Accepted
                DXstatus.Add(C_Message.Level.xInformation, "Exporting to the Web - Export finished Successfully", C_Message.InteractionLevel.EndUser)
            Case Else
                DXstatus.Add(C_Message.Level.xError, $"{GenericConnection.ObjectName} ended with status:{Response.StatusCode} {Response.ReasonPhrase}", C_Message.InteractionLevel.EndUser)

        End Select
        ' The body is read synchronously, whatever the status code was.
        Using ResponseStream = New StreamReader(Response.Content.ReadAsStream)
            Dim ALlString = ResponseStream.ReadToEnd()
            Dim iRecord As Integer = startCounter
            Dim atLeastOneIncorrectFound As Boolean
            Dim ARecord As String = Nothing
            Dim RecordCollection As New List(Of KeyValuePair(Of String, String))
            ' A multipart response is recognised by its "--batch_" boundary. Any other body is
            ' stored in full against identifier "1".
            If ALlString.Contains("--batch_") Then

                Using SR As New StringReader(ALlString)
                    Do
                        Dim line = SR.ReadLine()
                        If line Is Nothing Then Exit Do
                        ' Each batch boundary line closes the record collected since the previous
                        ' boundary. Records are numbered on from startCounter, the rows of the
                        ' earlier batches, so they match the identifiers given to the rows.
                        If line.StartsWith("--batch_") Then
                            'Last batch must be processed Here
                            If ARecord IsNot Nothing Then
                                RecordCollection.Add(New KeyValuePair(Of String, String)(iRecord.ToString, ARecord))
                                ' A part counts as successful only if it contains the exact text
                                ' "status" : "OK", with these spaces and the trailing comma; any
                                ' other formatting is reported as a failure.
                                If ARecord.Contains("""status"" : ""OK"",") = False Then atLeastOneIncorrectFound = True

                            End If

                            ' The closing boundary ends with "--". The part before it has just
                            ' been stored, so reading stops here.
                            If line.EndsWith("--") Then
                                Exit Do
                            End If
                            ARecord = Nothing
                            ' The first boundary only moves the counter forward, because no part
                            ' has been collected yet. Example: with startCounter 90, the first
                            ' part is stored as 91 and the next as 92.
                            iRecord += 1
                        End If

                        ' Only non-empty lines whose first non-blank character is {, }, [, ] or "
                        ' are kept, which drops the part headers and the HTTP status lines. The
                        ' kept lines are joined with no separator.
                        If line > "" Then
                            If "{}""[]".Contains(line.Trim.Chars(0)) Then
                                ARecord = ARecord & line
                            End If
                        End If
                    Loop

                    If atLeastOneIncorrectFound Then DXstatus.Add(C_Message.Level.xError, $"{GenericConnection.ObjectName} has at least one entry that was not successful", C_Message.InteractionLevel.EndUser)
                End Using
            Else
                RecordCollection.Add(New KeyValuePair(Of String, String)("1", ALlString))

            End If
            ' Each collected part is attached to its identifier, whether or not it succeeded.
            For Each RC In RecordCollection
                UploadStatus.AddMessageByIdentifier(RC.Key, RC.Value)

            Next
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Looks for an Atom next-page link. It returns the href only when the document's last node is
    ''' a feed whose last child is a link with rel="next"; otherwise it returns Nothing.
    ''' </summary>
    Private Shared Function GetNextURLfromXML(XMLDOC As XmlDocument) As String
        Dim NextURL As String = Nothing

        If XMLDOC.LastChild.Name = "feed" Then
            If XMLDOC.LastChild.LastChild.Name = "link" Then
                If XMLDOC.LastChild.LastChild.Attributes.GetNamedItem("rel").Value = "next" Then
                    NextURL = XMLDOC.LastChild.LastChild.Attributes.GetNamedItem("href").Value
                End If
            End If
        End If
        Return NextURL
    End Function

    ''' <summary>
    ''' This URI and the model below form one cache. The model is reused for as long as the computed
    ''' metadata URI stays the same. Neither property is serialized.
    ''' </summary>
    <JsonIgnore, XmlIgnore>
    Private Property CachedRootURL As String

    <JsonIgnore, XmlIgnore>
    Private Property CachedMModel As IEdmModel

    ''' <summary>
    ''' The entity name is treated as a URI, so any $select or $expand in it shapes the returned
    ''' fields.
    ''' </summary>
    <DebuggerStepThrough>
    Public Async Function GetTargetTableFields(TargetEntity As String, p_mode As EnumImportMode, CT As CancellationToken) As Task(Of List(Of BLF_Field))
        Dim EntityURI = TargetEntity
        Dim MyEntityModel = Await ReadModelData(p_mode, CT)
        Dim MyFields = GetFieldsFromModel(MyEntityModel, EntityURI)
        Return MyFields
    End Function

    <DebuggerStepThrough>
    Public Async Function ReadOData(p_mode As EnumImportMode, CT As CancellationToken) As Task(Of DataTable)

        ' The cases are tested in order. An Entity containing $metadata anywhere returns the
        ' entity catalog; GetFields mode builds field definitions; CheckOnly also returns the
        ' catalog; everything else reads data rows.
        Select Case True
            Case DXC.NZ(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").Contains("$metadata", StringComparison.InvariantCultureIgnoreCase)
                Dim MyEntityModel = Await ReadModelData(p_mode, CT)
                If MyEntityModel Is Nothing Then Return Nothing
                Dim MetadataList = GetSimpleMetadataFromModel(MyEntityModel)
                Return ConvertOdataListDictoDatatable(MetadataList)
            ' In this mode the fields are stored on the table through the base GetFields overload,
            ' and the caller always receives Nothing.
            Case p_mode = EnumImportMode.GetFields
                Dim MyEntityModel = Await ReadModelData(p_mode, CT)
                Dim ResourceRelativeURI = GetResourceURIFragment(p_mode)
                Dim MyFields = GetFieldsFromModel(MyEntityModel, ResourceRelativeURI)
                If MyFields Is Nothing Then Return Nothing
                Await GetFields(MyFields, False, CT)
                Return Nothing
            ' CheckOnly is the mode GetListOfTables uses to obtain the catalog with its "Entity
            ' Name" column.
            Case p_mode = EnumImportMode.CheckOnly OrElse (DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly).StartsWith("$metadata", StringComparison.InvariantCultureIgnoreCase))
                Dim MyEntityModel = Await ReadModelData(p_mode, CT)
                If MyEntityModel Is Nothing Then Return Nothing
                Dim MetadataList = GetSimpleMetadataFromModel(MyEntityModel)
                Return ConvertOdataListDictoDatatable(MetadataList)
            Case Else
                ' Data rows are paged in as dictionaries and then flattened into a table.
                Dim MyList = Await GetOdataIntoList(p_mode, CT)
                Return ConvertOdataListDictoDatatable(MyList)
        End Select
    End Function

    ''' <summary>
    ''' Everything in Entity before the last '/' is treated as a service path. Example: Entity
    ''' "a/b/EmpJob" gives service URL + preface + "a/b". A single segment adds nothing after the
    ''' preface, and a missing connection returns Nothing.
    ''' </summary>
    Public Function GetURLBase() As String
        If ODATAConnection Is Nothing Then Return Nothing
        Dim x = DXC.NZ(DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly), "").Split("/")
        Dim files As String = ""
        If x IsNot Nothing AndAlso x.Length > 1 Then files = String.Join("/", x.SkipLast(1))
        Dim MyUrl = BL_WebServices_Common.URLHelper(DXCP(ODATAConnection.SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly), DXCP(ODATAConnection.Preface, DXStatement.ResolutionDepth.DXStatementsOnly), files)
        Return MyUrl
    End Function
    Public Function GetResourceURIFragment(p_mode As EnumImportMode) As String
        ' The relative resource and query come from URIOverride and Entity after both pass through
        ' DXCP, using the mode given.
        Dim RelURI = BLD_ODataParts.GetOdataResourceAndQuery(Me, p_mode, DXCP(URIOverride, DXStatement.ResolutionDepth.DXStatementsOnly), DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly))
        If RelURI Is Nothing Then Return Nothing
        ' Colons are percent-encoded in the whole fragment. Example: a filter value "a:b" becomes
        ' "a%3Ab".
        Return RelURI.Replace(":", "%3A")
    End Function

    <DebuggerStepThrough>
    Public Async Function ReadModelData(p_mode As EnumImportMode, CT As CancellationToken) As Task(Of IEdmModel)

        ' The metadata document is read at the same base as the data, so the path segments in
        ' Entity affect which model is loaded.
        Dim ModelURI = BL_WebServices_Common.URLHelper(GetURLBase, "$metadata")

        ' Cache hit: no request is made while the metadata URI is unchanged.
        If CachedRootURL IsNot Nothing AndAlso ModelURI = CachedRootURL Then Return CachedMModel
        Try
            Using Request As New HttpRequestMessage()
                Request.Method = HttpMethod.Get
                Request.RequestUri = New Uri(ModelURI)
                Dim Headers = Await ODATAConnection.GetWebHeaders(Me)
                For Each Header In Headers
                    Request.Headers.Add(Header.Item1, Header.Item2)

                Next

                Using Response = Await _HTTPCLient.SendAsync(Request, CT)
                    ' A status other than 200 logs the reason and the body, then returns Nothing
                    ' and leaves the cache as it was.
                    If Response.StatusCode <> HttpStatusCode.OK Then
                        DXstatus.Add(C_Message.Level.xError, $"OData Error: {Response.ReasonPhrase}", C_Message.InteractionLevel.EndUser)
                        If Response.Content IsNot Nothing Then
                            Dim ErrorDetails = Await Response.Content.ReadAsStringAsync(CT)
                            DXstatus.Add(C_Message.Level.xError, $"OData response content: {ErrorDetails}", C_Message.InteractionLevel.TechnicalSilent)
                        End If
                        Return Nothing
                    End If
                    Response.EnsureSuccessStatusCode()
                    Dim ContentString As String = Await Response.Content.ReadAsStringAsync(CT)


                    Using SR As New StringReader(ContentString)
                        Using reader As XmlReader = XmlReader.Create(SR)
                            Dim settings As New Csdl.CsdlReaderSettings With {.IgnoreUnexpectedAttributesAndElements = True}
                            Dim csdlModel As IEdmModel = Nothing
                            Dim errors As IEnumerable(Of Microsoft.OData.Edm.Validation.EdmError) = Nothing
                            ' The cache is filled only when parsing succeeds. Parse errors are not
                            ' reported, and Nothing is returned further down.
                            If Csdl.CsdlReader.TryParse(reader, True, csdlModel, errors) = True Then
                                CachedMModel = csdlModel
                                CachedRootURL = ModelURI
                                Return csdlModel
                            End If
                        End Using
                    End Using


                End Using
            End Using
            Return Nothing
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, "Error Reading OData Model", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            ' Any exception clears the cache, so the next call fetches the metadata again.
            CachedMModel = Nothing
            CachedRootURL = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows paging links until the service stops sending one and gathers every record into one
    ''' list. Each page is expected as JSON with a d object that holds the results array and,
    ''' optionally, a __next URL.
    ''' </summary>
    <DebuggerStepThrough>
    Public Async Function GetOdataIntoList(p_mode As EnumImportMode, CT As CancellationToken) As Task(Of List(Of Dictionary(Of String, Object)))
        Dim OList As New List(Of Dictionary(Of String, Object))
        Dim NextDataUri = BL_WebServices_Common.URLHelper(GetURLBase, GetResourceURIFragment(p_mode))
        Do While NextDataUri IsNot Nothing And NextDataUri <> ""
            Using Request As New HttpRequestMessage()
                Request.Method = HttpMethod.Get
                Request.RequestUri = New Uri(NextDataUri)
                ' Headers are fetched again for each page, and the request goes through the shared
                ' client.
                Dim Headers = Await ODATAConnection.GetWebHeaders(Me)
                For Each Header In Headers
                    Request.Headers.Add(Header.Item1, Header.Item2)

                Next
                Using Response = Await _HTTPCLient.SendAsync(Request, HttpCompletionOption.ResponseContentRead, CT)
                    ' A failed page returns Nothing, so the pages already gathered are discarded.
                    If Response.StatusCode <> HttpStatusCode.OK Then
                        DXstatus.Add(C_Message.Level.xError, "OData Error", Await Response.Content.ReadAsStringAsync, C_Message.InteractionLevel.EndUser)
                        DXstatus.Add(C_Message.Level.xError, "OData Error", Response.ReasonPhrase, C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    End If
                    Response.EnsureSuccessStatusCode()
                    Dim ODataJson As String
                    Dim JsonMediaType As String
                    ODataJson = Await Response.Content.ReadAsStringAsync
                    JsonMediaType = Response.Content.Headers.ContentType.MediaType
                    Select Case JsonMediaType
                        ' A plain-text response becomes a single record under the key __result and
                        ' ends the paging.
                        Case "text/plain"
                            OList.Add(New Dictionary(Of String, Object) From {{"__result", ODataJson}})
                            Exit Do
                        Case Else
                            Dim OdataObject As JsonObject
                            OdataObject = JsonSerializer.Deserialize(Of JsonObject)(ODataJson)
                            Dim ResultArray As JsonArray
                            Dim NextDataUriValue As JsonNode
                            Dim Records As List(Of Dictionary(Of String, Object))
                            Try
                                ' A response without d/results raises here. The exception is
                                ' rethrown, and Import logs it.
                                ResultArray = OdataObject("d")("results").AsArray
                                Records = UnstructuredDataResolver.JsonArrayToListOfDictionaries(ResultArray)
                                OList.AddRange(Records)
                                NextDataUriValue = OdataObject("d")("__next")
                                ' A missing __next marks the last page.
                                If NextDataUriValue Is Nothing Then Exit Do
                                NextDataUri = NextDataUriValue.GetValue(Of String)
                            Catch ex As Exception

                                Throw
                            End Try

                    End Select


                End Using
            End Using
            ' Progress is reported after each page with the running record count.
            Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Imported {OList.Count}", False)
        Loop
        Return OList
    End Function

    ''' <summary>
    ''' Flattens the records into a DataTable. ResolveArray uses the field map built from the
    ''' current Fields. Because the list is passed ByRef, in the one-pass case the caller's variable
    ''' is replaced by the resolved list.
    ''' </summary>
    Public Function ConvertOdataListDictoDatatable(ByRef GlobalOObjects As List(Of Dictionary(Of String, Object))) As DataTable
        Dim dt As DataTable = Nothing


        Dim MapField As New Dictionary(Of String, BLF_Field)
        Try
            If Fields IsNot Nothing Then
                ' Two fields with the same name make ToDictionary throw. The outer handler logs
                ' this and the method returns Nothing.
                MapField = Fields.ToDictionary(Function(x) x.FieldName, Function(y) y)
            End If


            If GlobalOObjects Is Nothing Then Return Nothing
            Dim itemcount = GlobalOObjects.Count
            Select Case True
                ' An empty list gives an empty table with no columns, while a missing list gives
                ' Nothing.
                Case itemcount = 0
                    Return New DataTable
                Case itemcount > 0 And itemcount <= 100000
                    GlobalOObjects = UnstructuredDataResolver.ResolveArray(Nothing, GlobalOObjects, MapField)
                    Dim NewJson = JsonSerializer.Serialize(GlobalOObjects)
                    dt = UnstructuredDataResolver.ConvertJsonToDataTable(NewJson)
                ' Larger lists are converted in slices of 30000 and merged;
                ' MissingSchemaAction.Add keeps columns that only later slices contain. Example:
                ' 130000 records give slices starting at 0, 30000, 60000, 90000 and 120000, and
                ' the last slice shrinks to 10000.
                Case itemcount > 100000
                    Dim maxrecordsperbatch As Integer = 30000
                    Dim start = 0
                    dt = New DataTable
                    Try
                        While start < itemcount
                            If start + maxrecordsperbatch > itemcount Then maxrecordsperbatch = itemcount - start
                            Dim Mylist = GlobalOObjects.GetRange(start, maxrecordsperbatch)
                            Dim newarr = UnstructuredDataResolver.ResolveArray(Nothing, Mylist, MapField)
                            Dim NewJson = JsonSerializer.Serialize(newarr)
                            Dim TempDT As DataTable = Nothing
                            TempDT = UnstructuredDataResolver.ConvertJsonToDataTable(NewJson)
                            dt.AcceptChanges()
                            dt.Merge(TempDT, False, MissingSchemaAction.Add)
                            start += maxrecordsperbatch
                        End While
                    Catch ex As Exception
                        DXstatus.Add(C_Message.Level.xError, "Could not Import Data " + ex.Message, ex.Message, C_Message.InteractionLevel.TechnicalSilent)
                        If Debugger.IsAttached Then Stop
                    End Try
                Case Else
                    Return Nothing
            End Select

            Return dt
        Catch ex As Exception
            DXstatus.Add(C_Message.Level.xError, $"OData Connection Error {ex.Message} {ex.InnerException}", C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the entity catalog with one record per field of each entity set, or of the set whose
    ''' name is exactly EntityName. Entity-level annotation values are repeated on every field
    ''' record.
    ''' </summary>
    Shared Function GetSimpleMetadataFromModel(Model As IEdmModel, Optional EntityName As String = Nothing) As List(Of Dictionary(Of String, Object))
        Dim Output As New List(Of Dictionary(Of String, Object))
        For Each MyEntitySet In Model.EntityContainer.EntitySets.Where(Function(x) EntityName Is Nothing OrElse x.Name = EntityName)
            Dim EntityAnnotations = Model.DirectValueAnnotations(MyEntitySet)
            Dim alFields As List(Of BLF_Field)
            Try
                ' No table and empty navigation and select lists give only the declared properties
                ' and navigations of each set. Types are not coerced, so real types show.
                alFields = FieldsFromModel(Nothing, Model, MyEntitySet.EntityType, New List(Of String), New List(Of String), False)
            Catch ex As Exception
                ' A set whose fields cannot be read still appears, as a single placeholder record.
                Dim MyRecord As New Dictionary(Of String, Object)
                MyRecord.Add("Entity Name", MyEntitySet.Name)
                MyRecord.Add("Entity label", MyEntitySet.EntityType.FullName)
                MyRecord.Add("Field Name", "Unable to get fields")
                MyRecord.Add("Field Label", "")
                MyRecord.Add("Field Type", "")
                MyRecord.Add("Field is Key", "")
                Output.Add(MyRecord)
                Continue For
            End Try
            If alFields Is Nothing = True Then Continue For

            For Each MyField In alFields
                Dim MyRecord As New Dictionary(Of String, Object)
                MyRecord.Add("Entity Name", MyEntitySet.Name)
                For Each EntityAnnotation In EntityAnnotations
                    Select Case True
                        ' Annotations whose value is an Edm type are stored as "Entity <name>",
                        ' and the first one of each name is kept.
                        Case TypeOf EntityAnnotation.Value Is IEdmType
                            Try
                                If MyRecord.ContainsKey("Entity " & EntityAnnotation.Name) = False Then MyRecord.Add("Entity " & EntityAnnotation.Name, EntityAnnotation.Value)
                            Catch ex As Exception
                                MyRecord.Add("Entity " & EntityAnnotation.Name, "error: Unable to retrieve value of annotation")
                            End Try
                        Case Else


                            Try
                                Dim EvalList = EntityAnnotation.Value
                                ' Other annotations are read by reflection. The first immediate
                                ' annotation of the element holds XML text, which is parsed after
                                ' "sap:" is removed. Its tag texts are joined with commas into
                                ' "Entity Tags", and LongDescription becomes "Entity
                                ' Documentation". Later annotations overwrite earlier ones.
                                Dim EvalAttribute = EvalList.GetType().GetProperty("Element").GetValue(EvalList)
                                Dim AnnotationImmediate = EvalAttribute.GetType().GetProperty("ImmediateValueAnnotations").GetValue(EvalAttribute)
                                Dim SAP = CType(AnnotationImmediate, IEnumerable(Of Object)).ElementAtOrDefault(0)
                                Dim xapiText = CStr(SAP.GetType().GetProperty("Value").GetValue(SAP)).Replace("sap:", "")
                                Dim xDoc = XDocument.Parse(xapiText.ToString)
                                Dim ItemNames = xDoc.XPathEvaluate("//tag/text()")
                                Dim EntityAnnotationImmediate = CType(ItemNames, IEnumerable(Of Object)).AsEnumerable
                                Dim MyTags = String.Join(",", EntityAnnotationImmediate.Select(Function(x) x.ToString))
                                MyRecord("Entity Tags") = MyTags
                                Dim DescAnnotationImmediate = EvalAttribute.GetType().GetProperty("LongDescription").GetValue(EvalAttribute)
                                MyRecord("Entity Documentation") = DescAnnotationImmediate
                            Catch ex As Exception
                                ' If any reflection or parsing step fails, error texts are
                                ' recorded instead, but only where no value exists yet.
                                If Not MyRecord.ContainsKey("Entity Tags") Then MyRecord.Add("Entity Tags", "error: Unable to retrieve Entity tags")
                                If Not MyRecord.ContainsKey("Entity Documentation") Then MyRecord.Add("Entity Documentation", "Unable to retrieve documentation")
                            End Try
                    End Select
                Next

                MyRecord.Add("Field Name", MyField.FieldName)
                MyRecord.Add("Field Label", MyField.Caption)
                ' ExpandedArray must be replaced first. Otherwise the Array replacement would turn
                ' it into "ExpandedNavigation (1:Many)".
                MyRecord.Add("Field Type", MyField.FieldType.Replace("ExpandedArray", "Navigation (1:1)").Replace("Array", "Navigation (1:Many)"))
                MyRecord.Add("Field is Key", IIf(MyField.Key = True, "Key", ""))
                MyRecord.Add("Field Additional Information", MyField.AdditionalInformation)
                Output.Add(MyRecord)
                Continue For

            Next
        Next
        Return Output
    End Function

    ''' <summary>
    ''' Resolves the entity named in the URI and builds its fields, honouring $expand and $select.
    ''' Every field type is forced to Text. An unknown entity is logged and returns Nothing.
    ''' </summary>
    Public Function GetFieldsFromModel(Model As IEdmModel, URI As String) As List(Of BLF_Field)

        If Model Is Nothing Then Return Nothing
        Dim EntityName = BLD_ODataParts.GetEntityFromURI(URI)
        Dim ent As IEdmEntitySet = Model.EntityContainer.EntitySets.FirstOrDefault(Function(x) x.Name = EntityName)
        If ent Is Nothing Then
            DXstatus.Add(C_Message.Level.xError, $"Entity {EntityName} does not exist within the Metadata model", "", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If

        Dim NavList = BLD_ODataParts.GetElementsFromURI(URI, "$expand=")
        Dim SelectList = BLD_ODataParts.GetElementsFromURI(URI, "$select=")
        Dim alFields = FieldsFromModel(Me, Model, ent.EntityType, NavList, SelectList, True)
        Return alFields

    End Function

    ''' <summary>
    ''' Builds the fields of the main entity, then of every expansion path, naming nested fields by
    ''' their full path such as "empInfo/jobInfoNav/startDate". Fields named in the select list are
    ''' marked as included, and on duplicate names the first entry is kept.
    ''' </summary>
    Shared Function FieldsFromModel(MyTable As _BLT_Table_BaseClass, Model As IEdmModel, MainEntity As IEdmEntityType, NavList As List(Of String), SelectList As List(Of String), CoerceFieldTypeToString As Boolean) As List(Of BLF_Field)
        Dim FieldList As New List(Of BLF_Field)
        ' Properties and navigations of the main entity come first, so they win over any later
        ' entry with the same name.
        FieldList.AddRange(EntityToDXField(Model, Nothing, MainEntity, SelectList, CoerceFieldTypeToString))
        FieldList.AddRange(EntityNavsToDXField(Nothing, MainEntity, NavList))
        If SelectList IsNot Nothing Then
            For Each SelectedField In SelectList
                Dim DxField = FieldList.FirstOrDefault(Function(x) x.FieldName = SelectedField)
                If DxField IsNot Nothing Then DxField.Include = True
            Next
        End If
        Dim NavDone As New List(Of String)
        For Each Nav In NavList
            Dim ListOfNestedNav As New List(Of String)
            ListOfNestedNav.AddRange(Nav.Split("/"c))

            ' Each expansion path is walked one segment at a time from the main entity, and each
            ' segment moves to the target entity type of its navigation property.
            Dim CurrentEntity = MainEntity
            Dim depth As Integer = 0
            Dim EmptySelectdueToNav As Boolean = False
            For Each element In ListOfNestedNav
                Dim NavCurrent As String
                depth += 1
                Dim NavProp = CurrentEntity.DeclaredNavigationProperties.FirstOrDefault(Function(x) x.Name = element)
                If NavProp Is Nothing Then
                    ' A segment the model does not know stops the whole build with an exception.
                    Throw New Exception($"Unable to find entity for navigation '{element}' in the OdataModel ")
                End If
                NavCurrent = String.Join("/", ListOfNestedNav.Take(depth))
                If NavDone.Contains(NavCurrent) Then Continue For
                ' This is the collection-valued case, judged by the partner's target multiplicity. A
                ' navigation without a partner counts here, as it is an Array in EntityNavsToDXField.
                If NavProp.Partner Is Nothing OrElse Not (NavProp.Partner.TargetMultiplicity = EdmMultiplicity.One Or NavProp.Partner.TargetMultiplicity = EdmMultiplicity.ZeroOrOne) Then
                    If MyTable Is Nothing = False Then
                        If MyTable.Fields.Any(Function(x) x.FieldName = NavCurrent And x.FieldType = "ExpandedArray") = False Then
                            EmptySelectdueToNav = True
                        End If
                    End If
                End If
                CurrentEntity = NavProp.ToEntityType
            Next

            ' The expansion path itself becomes an included ExpandedArray field unless a field
            ' with that name exists already. Then the fields of the entity it ends on are added
            ' under the "Nav/" prefix.
            If FieldList.Any(Function(x) x.FieldName = Nav) = False Then FieldList.Add(New BLF_Field With {.FieldName = Nav, .Caption = Nav, .FieldType = "ExpandedArray", .Key = False, .Include = True, .FieldLength = 0, .Decimals = 0})
            FieldList.AddRange(EntityToDXField(Model, Nav & "/", CurrentEntity, SelectList, CoerceFieldTypeToString))
            FieldList.AddRange(EntityNavsToDXField(Nav & "/", CurrentEntity, NavList))
        Next
        FieldList = FieldList.GroupBy(Function(x) x.FieldName).Select(Function(y) y.First).ToList
        Return FieldList
    End Function

    ''' <summary>
    ''' Turns the declared structural properties of one entity into fields, with each name prefixed
    ''' by the navigation path. Keys are marked only on the main entity, where ParentNavigation is
    ''' Nothing.
    ''' </summary>
    Shared Function EntityToDXField(Model As IEdmModel, ParentNavigation As String, Ent As IEdmEntityType, SelectList As List(Of String), coerceFieldTypeToString As Boolean) As List(Of BLF_Field)
        Dim FieldList As New List(Of BLF_Field)
        Dim Keys As List(Of String)
        If ParentNavigation Is Nothing AndAlso Ent.DeclaredKey IsNot Nothing Then
            Keys = Ent.DeclaredKey.Select(Function(x) x.Name).ToList
        Else
            Keys = New List(Of String)
        End If
        For Each Prop In Ent.DeclaredStructuralProperties
            Dim IsSelected As Boolean = SelectList.Contains(ParentNavigation & Prop.Name)
            Dim TitleAnnotations = Model.DirectValueAnnotations(Prop)
            ' A "label" annotation becomes the caption; without one, the prefixed property name is
            ' used.
            Dim Title = TitleAnnotations.FirstOrDefault(Function(x) x.Name = "label")
            Dim FieldLabel As String
            If Title IsNot Nothing Then
                FieldLabel = CType(Title.Value, EdmStringConstant).Value
            Else
                FieldLabel = ParentNavigation & Prop.Name
            End If
            Dim AllOtherAnnotations As String
            Try
                ' The remaining annotations are joined as "name:value" pairs separated by ", ". A
                ' value that is not a string constant makes the whole text fall back to the error
                ' message, which also keeps that field out of GetScript's upsertable filter.
                AllOtherAnnotations = String.Join(", ", Model.DirectValueAnnotations(Prop).Where(Function(x) x.Name <> "label").Select(Function(x) x.Name & ":" & CType(IIf(TypeOf x.Value Is EdmStringConstant, x.Value, Nothing), EdmStringConstant).Value))
            Catch ex As Exception
                AllOtherAnnotations = "error:Could not retrieve annotations"
            End Try

            FieldList.Add(New BLF_Field With
                          {
                            .FieldName = ParentNavigation & Prop.Name,
                            .Caption = FieldLabel,
                            .FieldType = ConvertFieldType(Prop.Type, coerceFieldTypeToString),
                            .Key = Keys.Contains(Prop.Name),
                            .Include = IsSelected,
                            .FieldLength = ConvertFieldLength(Prop.Type),
                            .AdditionalInformation = AllOtherAnnotations,
                            .Decimals = ConvertFieldDecimals(Prop.Type)
                          })
        Next
        Return FieldList
    End Function

    ''' <summary>
    ''' Turns the declared navigation properties of one entity into fields, marking those listed in
    ''' NavList as included.
    ''' </summary>
    Shared Function EntityNavsToDXField(ParentNavigation As String, Ent As IEdmEntityType, NavList As List(Of String)) As List(Of BLF_Field)

        Dim FieldList As New List(Of BLF_Field)

        For Each Prop In Ent.DeclaredNavigationProperties
            Dim IsSelected As Boolean = NavList.Contains(ParentNavigation & Prop.Name)
            Dim FieldType As String
            ' A partner whose target multiplicity is One or ZeroOrOne gives ExpandedArray. A
            ' navigation with no partner, or with a many-valued partner, gives Array.
            If Prop.Partner IsNot Nothing AndAlso (Prop.Partner.TargetMultiplicity = EdmMultiplicity.One OrElse Prop.Partner.TargetMultiplicity = EdmMultiplicity.ZeroOrOne) Then
                FieldType = "ExpandedArray"
            Else
                FieldType = "Array"
            End If

            FieldList.Add(New BLF_Field With
                          {
                            .FieldName = ParentNavigation & Prop.Name,
                            .Caption = ParentNavigation & Prop.Name,
                            .FieldType = FieldType,
                            .Key = False,
                            .Include = IsSelected,
                            .FieldLength = 0,
                            .Decimals = 0
                          })
        Next
        Return FieldList

    End Function

    ''' <summary>
    ''' Maps Edm primitive kinds to the table's type names: Date to Date, the five numeric kinds to
    ''' Number, Boolean to TrueFalse, and everything else to Text. A definition that is not
    ''' primitive makes the cast throw, which GetSimpleMetadataFromModel turns into an "Unable to
    ''' get fields" record.
    ''' </summary>
    Shared Function ConvertFieldType(EDMType As IEdmTypeReference, coercedtostring As Boolean) As String
        If coercedtostring Then Return "Text"
        Select Case CType(EDMType.Definition, IEdmPrimitiveType).PrimitiveKind
            Case EdmPrimitiveTypeKind.Date
                Return "Date"
            Case EdmPrimitiveTypeKind.Decimal
                Return "Number"
            Case EdmPrimitiveTypeKind.Double
                Return "Number"
            Case EdmPrimitiveTypeKind.Int16
                Return "Number"
            Case EdmPrimitiveTypeKind.Int32
                Return "Number"
            Case EdmPrimitiveTypeKind.Int64
                Return "Number"
            Case EdmPrimitiveTypeKind.Boolean
                Return "TrueFalse"
            Case EdmPrimitiveTypeKind.String
                Return "Text"
            Case Else
                Return "Text"
        End Select

    End Function

    Shared Function ConvertFieldLength(EDMType As IEdmTypeReference) As Integer
        ' Lengths are not taken from the model; every field gets 0.
        Return 0
    End Function

    Shared Function ConvertFieldDecimals(EDMType As IEdmTypeReference) As Byte
        ' Decimals are not taken from the model; every field gets 0.
        Return 0
    End Function

    ''' <summary>
    ''' Rewrites a metadata XML document in three steps. It removes every Annotation element of the
    ''' 2008/09 EDM namespace, removes the CollectionKind attribute from Property elements, and
    ''' rewrites every exact Nullable="false" text as Nullable="true". Input that is not XML makes
    ''' LoadXml throw.
    ''' </summary>
    Function FixHttpResponse(ApiResponse As String) As String
        Dim xml As String = ApiResponse

        Dim doc As New XmlDocument()
        doc.LoadXml(xml)

        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("ns", "http://schemas.microsoft.com/ado/2008/09/edm")

        ' Delete all Annotation nodes
        Dim annotations As XmlNodeList = doc.SelectNodes("//ns:Annotation", nsmgr)
        If annotations.Count > 0 Then
            ' The annotation nodes are removed from the last to the first, each one from its own
            ' parent.
            For i As Integer = annotations.Count - 1 To 0 Step -1
                annotations(i).ParentNode.RemoveChild(annotations(i))
            Next
        End If


        ' Delete all CollectionKind attributes
        Dim attributes As XmlNodeList = doc.SelectNodes("//ns:Property[@CollectionKind]", nsmgr)
        If attributes.Count > 0 Then
            For i As Integer = 0 To attributes.Count - 1
                attributes(i).Attributes.Remove(attributes(i).Attributes("CollectionKind"))
            Next
        End If

        ' Save the modified XML
        Using StringWriter As New StringWriter()
            Using Writer As XmlWriter = XmlWriter.Create(StringWriter)
                doc.WriteTo(Writer)
                Writer.Flush()
                xml = StringWriter.GetStringBuilder().ToString()
            End Using
        End Using

        ' The replacement is plain text on the serialized document, so it affects every attribute
        ' written exactly this way.
        Return xml.Replace("Nullable=""false""", "Nullable=""true""")
    End Function
End Class
