' Turns a configured web API into a table step: as a source it downloads JSON and converts it to a
' DataTable, and as a target it derives its field list from the request script held in
' URIOverride. Import checks the connection and refreshes the token, then calls ReadData. ReadData
' builds the URL with GetFinalURLforAPI, sends the request through GetAPIIntoList and converts the
' result with ConvertAPIListDictAPItable. ReadModelData and FixHttpResponse fetch and clean an
' OData metadata document and parse it into an IEdmModel. That model is cached per URL in
' CachedRootURL and CachedMModel.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Xml
Imports Microsoft.Data.Edm
Imports Microsoft.Data.Edm.Csdl

Partial Public Class BLT_API
    Inherits _BLT_Table_BaseClass

    ''' <summary>
    ''' Selects the HTTP verb GetAPIIntoList uses; APIPOST is the only choice that also sends a
    ''' body, built from URIOverride.
    ''' </summary>
    Public Enum EnumAPIMethod
        APIGet
        APIPOST
        APIPUT
    End Enum


    ''' <summary>
    ''' Writes the backing fields of the read-only derivation properties directly. Source fields
    ''' come from the connection and target fields from the script parsed in GetFields. Requests
    ''' default to GET.
    ''' </summary>
    Public Sub New()
        ResponseArrayRoot = Nothing
        APIUploadMethod = EnumAPIMethod.APIGet
        _SourceFieldListDerivation = EnumFieldCatalogDerivationType.FromConnection
        _TargetFieldListDerivation = EnumFieldCatalogDerivationType.FromScript
        ObjectName = "New " & Me.TypeName
    End Sub

#Region "Properties"


#Region "Type"

    <ComponentModel.Browsable(False), Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <ComponentModel.Browsable(False), Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String = ConstTypeName

    <ComponentModel.Browsable(False), Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property Version As String = "2025/001"


    Public Const ConstTypeName As String = "API"
    Public Const ConstObjectType As String = "TABLE"

    ''' <summary>
    ''' Icon shown for this step type, loaded once per instance from the shared resources.
    ''' </summary>
    Private _image As Drawing.Image = My.Resources.SDResources.Generic_API

    <ComponentModel.Browsable(False), Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore>
    Public Overrides ReadOnly Property IconName As Drawing.Image
        Get
            Return _image
        End Get
    End Property
#End Region

#Region "XMLHeader"

    Private _APIConnection As BLC_API

    <System.ComponentModel.DisplayName("DX Connection"),
        System.ComponentModel.Category("API"),
        System.ComponentModel.Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(System.Drawing.Design.UITypeEditor)), System.ComponentModel.Description("DX Connection to the API Service. Use Dropdown to select or change DX Connections."), Text.Json.Serialization.JsonIgnore>
    Public Property APIConnection As BLC_API
        Set(value As BLC_API)
            ' Runs before the field is replaced, so the parent links can be moved from the old
            ' connection to the new one while both are still available.
            Me.UpdateMyChildsParents(value, _APIConnection)
            _APIConnection = value
        End Set
        Get
            Return _APIConnection
        End Get
    End Property

    <System.ComponentModel.DisplayName("Additional URI Instructions"),
     System.ComponentModel.Category("API")>
    <ComponentModel.Editor(GetType(DXLanguageODataAtom), GetType(System.Drawing.Design.UITypeEditor))>
    <ComponentModel.Description("For Source tables, this string either overrides or appends the automatically generated URI. (Use ? as the first character to indicate complete override). For Target Tables, this is the JSon script used for the upload")>
    Public Property URIOverride As String

    <System.ComponentModel.DisplayName("Generated Final Uri"), Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore,
        System.ComponentModel.Browsable(True),
        System.ComponentModel.Category("API"),
        System.ComponentModel.Description("This is the generated URI that to help troubleshoot connection issues")>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            ' For a target table this yields "<not supported>"; for a source it is Nothing when
            ' the connection or Entity is missing. The NZ default turns that Nothing into an empty
            ' string before unescaping for display.
            Dim temp = GetFinalURLforAPI(IsTarget)
            Return System.Uri.UnescapeDataString(NZ(temp, ""))
        End Get
    End Property

    <System.ComponentModel.DisplayName("API Response Array"),
        System.ComponentModel.Category("API"),
         System.ComponentModel.Description("This is the name of the root array that holds the returned data in the json response")>
    Public Property ResponseArrayRoot As String

    <System.ComponentModel.DisplayName("API Entity"),
        System.ComponentModel.Category("API"),
        System.ComponentModel.Editor(GetType(DXLanguageODataAtom), GetType(System.Drawing.Design.UITypeEditor)),
         System.ComponentModel.Description("The base object for the API. It will be appended to the URL Root, and it will be before any other instructions after the entity")>
    Public Property Entity As String

    <System.ComponentModel.DisplayName("API Request Method"),
        System.ComponentModel.Category("API"),
         System.ComponentModel.Description("API Web Request method")>
    Public Property APIUploadMethod As EnumAPIMethod

    ''' <summary>
    ''' Adds no API-specific checks; the result is whatever the base check returns.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        If Not Await MyBase.Check(p_DeepCheck) Then Return False
        Return True
    End Function


    <DebuggerStepThrough()>
    Public Overrides Async Function AddNewWizard(CT As Threading.CancellationToken) As Task(Of Boolean)
        ' No wizard steps are needed for this type; it reports success at once.
        Return Await Task.FromResult(True)
    End Function

    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        ' Replaces any existing connection through the APIConnection setter, so parent links are
        ' updated before the new object is returned.
        Me.APIConnection = New BLC_API
        Return Me.APIConnection
    End Function

    <ComponentModel.Browsable(False)>
    <Xml.Serialization.XmlIgnore, Text.Json.Serialization.JsonIgnore>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return APIConnection
        End Get
        Set(value As _BLC_Connection_BaseClass)
            ' CType raises an exception if a connection of another type is assigned here.
            APIConnection = CType(value, BLC_API)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore,
     ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType

    <Xml.Serialization.XmlIgnore,
     ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType


