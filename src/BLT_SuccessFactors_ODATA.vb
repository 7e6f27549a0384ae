' Connects a table definition to a SuccessFactors OData service, both to read data and to write
' it. For reading, ReadOData either uses the $metadata model or fetches data. The model is
' downloaded by ReadModelData, cleaned by FixHttpResponse, parsed with EdmxReader and cached per
' URL, and it yields field lists or an entity catalog. Data comes from GetOdataIntoList, which
' follows d.__next paging before ConvertOdataListDictoDatatable turns the JSON records into a
' DataTable. For writing, ExportToWebRequest posts rows as multipart $batch requests of up to 90
' changesets, each built from the URIOverride JSON template that GetScript can generate.
' ProcessResponse then maps each response part back to its row number in BL_UploadStatus, and
' every request carries the connection's GetWebHeaders and goes through one HttpClient per
' instance.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Reflection.Metadata
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Data.Edm
Imports Microsoft.Data.Edm.Annotations
Imports Microsoft.Data.Edm.Csdl
Imports Microsoft.Data.Edm.EdmToClrConversion
Imports Microsoft.Data.Edm.Library.Annotations
Imports Microsoft.Data.Edm.Library.Values
Imports Microsoft.Data.Edm.Serialization
Imports Microsoft.Data.Edm.Values
Imports Microsoft.VisualBasic.Logging
Imports BririNia.C_Message