#End Region

#End Region


#Region "Commands"

    <DebuggerStepThrough()>
    Public Overrides Async Function GetFields(CT As Threading.CancellationToken) As Task(Of Boolean)

        ' Target tables take their fields from the upload script; source tables use the base
        ' derivation from the connection.
        If Me.IsTarget Then

            '' COMMON to both TABLE and API
            Dim TempLockObject As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing
            ' The lock is keyed on the current task id, or Guid.Empty outside a task context. If
            ' it cannot be taken, the method returns before the Try, so the Finally never disposes
            ' a releaser that was not acquired.
            If Not LockManagement.LockObject(Me, TempLockObject, If(TaskContext.GetCurrentTaskId(), Guid.Empty)) Then
                Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

            Try
                '' CHECK TOKEN SHOULD WE REFRESH prior to import. for import, either way we do it
                Me.APIConnection.GetToken()

                Me.ConfigLastChanged = Now.ToUniversalTime

                Dim pseudoTable As New DataTable
                ' Scans the URIOverride script for field variables and records each one as a
                ' column of pseudoTable; an empty table is only logged, and the base call still
                ' runs.
                DXLangDXFieldVariables.GetFieldVariables(Me.URIOverride, Me, pseudoTable)
                If pseudoTable.Columns.Count = 0 Then Me.DXstatus.Add(C_Message.Level.xError, "Unable to find fields in API Script", C_Message.InteractionLevel.TechnicalSilent)

                ' The base class builds the step's Fields from the pseudo table's columns.
                Dim GetFieldsOK = Await MyBase.GetFields(pseudoTable, CT)

                '' See if STATUS Field exists, if it does not exist, add it
                If Not Fields.Any(Function(x) x.FieldType = "Upload Status") Then
                    ''' Need to add the default Upload Status Field to list of fields
                    Dim UploadStatusField As New BLF_Field
                    ' The check above matches on FieldType, not on name, so a field of type
                    ' "Upload Status" under any name stops a second one being added.
                    With UploadStatusField
                        .FieldName = "Export Status"
                        .FieldLength = 0
                        .FieldType = "Upload Status"
                        .Include = True
                    End With
                    Fields.Add(UploadStatusField)
                End If

                Return GetFieldsOK

            Catch ex As Exception
                Dim EX1 As Exception = Nothing
                EX1 = ex
                Me.DXstatus.Add(C_Message.Level.xError, "Error during finding fields in API Script", EX1.ToString, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                ' Releases the step lock whether the field scan succeeded, failed or threw.
                TempLockObject.Dispose()
            End Try

        Else
            Return Await MyBase.GetFields(CT)
        End If

    End Function

    <DebuggerStepThrough()>
    Public Overrides Async Function Import(p_Mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        Try
            ' Stops before any network work when no connection is set, and shows the message to
            ' the user rather than logging it silently.
            If Me.APIConnection Is Nothing Then
                Me.DXstatus.Add(C_Message.Level.xError, "API Connection is missing", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return Nothing
            End If

            ' Refreshes the token before reading; ReadData requests it again to get headers for
            ' its own client.
            Me.APIConnection.GetToken()

            ' Any exception from URL building, the HTTP call or conversion lands in the Catch
            ' below and becomes a logged error with a Nothing result.
            Dim result = Await ReadData(p_Mode, CT)
            Return result

        Catch ex As Exception
            Dim Ex1 = ex
            Me.DXstatus.Add(C_Message.Level.xError, "Unable to import Table", Ex1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough()>
    <DXNotYetImplemented>
    Public Overrides Async Function Export(p_mode As EnumImportMode, CT As System.Threading.CancellationToken) As Task(Of Boolean)

        Try

            ' Only refreshes the token; no data is sent, so the result is True unless that call
            ' throws.
            Me.APIConnection.GetToken()

        Catch ex As Exception
            Dim Ex1 = ex
            Me.DXstatus.Add(C_Message.Level.xError, "Unable to Import Table", Ex1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try

        '' WE shouldnt need more than the Table we just updated. 
        Return Await Task.FromResult(True)

    End Function


    <DebuggerStepThrough()>
    Public Async Function GetListOfTables(CT As Threading.CancellationToken) As Task(Of List(Of String))
        Dim ListOfTables As New List(Of String) '' = API does not support drill downs. Use hard table input for Bases

        ' Returns Nothing rather than an empty list, so callers must handle a missing result.
        Return Await Task.FromResult(Of List(Of String))(Nothing)
    End Function


#End Region


#Region "Secondary Procedures"

    ''' <summary>
    ''' Written together by ReadModelData so the model always belongs to the URL beside it. Excluded
    ''' from serialization, so the cache lasts only for this object's lifetime.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore, Xml.Serialization.XmlIgnore>
    Private Property CachedRootURL As String
    <Text.Json.Serialization.JsonIgnore, Xml.Serialization.XmlIgnore>
    Private Property CachedMModel As IEdmModel

    ''' <summary>
    ''' Each part (root URL, preface, entity) is resolved through DXCP with DXStatementsOnly before
    ''' URLHelper joins them. CR and LF characters are stripped from Entity first, so a multi-line
    ''' entity from the editor becomes a single URL segment.
    ''' </summary>
    Public Function GetFinalURLforAPI(isTargetTable As Boolean) As String

        If isTargetTable = False Then
            With Me.APIConnection
                If Me.APIConnection Is Nothing Or Me.Entity Is Nothing Then Return Nothing

                Return BL_WebServices_Common.URLHelper(Me.DXCP(.RootURL, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), Me.DXCP(.Preface, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), Me.DXCP(Me.Entity.Replace(vbLf, "").Replace(vbCr, "").Replace(vbCrLf, ""), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
            End With
        Else
            Return "<not supported>"
        End If

    End Function

    <DebuggerStepThrough()>
    Public Async Function ReadData(p_mode As EnumImportMode, CT As Threading.CancellationToken) As Task(Of DataTable)
        Dim result = New List(Of IDictionary(Of String, Object))
        Dim FirstObject As IDictionary(Of String, Object) = Nothing

        Dim FirstURL As String = Me.GetFinalURLforAPI(False)

        ' A missing connection or Entity gives Nothing here, and the import returns Nothing
        ' without creating a client.
        If FirstURL Is Nothing Then Return Nothing

        Dim FieldsDictionary As New Dictionary(Of String, BLF_Field)
        If MyBase.Fields IsNot Nothing Then
            ' ToDictionary throws on two fields with the same FieldName; Import's Catch logs that
            ' as an import error.
            FieldsDictionary = MyBase.Fields.ToDictionary(Function(x) x.FieldName, Function(y) y)
        End If

        Using HTTPClient As New System.Net.Http.HttpClient

            Dim AuthFields = Me.APIConnection.GetToken()
            Dim RootURL As String = Me.DXCP(APIConnection.RootURL, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
            Dim Preface As String = Me.DXCP(APIConnection.Preface, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)

            ' The base address is root plus preface. GetAPIIntoList sends an absolute URI built
            ' from FirstURL, which already contains both parts plus the entity.
            HTTPClient.BaseAddress = New Uri(BL_WebServices_Common.URLHelper(RootURL, Preface))
            ' The whole request, including reading the body, must finish within the script
            ' worker's configured number of seconds.
            HTTPClient.Timeout = New TimeSpan(0, 0, DX.ScriptWorker.ConnectionTimeOutInSeconds)
            Dim result1 As Boolean = True

            Dim result2 As Boolean = result1

            Dim infoGlobalOObjects = Await GetAPIIntoList(HTTPClient, FirstURL, CT)

            ' Conversion happens inside the Using, so the client is disposed only after the list
            ' is fully built into a table.
            Return ConvertAPIListDictAPItable(infoGlobalOObjects)

        End Using

    End Function

    <DebuggerStepThrough()>
    Public Async Function ReadModelData(HTTPClient As HttpClient, Url As String, CT As Threading.CancellationToken) As Task(Of IEdmModel)

        ' A repeat call with the same URL returns the cached model without a network round trip;
        ' the comparison is ordinal and case-sensitive.
        If Me.CachedRootURL IsNot Nothing AndAlso Url.Equals(Me.CachedRootURL) Then
            Return Me.CachedMModel
        End If

        Try

            Dim response As HttpResponseMessage = Await HTTPClient.GetAsync(Url)

            Try
                ' if failed then we need to report error and interrupt
                If Not response.StatusCode = HttpStatusCode.OK Then

                    ' Logs a short message for the user and the reason phrase for technical logs.
                    ' Returns without touching the cache, so an earlier good model stays cached.
                    Me.DXstatus.Add(C_Message.Level.xError, "API Error", C_Message.InteractionLevel.EndUser)

                    Me.DXstatus.Add(C_Message.Level.xError, "API Error", response.ReasonPhrase, C_Message.InteractionLevel.TechnicalSilent)


                    Return Nothing
                End If

                response.EnsureSuccessStatusCode()

                Dim responseMessage As String = Await response.Content.ReadAsStringAsync(CT)

                ' The raw metadata is cleaned by FixHttpResponse before parsing; XML that cannot
                ' be loaded throws and is handled by the outer Catch.
                responseMessage = Me.FixHttpResponse(responseMessage)
                Using stringReader As New StringReader(responseMessage)
                    Using reader As XmlReader = XmlReader.Create(stringReader)
                        Dim Model As IEdmModel = EdmxReader.Parse(reader)

                        ' The cache is updated only after a successful parse.
                        Me.CachedMModel = Model
                        Me.CachedRootURL = Url
                        Return Model
                    End Using
                End Using
                ' with odata it could be as simple as parsing the csdl
            Finally

                If response IsNot Nothing Then response.Dispose()

            End Try

        Catch ex As Exception
            Dim Ex1 = ex

            Me.DXstatus.Add(C_Message.Level.xError, "Error Reading API Model", Ex1.ToString, C_Message.InteractionLevel.TechnicalSilent)
            ' A failure clears both cache entries, so the next call fetches again instead of
            ' returning a model for a different URL.
            Me.CachedMModel = Nothing
            Me.CachedRootURL = Nothing
            Return Nothing


        End Try
    End Function


#Region "Import Table Procedures"

    ''' <summary>
    ''' Builds one request, sends it and collects the rows as dictionaries. Every branch inside the
    ''' loop exits after the first response: text/plain and parsed JSON leave with Exit Do, a non-OK
    ''' status returns Nothing, and a parse failure rethrows. So one request is sent per call even
    ''' though nextAddress never changes.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Async Function GetAPIIntoList(HttpClient As HttpClient, FirstURL As String, CT As System.Threading.CancellationToken) As Task(Of List(Of Dictionary(Of String, Object)))
        Dim result As IDictionary(Of String, Object)
        Dim infoGlobalOObjects As New List(Of Dictionary(Of String, Object))
        Dim nextAddress As String = FirstURL

        Using httpRequestMessage = New HttpRequestMessage()

            Dim stringContentHeaders As IEnumerable(Of Tuple(Of String, String))

            Select Case Me.APIUploadMethod

                Case EnumAPIMethod.APIGet
                    httpRequestMessage.Method = HttpMethod.Get
                    ' New Uri requires an absolute address; a relative FirstURL throws here.
                    httpRequestMessage.RequestUri = New Uri(nextAddress)


                Case EnumAPIMethod.APIPOST   '' Define an upload method to transmist the contents of the dataTable as JSON. You could add other options here
                    httpRequestMessage.Method = HttpMethod.Post
                    httpRequestMessage.RequestUri = New Uri(nextAddress)    '' example salesorder

                    ' For POST, URIOverride is not a URL suffix but the JSON body. Its DX
                    ' statements are resolved, and the result is sent as UTF-8 text.
                    Dim myJSONTemplate As String = Me.DXCP(NZ(Me.URIOverride, ""), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
                    httpRequestMessage.Content = New StringContent(myJSONTemplate, System.Text.Encoding.UTF8)

                    '' REFES TOKEN AND CLEAR
                    stringContentHeaders = Me.APIConnection.GetAPIHeaders(BLC_API.EnumHeader.Content)
                    ' Clears the defaults that StringContent adds, such as its text/plain content
                    ' type, so only the connection's content headers are sent.
                    httpRequestMessage.Content.Headers.Clear()
                    For Each Header In stringContentHeaders
                        httpRequestMessage.Content.Headers.Add(Header.Item1, Header.Item2)
                    Next

                ' PUT sends no body; only the method and URI are set.
                Case EnumAPIMethod.APIPUT   '' Define a put method to transmit to particular reserved place in the upload (such as a product)
                    httpRequestMessage.Method = HttpMethod.Put
                    httpRequestMessage.RequestUri = New Uri(nextAddress)    '' example salesorder

            End Select

            '' GET REQUEST / DELETE REQUEST / POSt REQUEST 
            '' INSERTS THE HTTP, Conten and Request Headers into the API contents

            '' REFES TOKEN AND CLEAR
            stringContentHeaders = Me.APIConnection.GetAPIHeaders(BLC_API.EnumHeader.Request)
            ' Request headers (for example authorization) come from the connection for every
            ' method and replace any already on the message.
            httpRequestMessage.Headers.Clear()
            For Each Header In stringContentHeaders
                httpRequestMessage.Headers.Add(Header.Item1, Header.Item2)
            Next

            Do While nextAddress IsNot Nothing And Not nextAddress = ""

                '' POSt REQUEST ... UPLOAD TO API
                '' CODE DOES NOT CONTINUE BEYOND THIS LINE UNTIL VALUE IS RETURNED FROM API!!!!
                Dim Response As HttpResponseMessage = Await HttpClient.SendAsync(httpRequestMessage)

                Using (Response)

                    ' Any status other than 200, including other 2xx codes such as 201, is treated
                    ' as an error. The response body is shown to the user and the reason phrase
                    ' goes to the technical log.
                    If Not Response.StatusCode = HttpStatusCode.OK Then

                        Dim ErrorResult As String = Await Response.Content.ReadAsStringAsync()
                        Me.DXstatus.Add(C_Message.Level.xError, "API Error", ErrorResult, C_Message.InteractionLevel.EndUser)
                        Me.DXstatus.Add(C_Message.Level.xError, "API Error", Response.ReasonPhrase, C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    End If

                    Response.EnsureSuccessStatusCode()

                    Dim responseMessage As String = Await Response.Content.ReadAsStringAsync()
                    ' ContentType decides the parse: text/plain is kept whole, and every other
                    ' media type is parsed as JSON.
                    Dim contentType As String = Response.Content.Headers.ContentType.MediaType

                    Select Case contentType
                        Case "text/plain"
                            ' this is the raw result for shared link url
                            infoGlobalOObjects.Add(New Dictionary(Of String, Object) From {
                                {"__result", responseMessage}
                            })
                            Exit Do
                        Case Else
                            Dim rootArray As String = Me.ResponseArrayRoot

                            Dim jsonCored As JsonObject
                            ' Without a configured root, the response is wrapped so its top level
                            ' becomes property "d". Example: [{"a":1},{"a":2}] becomes
                            ' {"d":[{"a":1},{"a":2}] }, and reading "d" as an array yields two
                            ' dictionaries.
                            If String.IsNullOrEmpty(rootArray) Then
                                jsonCored = JsonSerializer.Deserialize(Of JsonObject)($"{{""d"":{responseMessage} }}")
                                rootArray = "d"
                            Else
                                ' With a root such as "value", the response must be a JSON object
                                ' whose "value" property is an array. A missing property or a
                                ' non-array value makes the next step throw.
                                jsonCored = JsonSerializer.Deserialize(Of JsonObject)(responseMessage)
                            End If

                            Try
                                Dim jsonArray As JsonArray = jsonCored(rootArray).AsArray
                                ' Each element of the array becomes one dictionary; nested
                                ' structure is left for ResolveArray during conversion.
                                Dim list As List(Of Dictionary(Of String, Object)) = UnstructuredDataResolver.JsonArrayToListOfDictionaries(jsonArray)

                                infoGlobalOObjects.AddRange(list)
                                Exit Do
                            Catch ex As Exception
                                ' Rethrows unchanged, so the failure reaches Import's Catch and is
                                ' logged there.
                                Throw
                            End Try

                    End Select

                End Using

            Loop

        End Using

        Return infoGlobalOObjects

    End Function

    ''' <summary>
    ''' The list is passed ByRef, and in the mid-size case the caller's variable is replaced by the
    ''' resolved list. Row counts choose the path: 0 gives an empty table, 1 to 100000 are converted
    ''' in one pass, and larger lists are converted in groups and merged.
    ''' </summary>
    Public Function ConvertAPIListDictAPItable(ByRef GlobalOObjects As List(Of Dictionary(Of String, Object))) As DataTable

        Dim result As DataTable = Nothing
        Dim FieldsDictionary As New Dictionary(Of String, BLF_Field)
        Try

            If MyBase.Fields IsNot Nothing Then
                ' Field definitions are passed to ResolveArray, which uses them to flatten each
                ' dictionary. A duplicate FieldName throws and is logged by the outer Catch.
                FieldsDictionary = MyBase.Fields.ToDictionary(Function(x) x.FieldName, Function(y) y)
            End If


            If GlobalOObjects Is Nothing Then Return Nothing

            Dim ObjectCount As Integer = GlobalOObjects.Count

            Select Case True
                Case ObjectCount = 0
                    result = New DataTable()

                Case ObjectCount > 0 And ObjectCount <= 100000

                    ' All rows are resolved, serialized to one JSON string and parsed back into a
                    ' table in a single pass.
                    GlobalOObjects = UnstructuredDataResolver.ResolveArray(Nothing, GlobalOObjects, FieldsDictionary)

                    Dim entit As String = System.Text.Json.JsonSerializer.Serialize(GlobalOObjects)
                    result = UnstructuredDataResolver.ConvertJsonToDataTable(entit)


                Case ObjectCount > 100000

                    ' Example with 250000 rows: eight groups of 30000 cover 240000, then
                    ' RecordGroupSize shrinks to 10000 so GetRange stays within the list and the
                    ' loop ends at exactly 250000.
                    Dim RecordGroupSize As Integer = 30000

                    Dim RecCount As Integer = 0

                    result = New DataTable()
                    Try

                        Do While RecCount < ObjectCount

                            If RecCount + RecordGroupSize > ObjectCount Then
                                RecordGroupSize = ObjectCount - RecCount
                            End If

                            Dim LargeGroup = GlobalOObjects.GetRange(RecCount, RecordGroupSize)

                            Dim LargeGroup1 = UnstructuredDataResolver.ResolveArray(Nothing, LargeGroup, FieldsDictionary)

                            Dim LargeJson As String = System.Text.Json.JsonSerializer.Serialize(LargeGroup1)

                            Dim SmallResultDT As DataTable = Nothing
                            SmallResultDT = UnstructuredDataResolver.ConvertJsonToDataTable(LargeJson)
                            result.AcceptChanges()
                            ' MissingSchemaAction.Add lets a later group add columns that earlier
                            ' groups lacked. Rows from earlier groups get no value in those
                            ' columns.
                            result.Merge(SmallResultDT, False, MissingSchemaAction.Add)

                            RecCount += RecordGroupSize
                        Loop

                    Catch ex As Exception
                        ' A failure in any group discards the partial table and returns Nothing.
                        DXstatus.Add(C_Message.Level.xError, $"Could not Import Data {ex.Message}", ex.Message, C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    End Try

                Case Else
                    Return Nothing
            End Select


            Return result

        Catch ex As Exception

            DXstatus.Add(C_Message.Level.xError, $"API Connection Error {ex.Message} {ex.InnerException}", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps an EDM primitive kind to this program's field type names: "Date", "Number", "TrueFalse"
    ''' or "Text". coercedtostring forces "Text" before the type is inspected. Otherwise the
    ''' definition must be a primitive type, or the CType raises an exception.
    ''' </summary>
    Public Shared Function ConvertFieldType(EDMType As IEdmTypeReference, coercedtostring As Boolean) As String
        If coercedtostring Then Return "Text"

        Select Case CType(EDMType.Definition, IEdmPrimitiveType).PrimitiveKind

            Case EdmPrimitiveTypeKind.DateTime
                Return "Date"

            Case EdmPrimitiveTypeKind.Decimal, EdmPrimitiveTypeKind.Double
                Return "Number"

            ' Integers and decimals share one "Number" type, so the EDM distinctions between them
            ' are not kept.
            Case EdmPrimitiveTypeKind.Int16, EdmPrimitiveTypeKind.Int32, EdmPrimitiveTypeKind.Int64
                Return "Number"

            Case EdmPrimitiveTypeKind.Boolean
                Return "TrueFalse"

            Case EdmPrimitiveTypeKind.String
                Return "Text"

            Case Else
                Return "Text"


        End Select
    End Function

    ''' <summary>
    ''' Reports length 0 for every EDM type.
    ''' </summary>
    Public Shared Function ConvertFieldLength(EDMType As IEdmTypeReference) As Integer

        Return 0
    End Function

    ''' <summary>
    ''' Reports 0 decimals for every EDM type.
    ''' </summary>
    Public Shared Function ConvertFieldDecimals(EDMType As IEdmTypeReference) As Byte

        Return 0
    End Function

#End Region

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Prepares an OData metadata document for EdmxReader.Parse in ReadModelData. Input that is not
    ''' well-formed XML makes LoadXml throw to the caller.
    ''' </summary>
    Public Function FixHttpResponse(ApiResponse As String) As String

        Dim result As String = ApiResponse

        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.LoadXml(result)

        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
        ' Only elements in the 2008/09 EDM namespace are matched. Annotation elements or
        ' CollectionKind attributes under another namespace stay in place.
        nsmgr.AddNamespace("ns", "http://schemas.microsoft.com/ado/2008/09/edm")

        Dim list As XmlNodeList = xmlDoc.SelectNodes("//ns:Annotation", nsmgr)
        If list.Count > 0 Then
            ' Deletes every Annotation element, working from the last match back to the first.
            For j As Integer = list.Count - 1 To 0 Step -1
                list(j).ParentNode.RemoveChild(list(j))
            Next
        End If

        list = xmlDoc.SelectNodes("//ns:Property[@CollectionKind]", nsmgr)
        If list.Count > 0 Then
            For k As Integer = 0 To list.Count - 1
                ' Strips the CollectionKind attribute from each Property element that has one and
                ' keeps the Property itself.
                list(k).Attributes.Remove(list(k).Attributes("CollectionKind"))
            Next
        End If

        Using stringWriter As New StringWriter()
            Using xmlTextWriter As XmlWriter = XmlWriter.Create(stringWriter)
                xmlDoc.WriteTo(xmlTextWriter)
                xmlTextWriter.Flush()
                result = stringWriter.GetStringBuilder().ToString()
            End Using
        End Using

        ' A plain text replacement sets every Nullable="false" to true, so the parsed model treats
        ' all such properties as nullable. Only this exact double-quoted form is matched.
        Return result.Replace("Nullable=""false""", "Nullable=""true""")
    End Function

#End Region


End Class