''' <summary>
''' Table type for one OData entity. The same instance acts as a source or as a target depending on
''' IsTarget, and GetFinalPathForUser, Final, Check and GetFields all branch on that flag.
''' </summary>
Public Class BLT_SuccessFactors_ODATA
    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "SuccessFactors ODATA"
    Public Const ConstObjectType As String = "DXTSFODATA"
    Private _TypeName As String
    Private _Version As String
    Private _image As Image

    ''' <summary>
    ''' Backing field shared by ODATAConnection and GenericConnection. It supplies the
    ''' SuccessFactorsURL, Preface, GetToken and GetWebHeaders used by every request in this class.
    ''' </summary>
    Private _ODATAConnection As BLC_SuccessFactors_ODATA
    ''' <summary>
    ''' The timeout is read from DX.ScriptWorker.ConnectionTimeOutInSeconds once, when the instance
    ''' is created, so a later change to that setting does not affect an existing table. Metadata
    ''' reads, data reads and batch exports all share this client.
    ''' </summary>
    Private _HTTPCLient As New Net.Http.HttpClient With {.Timeout = New TimeSpan(0, 0, DX.ScriptWorker.ConnectionTimeOutInSeconds)}

    <Browsable(False), System.Text.Json.Serialization.JsonIgnore, System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property objecttype As String 'ObjectType (added this to have nicer names)
        Get
            Return ConstObjectType
        End Get
    End Property
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String 'Short name in the data dictionary
        Get
            Return _TypeName
        End Get
    End Property
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property
    <Browsable(False), System.Text.Json.Serialization.JsonIgnore, System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property IconName As Image    'Icon in the data dictionary
        Get
            Return _image
        End Get
    End Property

    <DisplayName("DX Connection"), Category("SuccessFactors ODATA"), Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor)), System.Text.Json.Serialization.JsonIgnore, Description("DX Connection to the OData Service. Use Dropdown to select or change DX Connections.")>
    Public Property ODATAConnection As BLC_SuccessFactors_ODATA
        Set(value As BLC_SuccessFactors_ODATA)
            ' UpdateMyChildsParents receives both the new connection and the one still stored in
            ' the field, so it has to run before the field is overwritten.
            UpdateMyChildsParents(value, _ODATAConnection)
            _ODATAConnection = value
        End Set
        Get
            Return _ODATAConnection
        End Get
    End Property

    <DisplayName("Generated Final Path"), Category("SuccessFactors ODATA"), System.Text.Json.Serialization.JsonIgnore, System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            Try
                ' The import mode is picked from IsTarget: targets render the ExportAll form of
                ' the resource fragment and sources the ImportAll form. Any exception becomes the
                ' returned text, so the property grid shows a message instead of failing.
                Dim FinalPath As String = BL_WebServices_Common.URLHelper(GetURLBase(), {GetResourceURIFragment(If(Me.IsTarget, _BLT_Table_BaseClass.EnumImportMode.ExportAll, _BLT_Table_BaseClass.EnumImportMode.ImportAll))})
                ' UnescapeDataString undoes the %3A encoding that GetResourceURIFragment applies
                ' to colons, so the user sees readable text. NZ turns a Nothing URL into an empty
                ' string first.
                Return Uri.UnescapeDataString(NZ(FinalPath, ""))
            Catch ex As Exception
                Return "Unable to detemine Final Path " & ex.ToString
            End Try

        End Get
    End Property

    Private _URIOverride As String
    ''' <summary>
    ''' The text stored here feeds three paths: GetResourceURIFragment for source URLs, GetFields
    ''' for target field placeholders, and ExportToWebRequest as the body of every changeset.
    ''' </summary>
    <DisplayName("Additional OData Instructions"), Category("SuccessFactors ODATA"), Editor(GetType(DXLanguageODataURL), GetType(System.Drawing.Design.UITypeEditor)), Description("For Source tables, this string either overrides or appends the automatically generated URI. (Use ? as the first character to indicate complete override). For Target Tables, this is the JSon script used for the upload")>
    Public Property URIOverride As String
        Get
            Return _URIOverride
        End Get
        Set(value As String)
            _URIOverride = value
        End Set
    End Property

    <DisplayName("OData Atom Override"), Category("SuccessFactors ODATA"), Editor(GetType(DXLanguageODataAtom), GetType(System.Drawing.Design.UITypeEditor)), Description("For Importing, this string overrides or appends the automatically generated URI. For Exports, this is a payload that can be parametrized with fields (#[fdfdf])"), Browsable(False)>
    Public Property ATOM As String
        Get
            ' ATOM has no storage of its own and reads and writes the same _URIOverride value as
            ' URIOverride, so changing either one changes both.
            Return URIOverride
        End Get
        Set(value As String)
            URIOverride = value
        End Set
    End Property

    <DisplayName("Generated Final Uri"), Category("SuccessFactors ODATA"), system.Text.Json.Serialization.JsonIgnore, System.Xml.Serialization.XmlIgnore, Browsable(True), Description("This is the final URI that is generated from the Entity, Filters, Included Fields, Navigations, and the Additional Instructions ")>
    Public ReadOnly Property Final As String
        Get
            ' Builds the same URL as GetFinalPathForUser but has no Try block, so an exception
            ' from the URL helpers reaches the caller here.
            Dim FinalPath As String = BL_WebServices_Common.URLHelper(GetURLBase(), {GetResourceURIFragment(If(Me.IsTarget, _BLT_Table_BaseClass.EnumImportMode.ExportAll, _BLT_Table_BaseClass.EnumImportMode.ImportAll))})
            Return Uri.UnescapeDataString(NZ(FinalPath, ""))
        End Get
    End Property

    ''' <summary>
    ''' Delete sends inner DELETE requests through a plain $batch. Both Upsert values send inner
    ''' POST requests to the upsert function, and full purge adds purgeType=full. NotApplicable is
    ''' what Check forces on source tables.
    ''' </summary>
    Enum EnumODataUploadMethod
        NotApplicable
        Delete
        UpsertIncremental
        UpsertFullPurge
    End Enum

    Private _Entity As String
    <DisplayName("EntitySet"), Category("SuccessFactors ODATA"), TypeConverterAttribute(GetType(V_PropertyGridCombo_SuccessFactors_ODATA_DropDowns)), Description("The base object for the query (e.g. EmpJob). If the connection is set up, the drop down will contain all the Entities available in the SuccessFactor system. Asterisk may be used to search for patterns: e.g. '*User', 'Job*', or '*USA*' ")>
    Public Property Entity As String
        Get
            Return _Entity
        End Get
        Set(value As String)
            _Entity = value
        End Set
    End Property


    ''' <summary>
    ''' New tables start as incremental upserts; for source tables Check replaces this with
    ''' NotApplicable.
    ''' </summary>
    Private _OdataUploadMethod As EnumODataUploadMethod = EnumODataUploadMethod.UpsertIncremental
    <DisplayName("Odata Upload Operation"), Category("SuccessFactors ODATA"), Description("How OData will upload the data:  Upsert with Incremental will not delete the existing records first, but just update or insert new records.  Upsert with Full Purge will first delete the records and then insert the items")>
    Public Property OdataUploadMethod As EnumODataUploadMethod
        Get
            Return _OdataUploadMethod
        End Get
        Set(value As EnumODataUploadMethod)
            _OdataUploadMethod = value
        End Set
    End Property

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        ' Source tables have no upload, so the method is reset every time Check runs, before the
        ' base checks decide the result.
        If Not Me.IsTarget Then Me.OdataUploadMethod = EnumODataUploadMethod.NotApplicable
        If Not Await MyBase.Check(p_DeepCheck) Then Return False
        Return True

    End Function

    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' No wizard steps exist for this type; it reports success at once.
        Return Await Task.FromResult(True)

    End Function

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass       ''Called by the Connection Dropdown in the Property Grid
        ' Goes through the property setter rather than the field, so UpdateMyChildsParents also
        ' runs for the replaced connection.
        Me.ODATAConnection = New BLC_SuccessFactors_ODATA
        Return Me.ODATAConnection
    End Function

    <Xml.Serialization.XmlIgnore, System.Text.Json.Serialization.JsonIgnore, Browsable(False)> Public Overrides Property GenericConnection() As _BLC_Connection_BaseClass         'Generic connection object
        Get
            Return Me.ODATAConnection
        End Get
        Set(value As _BLC_Connection_BaseClass)
            Me.ODATAConnection = value
        End Set
    End Property


    ''' <summary>
    ''' Sources take their field catalogue from the connection, while targets (next field) take it
    ''' from the script; GetFields follows the same split.
    ''' </summary>
    Private _SourceFieldListDerivation As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromConnection
    <Xml.Serialization.XmlIgnore, Browsable(False)> Public Overrides ReadOnly Property SourceFieldListDerivation() As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
        Get
            Return _SourceFieldListDerivation
        End Get
    End Property

    Private _TargetFieldListDerivation As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromScript
    <Xml.Serialization.XmlIgnore, Browsable(False)> Public Overrides ReadOnly Property TargetFieldListDerivation() As _BLT_Table_BaseClass.EnumFieldCatalogDerivationType
        Get
            Return _TargetFieldListDerivation
        End Get
    End Property

    Public Sub New()
        _TypeName = ConstTypeName
        _Version = "2016/001"
        _image = My.Resources.SDResources.Successfactors

        Me.ObjectName = "New " & Me.TypeName

    End Sub

    Public Overrides Async Function GetScript() As Task(Of Boolean)
        ' OrElse makes sure Check is only called when a connection exists. Either failure leaves
        ' URIOverride untouched.
        If Me.GenericConnection Is Nothing OrElse Not Await Me.GenericConnection.Check(False) Then      'If the connection is not set up or we can't start it up
            DXstatus.Add(Level.xWarning, "To retrieve the Script, please set up the Connection first", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End If

        ' The dialog is prefilled with the current Entity. A cancelled InputBox returns an empty
        ' string, which stops here like a blank entry.
        Dim TargetEntity As String = InputBox("Enter the OData Target Entity Name", "Defaulting Odata Script", Me.Entity)
        If TargetEntity.Trim = "" Then Return False

        Dim TargetEntityMetadata As List(Of BLF_Field) = Nothing
        Try
            Using CT = DX.GetCT(DX.CancellationTimeOut.Connection)
                ' Uses the metadata model, either cached or freshly downloaded, to list every
                ' property of the chosen entity. The token from DX.GetCT cancels the download
                ' after the connection timeout.
                TargetEntityMetadata = Await Me.GetTargetTableFields(TargetEntity, _BLT_Table_BaseClass.EnumImportMode.GetFields, CT.Token)
            End Using
        Catch ex As Exception
            Throw
        End Try
        Dim ScriptString As New List(Of String)
        If TargetEntityMetadata Is Nothing Then Return False
        ' Worked example for entity User with upsertable fields userId and username, none of them
        ' marked Include: the result reads { "__metadata":{ "uri":"User", "type":"SFOData.User"
        ' }, then "userId": "#[userId]#" and "username": "#[username]#" on their own lines, closed
        ' by }.
        ScriptString.Add($" {{ ""__metadata"":{{ ""uri"":""{TargetEntity}"", ""type"":""SFOData.{TargetEntity}""  }}")
        Dim IsUpsert As Boolean
        ' If no field is marked Include, every upsertable field goes into the template; once at
        ' least one is included, only the included upsertable ones are written.
        If TargetEntityMetadata.Any(Function(x) x.Include) Then IsUpsert = False Else IsUpsert = True
        ' The upsertable test reads the AdditionalInformation text that EntityToDXField builds as
        ' name:value pairs, so an annotation named upsertable with value true shows up as
        ' upsertable:true.
        For Each s In TargetEntityMetadata.Where(Function(x) (IsUpsert Or x.Include) And NZ(x.AdditionalInformation, "").Contains("upsertable:true"))
            ScriptString.Add($"   ""{s.FieldName}"": ""#[{s.FieldName}]#"" ")
        Next
        ' Lines are joined with a comma and CRLF, and the closing brace finishes the object that
        ' the __metadata line opened.
        Me.URIOverride = String.Join("," & vbCrLf, ScriptString) & "}"

        Return True

    End Function

    Public Overrides Sub PrepareForMaintenance()
        ' Fills the EntitySet dropdown in the background; the method returns before the metadata
        ' has arrived.
        DXExtensions.FireAndTrack(Function(token)
                                      Return V_PropertyGridCombo_SuccessFactors_ODATA_DropDowns.InitializeValuesAsync(Me, token)
                                  End Function, "Get Metadata from SuccessFacotrs", Nothing)
    End Sub

    Public Overrides Async Function GetFields(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' For targets the fields come from the placeholders in the upload script, not from the
        ' service, because upserts return no entity rows to read.
        If Me.IsTarget Then         'Upserts do not return any entities, unless an id is returned. We cannot assume that
            If Me.ODATAConnection Is Nothing Then Return False

            ' The token is fetched before the lock is taken, so a token failure throws without
            ' leaving a lock behind.
            Await Me.ODATAConnection.GetToken(Me)
            Dim MyLocker As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
            ' The lock is keyed on the current task id, or Guid.Empty outside a tracked task. If
            ' it cannot be acquired the method returns before the Try, so there is no Releaser to
            ' dispose.
            If Not LockManagement.LockObject(Me, MyLocker, If(TaskContext.GetCurrentTaskId, Guid.Empty)) Then
                DXstatus.Add(Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If
            Try

                Me.ConfigLastChanged = Now.ToUniversalTime
                Dim TempAdditionalFieldSummary As New DataTable
                ' Collects the #[field]# variables found in URIOverride as columns of the
                ' temporary table, and those columns become the target fields.
                DXLangDXFieldVariables.GetFieldVariables(Me.URIOverride, Me, TempAdditionalFieldSummary)
                ' An empty column set is only logged; the GetFields overload still runs with it.
                If TempAdditionalFieldSummary.Columns.Count = 0 Then DXstatus.Add(Level.xError, "Unable to find fields in Odata Script", C_Message.InteractionLevel.TechnicalSilent)
                Dim Retval As Boolean = Await Me.GetFields(TempAdditionalFieldSummary, CT)
                ' The check looks at the field type, not the name, so an existing "Upload Status"
                ' field under another name prevents a second one from being added.
                If Not Me.Fields.Any(Function(x) x.FieldType = "Upload Status") Then Me.Fields.Add(New BLF_Field With {.FieldName = "Export Status", .FieldLength = 0, .FieldType = "Upload Status", .Include = True})
                Return Retval
            Catch ex As Exception
                DXstatus.Add(Level.xError, "Error during finding fields in Odata Script", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                ' Runs on success, on failure and on early returns inside the Try, so the lock
                ' never outlives this call.
                MyLocker.Dispose()
            End Try
        Else
            Return Await MyBase.GetFields(CT)
        End If

    End Function

    Public Overrides Async Function Import(p_Mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of Data.DataTable)
        Try

            If Me.ODATAConnection Is Nothing Then
                DXstatus.Add(Level.xError, "OData Connection is missing", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return Nothing

            Else
                ' A token is requested before every read. ReadOData then chooses between metadata
                ' and data based on Entity and p_Mode.
                Await Me.ODATAConnection.GetToken(Me)
                Return Await Me.ReadOData(p_Mode, CT)
            End If
        Catch ex As Exception
            DXstatus.Add(Level.xError, "Unable to import Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function

    Public Overrides Async Function Export(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of Boolean)
        Try
            Await ODATAConnection.GetToken(Me)
            ' The base URL is resolved with DXStatementsOnly here, while the per-row payload later
            ' uses AllIncludingSecureProperties.
            Return Await ExportToWebRequest(p_mode, Me.DXCP(ODATAConnection.SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), CT)

        Catch ex As Exception
            DXstatus.Add(Level.xError, "Unable to Import Table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try

    End Function

    '' This function determines what should come back from the database when looking for a list of tables
    Public Async Function GetListOfTables(CT As Threading.CancellationToken) As Task(Of List(Of String))
        Dim MyColl As New List(Of String)
        Try
            If MyColl Is Nothing OrElse MyColl.Count = 0 Then
                ' CheckOnly mode makes ReadOData return the metadata catalogue, which has one row
                ' per field of each entity.
                Using DT As DataTable = Await Me.ReadOData(EnumImportMode.CheckOnly, CT)
                    If DT IsNot Nothing Then
                        ' Each entity appears once per field, so Distinct collapses the rows to
                        ' one name per entity. OrderBy runs first, so the list is alphabetical.
                        MyColl.AddRange((From x In DT.Rows.OfType(Of DataRow)() Select EntityName = x("Entity Name").ToString).ToList.OrderBy(Function(x) x).Distinct)
                    Else
                        ' A failed fetch gives Nothing, not an empty list, so the dropdown does not
                        ' keep it as the current list and fetches again.
                        Return Nothing
                    End If
                End Using
            End If
        Catch ex As Exception
            DXstatus.Add(Level.xError, "Could not Import MetaData", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
        Return MyColl

    End Function

    Public Async Function ExportToWebRequest(p_mode As _BLT_Table_BaseClass.EnumImportMode, SFURL As String, CT As Threading.CancellationToken) As Task(Of Boolean)
        Dim MyToken As String = ""
        ' Number of rows, each in its own changeset, packed into one $batch request before it is
        ' sent.
        Const BatchSize As Integer = 90

        Dim BatchCounter As Integer = 0
        Dim RecordCount As Integer = 0
        Dim ExportCount As Integer = 0

        Dim Method As HttpMethod = HttpMethod.Post
        ' The upload method is copied once, so the HTTP method and the URL tail stay consistent
        ' for the whole export.
        Dim MyOdataUploadMethod As EnumODataUploadMethod = OdataUploadMethod
        Dim OdataModificationTail As String
        ' For example, UpsertIncremental gives the tail
        ' $batch?enableUpsertResponseExtensionInChangeset=true, and UpsertFullPurge adds
        ' &purgeType=full to it. Delete keeps a plain $batch but switches the inner request method
        ' to DELETE.
        Select Case MyOdataUploadMethod
            Case EnumODataUploadMethod.Delete
                Method = HttpMethod.Delete
                OdataModificationTail = "$batch"
            Case EnumODataUploadMethod.UpsertFullPurge
                OdataModificationTail = "$batch?enableUpsertResponseExtensionInChangeset=true&purgeType=full"
            Case EnumODataUploadMethod.UpsertIncremental
                OdataModificationTail = "$batch?enableUpsertResponseExtensionInChangeset=true"
            Case Else ' EnumODataUploadMethod.NotApplicable
                OdataModificationTail = "$batch"

        End Select

        ' All batches of this export go to this single URL: SuccessFactorsURL, then Preface, then
        ' the batch tail.
        Dim ApiURL As String = BL_WebServices_Common.URLHelper(SFURL, {Me.DXCP(ODATAConnection.Preface, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), OdataModificationTail})

        Dim MyIdentifierDictionary As New Dictionary(Of String, String)

        Using ExportResultSetFrom As DataTable = Await GetData(p_mode)
            Dim Body As New List(Of String)

            ' WithIdentifier logging lets ProcessResponse attach each response part to a row
            ' through the row number registered by AddIdentifier.
            Using UploadStatus As BL_UploadStatus = Await BL_UploadStatus.Init(Me, BL_UploadStatus.EnumLoggingMode.WithIdentifier)
                Try

                    For Each MyRow As DataRow In ExportResultSetFrom.Rows
                        ' Makes the row being exported the current data row before the payload for
                        ' it is resolved further down.
                        DXstatus.CurrentDataRow = MyRow
                        BatchCounter += 1
                        RecordCount += 1


                        ' A new batch boundary is created for the first row of each batch, and the
                        ' body text of the previous batch is discarded.
                        If BatchCounter = 1 Then
                            MyToken = "batch_" & System.Guid.NewGuid.ToString()
                            Body.Clear()
                        End If
                        Body.Add("--" & MyToken)
                        ' Every row gets its own changeset boundary, so each row becomes a
                        ' separate operation inside the batch.
                        Dim MyChangeSet As String = System.Guid.NewGuid.ToString()
                        ' Identifiers are the 1-based running row count across all batches, for
                        ' example 91 for the first row of the second batch. ProcessResponse
                        ' rebuilds the same numbers.
                        UploadStatus.AddIdentifier(MyRow, RecordCount.ToString)


                        Dim EntityName As String = Nothing
                        Dim OdataQuery As String = Nothing
                        ' Splits the resolved Entity at the first question mark. EmpJob?x=1 gives
                        ' the name EmpJob and the query x=1, while an entity without a question
                        ' mark leaves OdataQuery as Nothing.
                        Dim MyEntityAndQuery() As String = NZ(Me.DXCP(Me.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "").Split("?")
                        If MyEntityAndQuery.Length > 0 Then EntityName = MyEntityAndQuery(0)
                        If MyEntityAndQuery.Length > 1 Then OdataQuery = MyEntityAndQuery(1)

                        ' With Entity EmpJob?x=1, incremental upsert targets upsert?x=1 and full
                        ' purge targets upsert?purgeType=full&x=1. Delete keeps EmpJob, and
                        ' NotApplicable sends the whole resolved Entity, query included.
                        Select Case Me.OdataUploadMethod
                            Case EnumODataUploadMethod.Delete
                            Case EnumODataUploadMethod.UpsertFullPurge
                                EntityName = "upsert?purgeType=full" & If(OdataQuery IsNot Nothing, String.Format("&{0}", OdataQuery), "")
                            Case EnumODataUploadMethod.UpsertIncremental
                                EntityName = "upsert" & If(OdataQuery IsNot Nothing, String.Format("?{0}", OdataQuery), "")
                            Case Else 'EnumODataUploadMethod.NotApplicable
                                EntityName = Me.DXCP(Me.Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
                        End Select


                        Dim ChangeSetString As String = "changeset_" & MyChangeSet
                        ' Each changeset declares its own boundary, and the inner HTTP request
                        ' below is framed between that boundary and its closing form.
                        Body.Add($"Content-Type: multipart/mixed; boundary={ChangeSetString}")
                        Body.Add("")
                        Body.Add("--" & ChangeSetString)
                        Body.Add("Content-Transfer-Encoding: binary")
                        Body.Add("Content-Type: application/http")
                        Body.Add("")
                        ' The inner request line uses Method, which is POST for upserts and DELETE
                        ' for Delete, even though the outer request is always a POST.
                        Body.Add($"{Method} {EntityName} HTTP/1.1")
                        Body.Add("Content-Type: application/json; charset=utf-8")
                        Body.Add("accept: application/json")

                        Body.Add("")
                        ' The template is resolved with AllIncludingSecureProperties while the
                        ' current row is set, so each row gets its own body from the same
                        ' URIOverride text. GetScript writes this text with #[Field]#
                        ' placeholders.
                        Body.Add(Me.DXCP(Me.URIOverride, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing))
                        Body.Add("--" & ChangeSetString & "--")
                        Body.Add("")
                        Body.Add("")

                        ' A batch is flushed when it reaches 90 rows or when the last row is
                        ' added. For 200 rows that means three requests of 90, 90 and 20 rows.
                        If (BatchCounter = BatchSize) Or RecordCount = ExportResultSetFrom.Rows.Count Then
                            Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Exporting {RecordCount} out of {ExportResultSetFrom.Rows.Count}", False)

                            ' The closing boundary marks the end of the multipart batch body.
                            Body.Add("--" & MyToken & "--")
                            Using MyWebRequestMessage As New HttpRequestMessage()

                                ' Headers are fetched again for every batch request and added to
                                ' the outer POST only.
                                For Each header In Await ODATAConnection.GetWebHeaders(Me)
                                    MyWebRequestMessage.Headers.Add(header.Item1, header.Item2)
                                Next
                                Using MyStringContent As HttpContent = New StringContent(String.Join(vbCrLf, Body), Encoding.UTF8)
                                    ' The outer boundary is quoted in the Content-Type so that it
                                    ' matches the --batch_ lines written into the body.
                                    MyStringContent.Headers.ContentType = System.Net.Http.Headers.MediaTypeHeaderValue.Parse($"multipart/mixed; boundary=""{MyToken}""")
                                    ' Both branches send the same POST to ApiURL. The DELETE
                                    ' intent travels only inside the changesets.
                                    Select Case Method
                                        Case HttpMethod.Delete
                                            MyWebRequestMessage.Method = HttpMethod.Post
                                            MyWebRequestMessage.RequestUri = New Uri(ApiURL)
                                            MyWebRequestMessage.Content = MyStringContent
                                            Using Response As Net.Http.HttpResponseMessage = Await _HTTPCLient.SendAsync(MyWebRequestMessage, CT)
                                                ' RecordCount - BatchCounter is the number of rows
                                                ' sent before this batch, for example 90 for the
                                                ' second batch. It must be taken before BatchCounter
                                                ' is reset below.
                                                ProcessResponse(Response, UploadStatus, RecordCount - BatchCounter)
                                            End Using
                                        Case HttpMethod.Post
                                            MyWebRequestMessage.Method = HttpMethod.Post
                                            MyWebRequestMessage.RequestUri = New Uri(ApiURL)
                                            MyWebRequestMessage.Content = MyStringContent
                                            Using Response As Net.Http.HttpResponseMessage = Await _HTTPCLient.SendAsync(MyWebRequestMessage, CT)
                                                ProcessResponse(Response, UploadStatus, RecordCount - BatchCounter)
                                            End Using
                                    End Select
                                End Using
                            End Using
                            BatchCounter = 0
                        End If
                    Next

                Catch ex As HttpRequestException
                    ' A timeout from the inner WebException gets its own message. Any other
                    ' request failure is logged once for the end user and twice with technical
                    ' details.
                    Dim exReason = TryCast(ex.InnerException, System.Net.WebException)?.Status
                    Select Case exReason
                        Case System.Net.WebExceptionStatus.Timeout
                            DXstatus.Add(Level.xError, "Web Request took too long to complete ", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
                        Case Else
                            DXstatus.Add(Level.xError, "Web Request could not be completed", C_Message.InteractionLevel.EndUser)
                            DXstatus.Add(Level.xError, "Web Request could not be completed " & ex.ToString, ex.InnerException.Message, C_Message.InteractionLevel.TechnicalSilent)
                            DXstatus.Add(Level.xError, "Could not Export Data " & ex.Message, ex.InnerException.Message, C_Message.InteractionLevel.TechnicalSilent)
                    End Select
                Catch ex As Exception
                    DXstatus.Add(Level.xError, "OData Communication Error " & ex.ToString, ex, C_Message.InteractionLevel.EndUser)
                End Try

                ' Runs even after an exception, so the statuses already collected for earlier
                ' batches are still saved. Rows after the failing batch are not sent.
                Return Await UploadStatus.SaveToTableOrLog(CT)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Turns one batch response into per-row messages. startCounter is the number of rows already
    ''' sent before this batch, and each part found in the response gets the next row number.
    ''' </summary>
    Private Function ProcessResponse(ByVal Response As Net.Http.HttpResponseMessage, ByVal UploadStatus As BL_UploadStatus, ByVal startCounter As Integer) As Boolean
        Dim HasFailedEntry As Boolean
        Dim currentBatchRecordCounter As Integer = startCounter
        ' The overall status code is only logged. Per-row outcomes come from parsing the body
        ' below.
        Select Case Response.StatusCode
            Case System.Net.HttpStatusCode.OK, System.Net.HttpStatusCode.Accepted, System.Net.HttpStatusCode.Created
                DXstatus.Add(Level.xInformation, "Exporting to the Web - Export finished Successfully", C_Message.InteractionLevel.EndUser)
            Case Else '
                DXstatus.Add(Level.xError, $"{GenericConnection.ObjectName} ended with status:{Response.StatusCode} {Response.ReasonPhrase}", C_Message.InteractionLevel.EndUser)
        End Select


        Using Reader As New System.IO.StreamReader(Response.Content.ReadAsStream())
            Dim FullBody As String = Reader.ReadToEnd

            Dim BatchUploadStatus As String = Nothing
            Dim LocalStatusList As New List(Of KeyValuePair(Of String, String))

            ' A multipart reply is split into parts. Any other reply is stored as a single message
            ' for identifier 1.
            If FullBody.Contains("--batch_") Then
                Using BodyReader As New IO.StringReader(FullBody)
                    Do
                        Dim s As String = BodyReader.ReadLine
                        If s Is Nothing Then Exit Do
                        ' Trace with startCounter 90: the first --batch_ line only raises the
                        ' counter to 91. The next one stores the collected JSON under 91 and moves
                        ' to 92, and so on, until the closing --batch_...-- line stores the last
                        ' part and ends the loop.
                        If s.StartsWith("--batch_") Then
                            If BatchUploadStatus IsNot Nothing Then
                                LocalStatusList.Add(New KeyValuePair(Of String, String)(currentBatchRecordCounter.ToString, BatchUploadStatus))
                                ' A part counts as failed unless it contains the "status" : "OK"
                                ' marker or is an OData object starting with {"d" : {. One failure
                                ' is enough to trigger the warning after the loop.
                                If Not BatchUploadStatus.Contains("""status"" : ""OK"",") And Not BatchUploadStatus.StartsWith("{""d"" : {") Then HasFailedEntry = True
                            End If
                            If s.EndsWith("--") Then Exit Do
                            BatchUploadStatus = Nothing
                            currentBatchRecordCounter += 1
                        End If

                        ' Only lines whose first non-blank character is a brace, bracket or quote
                        ' are kept. That drops part headers and HTTP status lines and joins the
                        ' JSON lines of each part into one string.
                        If s > "" AndAlso "{}""[]".Contains(s.Trim()(0)) Then
                            BatchUploadStatus &= s
                        End If
                    Loop
                    If HasFailedEntry Then DXstatus.Add(Level.xError, $"{GenericConnection.ObjectName} has at least one entry that may not have been successful", C_Message.InteractionLevel.EndUser)
                End Using
            Else
                ' Without batch parts the whole body is attached to identifier 1, whatever the
                ' batch size was.
                LocalStatusList.Add(New KeyValuePair(Of String, String)("1", FullBody))
            End If

            For Each iKeyValuePair In LocalStatusList
                UploadStatus.AddMessageByIdentifier(iKeyValuePair.Key, iKeyValuePair.Value)
            Next
        End Using
        Return True

    End Function

    ''' <summary>
    ''' Returns the href of a rel="next" link only when it is the last child of a root feed element;
    ''' in every other shape the result is Nothing.
    ''' </summary>
    Private Shared Function GetNextURLfromXML(ByVal XMLDOC As System.Xml.XmlDocument) As String
        Dim MyString As String = Nothing

        If XMLDOC.LastChild.Name = "feed" Then
            If XMLDOC.LastChild.LastChild.Name = "link" Then
                If XMLDOC.LastChild.LastChild.Attributes.GetNamedItem("rel").Value = "next" Then
                    MyString = XMLDOC.LastChild.LastChild.Attributes.GetNamedItem("href").Value
                Else

                End If
            Else

            End If
        Else

        End If

        Return MyString
    End Function

    ''' <summary>
    ''' Cache for ReadModelData. The model is reused only while the $metadata URL built from the
    ''' current connection matches the URL it was loaded from.
    ''' </summary>
    <Xml.Serialization.XmlIgnore, System.Text.Json.Serialization.JsonIgnore> Private Property CachedRootURL As String
    <Xml.Serialization.XmlIgnore, System.Text.Json.Serialization.JsonIgnore> Private Property CachedMModel As Microsoft.Data.Edm.IEdmModel

    ''' <summary>
    ''' Builds the field list for a given entity name or URI. It uses the metadata model without
    ''' changing this table's own fields.
    ''' </summary>
    Public Async Function GetTargetTableFields(TargetEntity As String, p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of List(Of BLF_Field))

        Dim OdataSchema As IEdmModel = Await Me.ReadModelData(p_mode, CT)
        Dim FromUri As String = TargetEntity
        Dim NewList = GetFieldsFromModel(OdataSchema, FromUri)
        Return NewList
    End Function

    Public Async Function ReadOData(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        Const IsMetadata As Boolean = True

        ' IsMetadata is True, so each test reduces to its condition. An Entity starting with
        ' $metadata (case-insensitive) always produces the entity and field catalogue, whatever
        ' p_mode is.
        If IsMetadata = (NZ(DXCP(Entity, DXStatement.ResolutionDepth.DxStatementsOnly, Nothing), "").StartsWith("$metadata", StringComparison.InvariantCultureIgnoreCase)) Then

            Dim OdataSchema As Microsoft.Data.Edm.IEdmModel = Await Me.ReadModelData(p_mode, CT)
            If OdataSchema Is Nothing Then Return Nothing


            Dim NewList = GetSimpleMetadataFromModel(OdataSchema)
            Return ConvertOdataListDictoDatatable(NewList)

        ElseIf IsMetadata = (p_mode = EnumImportMode.GetFields) Then          ' we do not need additional mode, as a filtered Entity import should return VALUES of the Entity and thus requires the DATA and not the METADATA

            Dim OdataSchema As IEdmModel = Await Me.ReadModelData(p_mode, CT)
            Dim FromUri As String = GetResourceURIFragment(p_mode)
            If FromUri Is Nothing Then Return Nothing

            Dim NewList = GetFieldsFromModel(OdataSchema, FromUri)
            If NewList Is Nothing Then Return Nothing
            Await GetFields(NewList, False, CT)
            Return Nothing
        ElseIf IsMetadata = (p_mode = _BLT_Table_BaseClass.EnumImportMode.CheckOnly OrElse NZ(DXCP(Entity, DXStatement.ResolutionDepth.DxStatementsOnly, Nothing), "").StartsWith("$metadata", StringComparison.InvariantCultureIgnoreCase)) Then

            Dim OdataSchema As IEdmModel = Await Me.ReadModelData(p_mode, CT)
            If OdataSchema Is Nothing Then Return Nothing


            Dim NewList = GetSimpleMetadataFromModel(OdataSchema)
            Return ConvertOdataListDictoDatatable(NewList)

        Else

            ' All other modes download the entity data itself, following server paging.
            Dim OdataList = Await GetOdataIntoList(p_mode, CT)
            If OdataList Is Nothing Then Return Nothing
            Return ConvertOdataListDictoDatatable(OdataList)
        End If

    End Function

    Public Function GetURLBase() As String
        ' Returns Nothing when there is no connection, which makes the later URL building return
        ' Nothing or fail.
        Return If(ODATAConnection Is Nothing, Nothing, BL_WebServices_Common.URLHelper(DXCP(ODATAConnection.SuccessFactorsURL, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), {DXCP(ODATAConnection.Preface, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)})) 'the ODATAConnection.SuccessFactorsURL prhapes ends with a "/" and the Odata prefaceProperty is a string constant.  
    End Function

    Public Function GetResourceURIFragment(p_mode As EnumImportMode) As String
        ' Both URIOverride and Entity are resolved with NZ defaults, so only a Nothing returned by
        ' DXCP itself stops the fragment from being built.
        Dim MyURIOverride As String = DXCP(NZ(URIOverride, ""), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        If MyURIOverride Is Nothing Then Return Nothing

        Dim MYEntity As String = DXCP(NZ(Entity, ""), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        If MYEntity Is Nothing Then Return Nothing

        Dim ODATAResourceAndQuery As String = BLD_ODataParts.GetOdataResourceAndQuery(Me, p_mode, MyURIOverride, MYEntity)
        If ODATAResourceAndQuery Is Nothing Then Return Nothing

        ' Colons are encoded, so a filter value such as a:b becomes a%3Ab. GetFinalPathForUser and
        ' Final decode it again for display.
        Return ODATAResourceAndQuery.Replace(":", "%3A")
    End Function

    Public Async Function ReadModelData(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of Microsoft.Data.Edm.IEdmModel)
        Dim FinalURLforResource As String = BL_WebServices_Common.URLHelper(Me.GetURLBase(), {"$metadata"})
        ' A repeated call for the same service returns the cached model without a request.
        ' Switching connection or Preface changes the URL and forces a reload.
        If CachedRootURL IsNot Nothing AndAlso FinalURLforResource = CachedRootURL Then Return CachedMModel

        Try


            Using request As New HttpRequestMessage()
                request.Method = HttpMethod.Get
                request.RequestUri = New Uri(FinalURLforResource)
                For Each header As Tuple(Of String, String) In (Await Me.ODATAConnection.GetWebHeaders(Me))
                    request.Headers.Add(header.Item1, header.Item2)
                Next

                Using response = Await _HTTPCLient.SendAsync(request, CT)

                    ' A non-OK reply logs the reason and the response text and returns Nothing
                    ' without touching the cache.
                    If response.StatusCode <> HttpStatusCode.OK Then
                        DXstatus.Add(Level.xError, $"OData Error: {response.ReasonPhrase}", C_Message.InteractionLevel.EndUser)
                        If response.Content IsNot Nothing Then
                            Dim ResponseString As String = Await response.Content.ReadAsStringAsync(CT)
                            DXstatus.Add(Level.xError, $"OData response content: {ResponseString}", C_Message.InteractionLevel.TechnicalSilent)
                        End If
                        Return Nothing
                    Else
                        ' The status is already known to be OK here, so this check passes.
                        response.EnsureSuccessStatusCode()
                        Dim ResponseString As String = Await response.Content.ReadAsStringAsync(CT)

                        ' The document is rewritten before parsing so that EdmxReader gets it
                        ' without annotations, without CollectionKind and with every property
                        ' marked nullable.
                        ResponseString = FixHttpResponse(ResponseString)
                        Using stringReader As New IO.StringReader(ResponseString)
                            Using reader = System.Xml.XmlReader.Create(stringReader)
                                Dim MyMModel As Microsoft.Data.Edm.IEdmModel = EdmxReader.Parse(reader)
                                ' The cache is only filled after a successful parse.
                                CachedMModel = MyMModel
                                CachedRootURL = FinalURLforResource
                                Return MyMModel
                            End Using
                        End Using

                    End If
                End Using
            End Using
        Catch ex As Exception
            DXstatus.Add(Level.xError, "Error Reading OData Model", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            ' Any failure clears the cache, so the next call downloads the model again.
            CachedMModel = Nothing
            CachedRootURL = Nothing
            Return Nothing
        End Try

    End Function

    Public Async Function GetOdataIntoList(p_mode As _BLT_Table_BaseClass.EnumImportMode, CT As Threading.CancellationToken) As Task(Of List(Of Dictionary(Of String, Object)))
        Dim FinalCollection As New List(Of Dictionary(Of String, Object))
        Dim FinalURLforResource As String = GetResourceURIFragment(p_mode)
        If FinalURLforResource Is Nothing Then Return Nothing

        ' The first page URL is the base URL plus the resource fragment. Later pages use the
        ' absolute __next URL returned by the service.
        Dim FinalURLforResourceForWebRequestWithBaseURL As String = BL_WebServices_Common.URLHelper(GetURLBase(), {FinalURLforResource})

        If FinalURLforResourceForWebRequestWithBaseURL Is Nothing Then Return Nothing
        Do While FinalURLforResourceForWebRequestWithBaseURL IsNot Nothing And FinalURLforResourceForWebRequestWithBaseURL <> ""
            Using request As New HttpRequestMessage()
                request.Method = HttpMethod.Get
                request.RequestUri = New Uri(FinalURLforResourceForWebRequestWithBaseURL)
                For Each header In Await Me.ODATAConnection.GetWebHeaders(Me)
                    request.Headers.Add(header.Item1, header.Item2)
                Next
                Using response = Await _HTTPCLient.SendAsync(request, HttpCompletionOption.ResponseContentRead, CT)
                    If response.StatusCode <> HttpStatusCode.OK Then
                        DXstatus.Add(Level.xError, "OData Error", Await response.Content.ReadAsStringAsync, C_Message.InteractionLevel.EndUser)
                        DXstatus.Add(Level.xError, "OData Error", response.ReasonPhrase, C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    Else
                        response.EnsureSuccessStatusCode()
                        Dim ResponseString As String = Await response.Content.ReadAsStringAsync

                        Dim ContentMediaType As String = response.Content.Headers.ContentType.MediaType

                        ' Plain-text replies, such as a count, become a single record with key
                        ' __result, and paging stops.
                        Select Case ContentMediaType
                            Case "text/plain"
                                'just return the text
                                FinalCollection.Add(New Dictionary(Of String, Object) From {{"__result", ResponseString}})
                                Exit Do
                            Case Else
                                ' JSON replies must have the shape d.results as an array. A
                                ' missing node raises an exception that propagates to the caller,
                                ' such as Import, which logs it and returns Nothing.
                                Dim MyJson As System.Text.Json.Nodes.JsonObject = System.Text.Json.JsonSerializer.Deserialize(Of System.Text.Json.Nodes.JsonObject)(ResponseString)
                                Try
                                    Dim NewJson As System.Text.Json.Nodes.JsonArray = MyJson("d")("results").AsArray
                                    Dim NewDictionary As List(Of Dictionary(Of String, Object)) = UnstructuredDataResolver.JsonArrayToListOfDictionaries(NewJson)
                                    FinalCollection.AddRange(NewDictionary)
                                    ' The loop continues only while the service returns d.__next,
                                    ' and that value replaces the request URL for the next page.
                                    Dim NextURL As System.Text.Json.Nodes.JsonNode = MyJson("d")("__next")
                                    If NextURL Is Nothing Then Exit Do
                                    FinalURLforResourceForWebRequestWithBaseURL = NextURL.GetValue(Of String)()

                                Catch ex2 As Exception
                                    Throw
                                End Try

                        End Select

                    End If
                End Using
            End Using
            ' Progress reports the running total after each page.
            Await DXstatus.MyDXScriptStatus.UpdateProcessAsync(CT, $"Imported {FinalCollection.Count}", False)
        Loop

        Return FinalCollection

    End Function

    ''' <summary>
    ''' GlobalOObjects is passed ByRef: when it holds 1 to 100000 records, the caller's list is
    ''' replaced by the resolved records.
    ''' </summary>
    Public Function ConvertOdataListDictoDatatable(ByRef GlobalOObjects As List(Of Dictionary(Of String, Object))) As DataTable
        Dim MyFinalDatatable As DataTable = Nothing

        Dim ExpectedFields As New Dictionary(Of String, BLF_Field)

        Try
            If Fields IsNot Nothing Then
                ' Existing fields guide ResolveArray. Duplicate field names make ToDictionary
                ' throw, which the outer Catch turns into Nothing.
                ExpectedFields = Fields.ToDictionary(Of String, BLF_Field)(Function(x) x.FieldName, Function(y) y)
            End If

            If GlobalOObjects Is Nothing Then Return Nothing

            ' An empty result still returns a DataTable with no columns. A Nothing input returns
            ' Nothing.
            Select Case GlobalOObjects.Count
                Case 0
                    MyFinalDatatable = New DataTable
                Case 1 To 100000
                    Dim MyResolvedArray As List(Of Dictionary(Of String, Object)) = UnstructuredDataResolver.ResolveArray(Nothing, GlobalOObjects, ExpectedFields)
                    ' Records are resolved against the expected fields, then serialised to JSON
                    ' and converted, so the column set comes from the resolved records.
                    GlobalOObjects = MyResolvedArray

                    Dim MyJsonString As String = System.Text.Json.JsonSerializer.Serialize(GlobalOObjects)
                    MyFinalDatatable = UnstructuredDataResolver.ConvertJsonToDataTable(MyJsonString)
                Case Is > 100000
                    ' Very large results are converted in chunks of 15000 records. For 100001
                    ' records that gives six full chunks and a last chunk of 10001.
                    Dim OdataN As Integer = 15000
                    Dim BatchStartCounter As Integer = 0
                    MyFinalDatatable = New DataTable
                    Try
                        While BatchStartCounter < GlobalOObjects.Count
                            ' The last chunk is shortened to the remaining count, so GetRange
                            ' never reads past the end of the list.
                            If BatchStartCounter + OdataN > GlobalOObjects.Count Then OdataN = GlobalOObjects.Count - BatchStartCounter
                            Dim SmallerODataList As List(Of Dictionary(Of String, Object)) = GlobalOObjects.GetRange(BatchStartCounter, OdataN)

                            Dim MyResolvedArray As List(Of Dictionary(Of String, Object)) = UnstructuredDataResolver.ResolveArray(Nothing, SmallerODataList, ExpectedFields)

                            Dim MyJsonString As String = System.Text.Json.JsonSerializer.Serialize(MyResolvedArray)

                            Dim MyPartialDatatable As DataTable = Nothing
                            MyPartialDatatable = UnstructuredDataResolver.ConvertJsonToDataTable(MyJsonString)
                            MyFinalDatatable.AcceptChanges()
                            ' MissingSchemaAction.Add lets a chunk bring in columns that earlier
                            ' chunks did not have. A failure stops at that chunk and returns the
                            ' rows merged so far.
                            MyFinalDatatable.Merge(MyPartialDatatable, False, MissingSchemaAction.Add)
                            BatchStartCounter += OdataN
                        End While
                    Catch ex As Exception
                        DXstatus.Add(Level.xError, "Could not Import Data " & ex.Message, ex.Message, C_Message.InteractionLevel.TechnicalSilent)
                        If Debugger.IsAttached Then Debugger.Break()
                    End Try
                Case Else
                    MyFinalDatatable = Nothing
            End Select
        Catch ex As Exception
            DXstatus.Add(Level.xError, String.Format("OData Connection Error {0} {1}", ex.Message, ex.InnerException), C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

        Return MyFinalDatatable

    End Function

    ''' <summary>
    ''' Builds one record per field of every entity type, or of EntityName only when it is given.
    ''' Entity-level annotations are repeated on each record, so the result can be shown directly as
    ''' a flat table.
    ''' </summary>
    Public Shared Function GetSimpleMetadataFromModel(Model As IEdmModel, Optional EntityName As String = Nothing) As List(Of Dictionary(Of String, Object))
        Dim MyList As New List(Of Dictionary(Of String, Object))

        Dim Entities = From x In Model.SchemaElements Where EntityName Is Nothing OrElse x.Name = EntityName

        For Each Ent In Entities
            If TypeOf Ent IsNot IEdmEntityType Then Continue For
            ' Entity types named Entity are left out of the catalogue.
            If Ent.Name = "Entity" Then Continue For
            Dim MyEntityType As IEdmEntityType = Ent
            ' Assumes the model has at least one entity container. The entity set is matched by
            ' the entity type's name, and its annotations become the Entity columns.
            Dim MyEntitySet As IEdmEntitySet = Model.EntityContainers.First.EntitySets.FirstOrDefault(Function(x) x.Name = MyEntityType.Name)
            Dim Annotations As IEnumerable(Of IEdmDirectValueAnnotation) = Model.DirectValueAnnotations(MyEntitySet)


            Dim MyFields As List(Of BLF_Field)
            Try
                ' Fields are listed without $expand or $select and keep their real types, because
                ' CoerceFieldTypeToString is False.
                MyFields = FieldsFromModel(Nothing, Model, MyEntityType, New List(Of String), New List(Of String), False)          'Get the fields for this entity
            Catch ex As Exception
                ' If the fields cannot be read, a single placeholder record keeps the entity
                ' visible in the catalogue.
                Dim BalEntityLine As New Dictionary(Of String, Object)
                BalEntityLine.Add("Entity Name", MyEntityType.Name)
                BalEntityLine.Add("Entity label", MyEntityType.FullName)
                BalEntityLine.Add("Field Name", "Unable to get fields")
                BalEntityLine.Add("Field Label", "")
                BalEntityLine.Add("Field Type", "")
                BalEntityLine.Add("Field is Key", "")
                MyList.Add(BalEntityLine)
                Continue For
            End Try

            Dim MyModelValueConverter = New EdmToClrConverter

            If MyFields Is Nothing Then Continue For

            For Each iField As BLF_Field In MyFields                'one line per field

                Dim BalFieldLine As New Dictionary(Of String, Object)
                BalFieldLine.Add("Entity Name", MyEntityType.Name)
                For Each iAnnotationLine As IEdmDirectValueAnnotation In Annotations

                    Select Case True
                        Case TypeOf iAnnotationLine.Value Is IEdmValue
                            Try
                                ' The first value of each annotation name wins. Annotation values
                                ' are converted to strings and stored with an Entity prefix, such
                                ' as Entity label.
                                If Not BalFieldLine.ContainsKey("Entity " & iAnnotationLine.Name) Then BalFieldLine.Add("Entity " & iAnnotationLine.Name, MyModelValueConverter.AsClrValue(Of String)(iAnnotationLine.Value))
                            Catch ex As Exception
                                BalFieldLine.Add("Entity " & iAnnotationLine.Name, "error: Unable to retrieve value of annotation")
                            End Try
                        Case Else
                            Try
                                Dim MyObject1 As Object = iAnnotationLine.Value
                                ' Other annotation values are read by reflection: the Element,
                                ' then its first ImmediateValueAnnotations entry, then that
                                ' entry's Value, which holds XML text.
                                Dim MyObject2 As Object = MyObject1.GetType.GetProperty("Element").GetValue(MyObject1)
                                Dim MyObject3 As Object = MyObject2.GetType.GetProperty("ImmediateValueAnnotations").GetValue(MyObject2)
                                Dim MyObject4 As Object = CType(MyObject3, IEnumerable(Of Object)).ElementAtOrDefault(0)
                                ' The sap: prefix is removed so that the XML parses without a
                                ' namespace declaration.
                                Dim TargetString As String = CStr(MyObject4.GetType.GetProperty("Value").GetValue(MyObject4)).Replace("sap:", "")

                                Dim MyXDocument As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(TargetString.ToString)

                                ' The text of all tag elements is joined with commas into Entity
                                ' Tags.
                                Dim MyObject5 As Object = MyXDocument.XPathEvaluate("//tag/text()")

                                Dim MyEnumerable6 As IEnumerable(Of Object) = CType(MyObject5, IEnumerable(Of Object)).AsEnumerable
                                Dim MyTags As String = String.Join(",", MyEnumerable6.Select(Function(x) x.ToString))
                                BalFieldLine("Entity Tags") = MyTags

                                Dim MyDocumentation As Object = MyObject2.GetType.GetProperty("LongDescription").GetValue(MyObject2)

                                BalFieldLine("Entity Documentation") = MyDocumentation
                            Catch ex As Exception
                                ' If any reflection or parsing step fails, error texts are stored
                                ' instead, but the field record is still produced.
                                If Not BalFieldLine.ContainsKey("Entity Tags") Then BalFieldLine.Add("Entity Tags", "error: Unable to retrieve Entity tags")
                                If Not BalFieldLine.ContainsKey("Entity Documentation") Then BalFieldLine.Add("Entity Documentation", "Unable to retrieve documentation")
                            End Try

                    End Select

                Next

                BalFieldLine.Add("Field Name", iField.FieldName)
                BalFieldLine.Add("Field Label", iField.Caption)
                ' ExpandedArray is replaced first. Otherwise the Array replacement would turn it
                ' into ExpandedNavigation (1:Many).
                BalFieldLine.Add("Field Type", iField.FieldType.Replace("ExpandedArray", "Navigation (1:1)").Replace("Array", "Navigation (1:Many)"))
                ' Key fields get the text Key and all other fields an empty string.
                BalFieldLine.Add("Field is Key", IIf(iField.Key, "Key", ""))
                BalFieldLine.Add("Field Additional Information", iField.AdditionalInformation)

                MyList.Add(BalFieldLine)
            Next

        Next
        Return MyList

    End Function

    Public Function GetFieldsFromModel(Model As IEdmModel, URI As String) As List(Of BLF_Field)
        If Model Is Nothing Then Return Nothing

        ' The main entity name comes from BLD_ODataParts.GetEntityFromURI, and it is looked up by
        ' name among the model's schema elements.
        Dim MainEntity As String = BLD_ODataParts.GetEntityFromURI(URI)

        ' A name that matches nothing, or matches a schema element that is not an entity type,
        ' fails the type test below and returns Nothing.
        Dim Ent As IEdmEntityType = Model.SchemaElements.FirstOrDefault(Function(x) x.Name = MainEntity)
        If TypeOf Ent IsNot IEdmEntityType Then
            DXstatus.Add(Level.xError, String.Format("Entity {0} does not exist within the Metadata model", MainEntity), "", InteractionLevel.TechnicalSilent)
            Return Nothing
        End If


        ' The comma-separated $expand and $select parts of the URI drive which navigations are
        ' followed and which fields are marked Include.
        Dim NavList As List(Of String) = BLD_ODataParts.GetElementsFromURI(URI, "$expand=")
        Dim SelectList As List(Of String) = BLD_ODataParts.GetElementsFromURI(URI, "$select=")

        ' Passing Me allows the navigation check against this table's fields. True makes every
        ' field type Text.
        Return FieldsFromModel(Me, Model, Ent, NavList, SelectList, True)

    End Function

    Public Shared Function FieldsFromModel(MyTable As _BLT_Table_BaseClass, Model As IEdmModel, MainEntity As IEdmEntityType, NavList As List(Of String), SelectList As List(Of String), CoerceFieldTypeToString As Boolean) As List(Of BLF_Field)
        Dim MyColl As New List(Of BLF_Field)

        ' Fields of the main entity come first, and so do its navigation properties, so they win
        ' the duplicate removal at the end.
        MyColl.AddRange(EntityToDXField(Model, Nothing, MainEntity, SelectList, CoerceFieldTypeToString))
        MyColl.AddRange(EntityNavsToDXField(Nothing, MainEntity, NavList))

        ' Any field named in $select is marked Include, even when it was already listed without
        ' it.
        If SelectList IsNot Nothing Then
            For Each s In SelectList        'All the explicitly selected fields will be included regardless, even if passed through the Main Entity
                Dim myField As BLF_Field = MyColl.FirstOrDefault(Function(x) x.FieldName = s)
                If myField IsNot Nothing Then myField.Include = True
            Next
        End If

        Const SplitCharacter As Char = "/"c
        Dim FullNavigationRoutes As New List(Of String)
        ' Each $expand path, such as a/b, is walked one segment at a time from the main entity.
        ' Each segment must be a navigation property declared on the entity reached so far.
        For Each MyNav In NavList

            Dim MyFields As New List(Of String)
            MyFields.AddRange(MyNav.Split(SplitCharacter))
            Dim CurrentEntity As IEdmEntityType = MainEntity

            Dim ElementPosition As Integer = 0
            Dim MustSetConnectedEntitiesToInvalid As Boolean = False
            For Each MyElement As String In MyFields
                Dim MyElementBaseClass As IEdmNavigationProperty = CurrentEntity.DeclaredNavigationProperties.FirstOrDefault(Function(x) x.Name = MyElement)
                ElementPosition += 1
                If MyElementBaseClass Is Nothing Then
                    ' An unknown segment aborts the whole field list, and the exception propagates
                    ' to the caller.
                    Throw New Exception($"Unable to find entity for navigation '{MyElement}' in the OdataModel ")
                Else
                    Dim MyStringNav As String = String.Join("/", MyFields.Take(ElementPosition))
                    If FullNavigationRoutes.Contains(MyStringNav) Then
                        'do nOThING!
                    Else
                        ' We need to make sure that the entities have been updated before proceeding
                        Select Case MyElementBaseClass.Partner.Multiplicity
                            Case Is = EdmMultiplicity.ZeroOrOne, EdmMultiplicity.One
                            Case Else
                                If MyTable IsNot Nothing Then
                                    If Not MyTable.Fields.Any(Function(x) x.FieldName = MyStringNav And x.FieldType = "ExpandedArray") Then
                                        MustSetConnectedEntitiesToInvalid = True
                                    End If
                                End If
                        End Select
                        ' The walk moves to the entity the navigation points to, so the next
                        ' segment is looked up there.
                        CurrentEntity = MyElementBaseClass.ToEntityType
                    End If
                End If
            Next


            ' The expanded path itself becomes an included ExpandedArray field unless a field with
            ' that name already exists.
            If Not MyColl.Any(Function(x) x.FieldName = MyNav) Then
                MyColl.Add(New BLF_Field With {.FieldName = MyNav, .Caption = MyNav, .FieldType = "ExpandedArray", .Key = False, .Include = True, .FieldLength = 0, .Decimals = 0})
            End If
            ' Properties of the entity at the end of the path are added with the path as prefix,
            ' such as a/b/name. They are marked Include only if that full name is in $select.
            MyColl.AddRange(EntityToDXField(Model, String.Concat(MyNav, "/"), CurrentEntity, SelectList, CoerceFieldTypeToString))      'All the Navs will be included in this loop with the appropriate name and Type.  , the Include property will be set to false and then modifed to True if needed at the bottom of the function
            MyColl.AddRange(EntityNavsToDXField(String.Concat(MyNav, "/"), CurrentEntity, NavList))

        Next


        'Group By to remove duplicates
        Dim GroupingResult As IEnumerable(Of IGrouping(Of String, BLF_Field)) = MyColl.GroupBy(Of String)(Function(x) x.FieldName)
        ' When the same field name was produced more than once, only the first entry is kept, so
        ' entries from the main entity take precedence over entries added later.
        MyColl = GroupingResult.Select(Of BLF_Field)(Function(y) y.First).ToList


        Return MyColl
    End Function

    Public Shared Function EntityToDXField(Model As IEdmModel, ParentNavigation As String, Ent As IEdmEntityType, SelectList As List(Of String), coerceFieldTypeToString As Boolean) As List(Of BLF_Field)
        Dim MyColl As New List(Of BLF_Field)

        Dim Keys As List(Of String)
        ' Key flags apply only to the main entity; properties reached through a navigation are
        ' never marked as keys.
        If ParentNavigation Is Nothing Then
            Keys = (From x In Ent.DeclaredKey Select x.Name).ToList
        Else
            Keys = New List(Of String)
        End If

        For Each StProp As IEdmStructuralProperty In Ent.DeclaredStructuralProperties
            Dim NewFieldNameFullPath As String = String.Concat(ParentNavigation, StProp.Name)
            ' $select entries must use the full prefixed name, such as a/b/name, for a navigated
            ' property to be included.
            Dim IsIncluded As Boolean = SelectList.Contains(NewFieldNameFullPath)

            ' The caption comes from the label annotation, and the full path name is used when the
            ' property has no label.
            Dim AnnotationField As IEdmDirectValueAnnotation = Model.DirectValueAnnotations(StProp).FirstOrDefault(Function(x) x.Name = "label")


            Dim MyCaption As String
            If AnnotationField IsNot Nothing Then
                MyCaption = CType(AnnotationField.Value, EdmStringConstant).Value
            Else
                MyCaption = NewFieldNameFullPath
            End If

            Dim BalFieldLine As String
            Try
                ' The other annotations are joined as name:value pairs separated by commas. An
                ' annotation whose value is not an EdmStringConstant makes the cast fail, and the
                ' whole text becomes the error message instead.
                BalFieldLine = String.Join(", ", From x In Model.DirectValueAnnotations(StProp) Where x.Name <> "label" Select x.Name & ":" & CType(IIf(TypeOf (x.Value) Is EdmStringConstant, x.Value, EdmPropertyKind.None), EdmStringConstant).Value)
            Catch ex As Exception
                BalFieldLine = "error:Could not retrieve annotations"
            End Try
            ' Field type, length and decimals come from the converters below. Length and decimals
            ' are always 0.
            MyColl.Add(New BLF_Field With {.FieldName = NewFieldNameFullPath, .Caption = MyCaption, .FieldType = ConvertFieldType(StProp.Type, coerceFieldTypeToString), .Key = Keys.Contains(StProp.Name), .Include = IsIncluded, .FieldLength = ConvertFieldLength(StProp.Type), .AdditionalInformation = BalFieldLine, .Decimals = ConvertFieldDecimals(StProp.Type)})
        Next

        Return MyColl
    End Function

    Public Shared Function EntityNavsToDXField(ParentNavigation As String, Ent As IEdmEntityType, NavList As List(Of String)) As List(Of BLF_Field)
        Dim MyColl As New List(Of BLF_Field)

        For Each NavProp As IEdmNavigationProperty In Ent.DeclaredNavigationProperties
            ' A navigation is included only when its full prefixed path appears in the $expand
            ' list.
            Dim IsIncluded As Boolean = NavList.Contains(String.Concat(ParentNavigation, NavProp.Name))

            Dim MyFieldType As String
            ' The type depends on the partner end's multiplicity: One or ZeroOrOne gives
            ' ExpandedArray, and anything else gives Array.
            If NavProp.Partner.Multiplicity = EdmMultiplicity.One Or NavProp.Partner.Multiplicity = EdmMultiplicity.ZeroOrOne Then
                MyFieldType = "ExpandedArray"
            Else
                MyFieldType = "Array"
            End If


            MyColl.Add(New BLF_Field With {.FieldName = String.Concat(ParentNavigation, NavProp.Name), .Caption = String.Concat(ParentNavigation, NavProp.Name), .FieldType = MyFieldType, .Key = False, .Include = IsIncluded, .FieldLength = 0, .Decimals = 0})
        Next
        Return MyColl
    End Function

    Public Shared Function ConvertFieldType(EDMType As IEdmTypeReference, coercedtostring As Boolean) As String
        ' With coercion every field is Text, which is what GetFieldsFromModel requests.
        If coercedtostring Then Return "Text"
        ' The definition must be a primitive type, otherwise the CType fails. DateTime maps to
        ' Date, the decimal, double and integer kinds to Number, Boolean to TrueFalse, and every
        ' other kind to Text.
        Select Case CType(EDMType.Definition, IEdmPrimitiveType).PrimitiveKind
            Case Is = EdmPrimitiveTypeKind.DateTime
                Return "Date"
            Case Is = EdmPrimitiveTypeKind.Decimal, EdmPrimitiveTypeKind.Double, EdmPrimitiveTypeKind.Int16, EdmPrimitiveTypeKind.Int32, EdmPrimitiveTypeKind.Int64
                Return "Number"
            Case Is = EdmPrimitiveTypeKind.Boolean
                Return "TrueFalse"
            Case Is = EdmPrimitiveTypeKind.String
                Return "Text"
            Case Else
                Return "Text"
        End Select

    End Function

    Public Shared Function ConvertFieldLength(EDMType As IEdmTypeReference) As Integer
        ' Every field gets length 0 whatever the EDM type is.
        Return 0
    End Function

    Public Shared Function ConvertFieldDecimals(EDMType As IEdmTypeReference) As Byte
        Return 0
    End Function


    Public Function FixHttpResponse(ApiResponse As String) As String
        Dim MyString As String = ApiResponse

        Dim doc As New XmlDocument         'Load and do some XML Node manipulation
        ' The whole $metadata reply is loaded as XML, so a reply that is not well-formed throws
        ' here, and ReadModelData's Catch logs it and clears the cache.
        doc.LoadXml(MyString)
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("ns", "http://schemas.microsoft.com/ado/2008/09/edm")
        ' All Annotation elements in the EDM namespace, registered under prefix ns, are removed,
        ' together with their content, before parsing.
        Dim nodes = doc.SelectNodes("//ns:Annotation", nsmgr)
        If nodes.Count > 0 Then
            ' Nodes are removed from the last to the first, so removing one never shifts the
            ' positions of the nodes still to be visited.
            For counter = nodes.Count - 1 To 0 Step -1
                nodes.Item(counter).ParentNode.RemoveChild(nodes.Item(counter))
            Next
        End If


        ' The CollectionKind attribute is removed from every Property that has it, and the
        ' property itself is kept.
        Dim nodes2 = doc.SelectNodes("//ns:Property[@CollectionKind]", nsmgr)
        If nodes2.Count > 0 Then

            For counter = 0 To nodes2.Count - 1
                nodes2.Item(counter).Attributes.Remove(nodes2.Item(counter).Attributes("CollectionKind"))
            Next
        End If

        ' The changed document is written back to a string, and that string is what
        ' EdmxReader.Parse reads.
        Using stringWriter As New IO.StringWriter()
            Using xmlTextWriter As XmlWriter = XmlWriter.Create(stringWriter)
                doc.WriteTo(xmlTextWriter)
                xmlTextWriter.Flush()
                MyString = stringWriter.GetStringBuilder().ToString()
            End Using
        End Using

        ' Every occurrence of the exact text Nullable="false" becomes Nullable="true", so the
        ' parsed model treats all such properties as nullable.
        Return MyString.Replace("Nullable=""false""", "Nullable=""true""")

    End Function

End Class
