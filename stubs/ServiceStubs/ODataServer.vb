' Stand-in for the SuccessFactors OData API server behind the program's SuccessFactors OData V2 and
' V4 connections (BLC_SuccessFactors_ODATA*, BLT_SuccessFactors_ODATA*, BLD_ODataParts*). It serves
' the entity sets of DATAFOLDER/schema.json with their records (see ODataStore.vb):
'   POST /oauth/token                 form company_id, client_id, grant_type, assertion (a signed SAML
'                                     2.0 assertion, base64) -> {"access_token", "token_type", "expires_in"}
'   GET  {v2}$metadata, {v4}$metadata  EDMX generated from the schema (V2: edmx 1.0 / CSDL 2008-09 with
'                                     sap: annotations; V4: edmx 4.0)
'   GET  {prefix}{EntitySet}[(key)]?$select&$filter&$orderby&$top&$skip&paging=snapshot&customPageSize
'                                     V2: {"d":{"results":[...],"__next":url}}; V4: the same "d" object
'                                     (what the program reads) beside "value" and "@odata.nextLink"
'   POST {prefix}$batch[?purgeType=full]  multipart/mixed, see ODataBatch.vb
' {v2} is --v2-path (default /odata/v2/), {v4} is --v4-path (default /learning/public-api/odatav4/);
' path segments between the prefix and the resource are ignored. Requests need Basic credentials
' "user@company:password" (just "user" without --company) or a Bearer token from /oauth/token.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Routes requests under the V2 and V4 prefixes to token issue, $metadata, entity-set queries and
''' $batch, answering from the records that ODataStore keeps. Any other method on an entity set gets
''' 405. SuccessFactors also takes POST, PUT, MERGE and DELETE on an entity set outside $batch.
''' </summary>
Public Class ODataServer
    Inherits StubServer

    Friend ReadOnly Store As ODataStore
    Private ReadOnly Company As String
    Private ReadOnly ClientId As String
    Private ReadOnly ClientCertificate As X509Certificate2
    Private ReadOnly PageSize As Integer
    Private ReadOnly V2Path As String
    Private ReadOnly V4Path As String
    Private ReadOnly Tokens As New Dictionary(Of String, DateTime)
    Private Const TokenLifetimeSeconds As Integer = 86400

    Shared Sub New()
        ' The program's assertions name their signature method "RS256" and their digest "SHA256"
        ' (the short names of its token library), not XML-DSig URIs; SignedXml finds them here.
        CryptoConfig.AddAlgorithm(GetType(RsaSha256SignatureDescription), "RS256")
    End Sub

    Public Sub New(dataFolder As String, options As StubOptions)
        MyBase.New(dataFolder, options)
        Store = New ODataStore(dataFolder)
        Company = options.Value("company", "")
        ClientId = options.Value("client-id", "")
        If options.Has("client-cert") Then ClientCertificate = New X509Certificate2(options.Value("client-cert"))
        PageSize = Integer.Parse(options.Value("page-size", "1000"))
        V2Path = "/" & options.Value("v2-path", "/odata/v2/").Trim("/"c) & "/"
        V4Path = "/" & options.Value("v4-path", "/learning/public-api/odatav4/").Trim("/"c) & "/"
    End Sub

    Protected Overrides ReadOnly Property Name As String = "SuccessFactors OData"

    Protected Overrides Function Route(request As HttpListenerRequest, body As Byte()) As Reply
        Dim path = request.Url.AbsolutePath
        If path.TrimEnd("/"c).EndsWith("/oauth/token") AndAlso request.HttpMethod = "POST" Then Return IssueToken(request, body)

        Dim isV4 As Boolean
        Dim rest As String
        If path.StartsWith(V2Path) Then
            isV4 = False
            rest = path.Substring(V2Path.Length)
        ElseIf path.StartsWith(V4Path) Then
            isV4 = True
            rest = path.Substring(V4Path.Length)
        Else
            Return ErrorReply(False, 404, "NOT_FOUND", $"No OData service at {path}")
        End If
        If Not Authorized(request) Then Return ErrorReply(isV4, 401, "UNAUTHORIZED", "Authentication failed: send Basic user@company:password or a Bearer token").WithHeader("WWW-Authenticate", "Basic realm=""SuccessFactors""")

        Dim resource = Uri.UnescapeDataString(rest.TrimEnd("/"c).Split("/"c).Last())
        Dim pairs = QueryPairs(request.Url)
        Select Case True
            Case resource = "$metadata" AndAlso request.HttpMethod = "GET"
                Return Reply.Text(200, If(isV4, MetadataV4(), MetadataV2()), "application/xml; charset=utf-8")
            Case resource = "$batch"
                If request.HttpMethod <> "POST" Then Return ErrorReply(isV4, 405, "METHOD_NOT_ALLOWED", $"{request.HttpMethod} on $batch carries no operations; send them in a POST")
                Return New ODataBatch(Me, isV4, BaseUrl(request, isV4)).Run(request.ContentType, Encoding.UTF8.GetString(body), pairs)
            Case request.HttpMethod = "GET"
                Return Query(resource, pairs, isV4, request.Url, BaseUrl(request, isV4))
        End Select
        Return ErrorReply(isV4, 405, "METHOD_NOT_ALLOWED", $"{request.HttpMethod} {resource} is not supported; changes go through $batch")
    End Function

    Private Function BaseUrl(request As HttpListenerRequest, isV4 As Boolean) As String
        Return $"{request.Url.Scheme}://{request.Url.Authority}{If(isV4, V4Path, V2Path)}"
    End Function

#Region "Authentication"

    Private Function Authorized(request As HttpListenerRequest) As Boolean
        Dim header = request.Headers("Authorization")
        If header IsNot Nothing AndAlso header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
            Dim token = header.Substring(7).Trim()
            Return Tokens.ContainsKey(token) AndAlso Tokens(token) > DateTime.UtcNow
        End If
        Dim credentials = BasicCredentials(request)
        If credentials Is Nothing Then Return False
        Dim expectedUser = If(Company = "", User, User & "@" & Company)
        Return credentials.Item1 = expectedUser AndAlso credentials.Item2 = Password
    End Function

    ''' <summary>
    ''' Checks the SAML bearer assertion: issued for --user, carrying api_key = --client-id, inside
    ''' its validity window, addressed to www.successfactors.com and signed (verified against
    ''' --client-cert when one is given).
    ''' </summary>
    Private Function IssueToken(request As HttpListenerRequest, body As Byte()) As Reply
        Dim form As New Dictionary(Of String, String)
        For Each part In Encoding.UTF8.GetString(body).Split("&"c)
            If part = "" Then Continue For
            Dim equals = part.IndexOf("="c)
            If equals < 0 Then Continue For
            form(WebUtility.UrlDecode(part.Substring(0, equals))) = WebUtility.UrlDecode(part.Substring(equals + 1))
        Next
        Dim field = Function(name As String) If(form.ContainsKey(name), form(name), "")
        If field("grant_type") <> "urn:ietf:params:oauth:grant-type:saml2-bearer" Then Return TokenError("unsupported_grant_type", "grant_type must be urn:ietf:params:oauth:grant-type:saml2-bearer")
        If Company <> "" AndAlso field("company_id") <> Company Then Return TokenError("invalid_request", $"Unknown company_id {field("company_id")}")
        If ClientId <> "" AndAlso field("client_id") <> ClientId Then Return TokenError("invalid_client", $"Unknown client_id {field("client_id")}")

        Dim document As New XmlDocument With {.PreserveWhitespace = True}
        Try
            document.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(field("assertion"))))
        Catch ex As Exception
            Return TokenError("invalid_grant", $"The assertion is not base64 SAML XML: {ex.Message}")
        End Try
        Dim ns As New XmlNamespaceManager(document.NameTable)
        ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
        ns.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        Dim nameId = document.SelectSingleNode("/saml:Assertion/saml:Subject/saml:NameID", ns)?.InnerText
        If nameId <> User Then Return TokenError("invalid_grant", $"The assertion is for user {nameId}, not {User}")
        Dim apiKey = document.SelectSingleNode("//saml:Attribute[@Name='api_key']/saml:AttributeValue", ns)?.InnerText
        If apiKey <> field("client_id") Then Return TokenError("invalid_grant", "The assertion's api_key is not the client_id")
        Dim audience = document.SelectSingleNode("//saml:Conditions/saml:AudienceRestriction/saml:Audience", ns)?.InnerText
        If audience <> "www.successfactors.com" Then Return TokenError("invalid_grant", $"The assertion's audience is {audience}")
        Dim conditions = CType(document.SelectSingleNode("//saml:Conditions", ns), XmlElement)
        Dim notBefore = Condition.ParseDate(conditions?.GetAttribute("NotBefore"))
        Dim notOnOrAfter = Condition.ParseDate(conditions?.GetAttribute("NotOnOrAfter"))
        If Not notBefore.HasValue OrElse Not notOnOrAfter.HasValue OrElse DateTime.UtcNow < notBefore.Value.AddMinutes(-5) OrElse DateTime.UtcNow >= notOnOrAfter.Value Then Return TokenError("invalid_grant", "The assertion is outside its validity window")
        Dim signature = CType(document.SelectSingleNode("/saml:Assertion/ds:Signature", ns), XmlElement)
        If signature Is Nothing Then Return TokenError("invalid_grant", "The assertion is not signed")
        ' Without --client-cert, the assertion only needs a Signature element to be present, and
        ' its signature is not verified. SuccessFactors checks the signature against the X.509
        ' certificate registered for the OAuth client.
        If ClientCertificate IsNot Nothing Then
            Dim verified As Boolean
            Try
                Dim signed As New SignedXml(document)
                signed.LoadXml(signature)
                verified = signed.CheckSignature(ClientCertificate, True)
            Catch ex As CryptographicException
                Return TokenError("invalid_grant", $"The assertion's signature cannot be checked: {ex.Message}")
            End Try
            If Not verified Then Return TokenError("invalid_grant", "The assertion's signature does not verify with the client certificate")
        End If

        Dim token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
        Tokens(token) = DateTime.UtcNow.AddSeconds(TokenLifetimeSeconds)
        Dim answer As New JsonObject From {
            {"access_token", JsonValue.Create(token)},
            {"token_type", JsonValue.Create("Bearer")},
            {"expires_in", JsonValue.Create(TokenLifetimeSeconds)}}
        Return Reply.Text(200, answer.ToJsonString(Relaxed), "application/json; charset=utf-8")
    End Function

    Private Shared Function TokenError(code As String, message As String) As Reply
        Return Reply.Text(400, New JsonObject From {{"error", JsonValue.Create(code)}, {"error_description", JsonValue.Create(message)}}.ToJsonString(Relaxed), "application/json; charset=utf-8")
    End Function

#End Region

#Region "Metadata"

    Private Shared ReadOnly SapNs As XNamespace = "http://www.successfactors.com/edm/sap"

    Private Function SapAttributes(p As ODataProperty, isKey As Boolean) As IEnumerable(Of XAttribute)
        Return {
            New XAttribute(SapNs + "label", If(p.Label, p.Name)),
            New XAttribute(SapNs + "required", Lower(p.Required OrElse isKey)),
            New XAttribute(SapNs + "creatable", Lower(p.Upsertable)),
            New XAttribute(SapNs + "updatable", Lower(p.Upsertable AndAlso Not isKey)),
            New XAttribute(SapNs + "upsertable", Lower(p.Upsertable)),
            New XAttribute(SapNs + "visible", "true"),
            New XAttribute(SapNs + "sortable", "true"),
            New XAttribute(SapNs + "filterable", Lower(p.Filterable))}
    End Function

    Private Shared Function Lower(value As Boolean) As String
        Return If(value, "true", "false")
    End Function

    Private Function PropertyElement(edm As XNamespace, p As ODataProperty, entitySet As ODataEntitySet, isV4 As Boolean) As XElement
        Dim isKey = entitySet.Key.Contains(p.Name)
        Dim type = p.Type
        If isV4 AndAlso type = "Edm.DateTime" Then type = "Edm.DateTimeOffset"
        If Not isV4 AndAlso type = "Edm.Date" Then type = "Edm.DateTime"
        Dim element As New XElement(edm + "Property",
                                    New XAttribute("Name", p.Name),
                                    New XAttribute("Type", type),
                                    New XAttribute("Nullable", Lower(Not (isKey OrElse p.Required))))
        If p.MaxLength.HasValue Then element.Add(New XAttribute("MaxLength", p.MaxLength.Value))
        If p.Precision.HasValue Then element.Add(New XAttribute("Precision", p.Precision.Value))
        If p.Scale.HasValue Then element.Add(New XAttribute("Scale", p.Scale.Value))
        element.Add(SapAttributes(p, isKey))
        Return element
    End Function

    Private Function EntityTypeElement(edm As XNamespace, entitySet As ODataEntitySet, isV4 As Boolean) As XElement
        Return New XElement(edm + "EntityType", New XAttribute("Name", entitySet.Name),
                            New XElement(edm + "Key", entitySet.Key.Select(Function(k) New XElement(edm + "PropertyRef", New XAttribute("Name", k)))),
                            entitySet.Properties.Select(Function(p) PropertyElement(edm, p, entitySet, isV4)))
    End Function

    ''' <summary>
    ''' V2 entity sets carry the sap: attributes. V4 entity sets carry none: the V4 table lists an
    ''' entity set's annotations by a rule that copes with one at most.
    ''' </summary>
    Private Function EntitySetElement(edm As XNamespace, entitySet As ODataEntitySet, isV4 As Boolean) As XElement
        Dim element As New XElement(edm + "EntitySet",
                                    New XAttribute("Name", entitySet.Name),
                                    New XAttribute("EntityType", Store.Namespace & "." & entitySet.Name))
        If Not isV4 Then
            element.Add(New XAttribute(SapNs + "label", If(entitySet.Label, entitySet.Name)),
                        New XAttribute(SapNs + "creatable", "true"),
                        New XAttribute(SapNs + "updatable", "true"),
                        New XAttribute(SapNs + "upsertable", "true"),
                        New XAttribute(SapNs + "deletable", "true"))
        End If
        Return element
    End Function

    Private Function MetadataV2() As String
        Dim edmx As XNamespace = "http://schemas.microsoft.com/ado/2007/06/edmx"
        Dim m As XNamespace = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata"
        Dim edm As XNamespace = "http://schemas.microsoft.com/ado/2008/09/edm"
        Dim root As New XElement(edmx + "Edmx", New XAttribute("Version", "1.0"),
                                 New XAttribute(XNamespace.Xmlns + "edmx", edmx.NamespaceName),
                                 New XAttribute(XNamespace.Xmlns + "m", m.NamespaceName),
                                 New XAttribute(XNamespace.Xmlns + "sap", SapNs.NamespaceName),
                                 New XElement(edmx + "DataServices", New XAttribute(m + "DataServiceVersion", "2.0"),
                                              New XElement(edm + "Schema", New XAttribute("Namespace", Store.Namespace),
                                                           Store.EntitySets.Select(Function(s) EntityTypeElement(edm, s, False)),
                                                           New XElement(edm + "EntityContainer", New XAttribute("Name", "EntityContainer"), New XAttribute(m + "IsDefaultEntityContainer", "true"),
                                                                        Store.EntitySets.Select(Function(s) EntitySetElement(edm, s, False))))))
        Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), root).Declaration.ToString() & vbLf & root.ToString()
    End Function

    Private Function MetadataV4() As String
        Dim edmx As XNamespace = "http://docs.oasis-open.org/odata/ns/edmx"
        Dim edm As XNamespace = "http://docs.oasis-open.org/odata/ns/edm"
        Dim root As New XElement(edmx + "Edmx", New XAttribute("Version", "4.0"),
                                 New XAttribute(XNamespace.Xmlns + "edmx", edmx.NamespaceName),
                                 New XAttribute(XNamespace.Xmlns + "sap", SapNs.NamespaceName),
                                 New XElement(edmx + "DataServices",
                                              New XElement(edm + "Schema", New XAttribute("Namespace", Store.Namespace),
                                                           Store.EntitySets.Select(Function(s) EntityTypeElement(edm, s, True)),
                                                           New XElement(edm + "EntityContainer", New XAttribute("Name", "EntityContainer"),
                                                                        Store.EntitySets.Select(Function(s) EntitySetElement(edm, s, True))))))
        Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), root).Declaration.ToString() & vbLf & root.ToString()
    End Function

#End Region

#Region "Queries"

    ''' <summary>
    ''' Reads "Set" or "Set(key)" / "Set(name=value,...)"; errors are thrown as ODataException.
    ''' </summary>
    Friend Function ResolveResource(resource As String, ByRef keyCondition As Condition) As ODataEntitySet
        Dim setName = resource
        keyCondition = Nothing
        Dim open = resource.IndexOf("("c)
        If open >= 0 Then
            If Not resource.EndsWith(")") Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid key in {resource}")
            setName = resource.Substring(0, open)
        End If
        Dim entitySet = Store.FindSet(setName)
        If entitySet Is Nothing Then Throw New ODataException(404, "NOT_FOUND", $"Entity set {setName} does not exist")
        If open >= 0 Then
            Dim inner = resource.Substring(open + 1, resource.Length - open - 2)
            Dim parts = SplitOutsideQuotes(inner, ","c)
            Dim clauses As New List(Of String)
            If parts.Count = 1 AndAlso Not parts(0).Contains("=") Then
                If entitySet.Key.Count <> 1 Then Throw New ODataException(400, "BAD_REQUEST", $"{setName} has a key of {entitySet.Key.Count} properties")
                clauses.Add($"{entitySet.Key(0)} eq {parts(0)}")
            Else
                For Each part In parts
                    Dim equals = part.IndexOf("="c)
                    If equals < 0 Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid key in {resource}")
                    Dim keyName = part.Substring(0, equals).Trim()
                    If Not entitySet.Key.Contains(keyName) Then Throw New ODataException(400, "BAD_REQUEST", $"{keyName} is not a key property of {setName}")
                    clauses.Add($"{keyName} eq {part.Substring(equals + 1)}")
                Next
            End If
            Try
                keyCondition = Condition.Parse(String.Join(" and ", clauses))
            Catch ex As FormatException
                Throw New ODataException(400, "BAD_REQUEST", $"Invalid key in {resource}: {ex.Message}")
            End Try
        End If
        Return entitySet
    End Function

    Private Shared Function SplitOutsideQuotes(text As String, separator As Char) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder
        Dim quoted = False
        For Each c In text
            If c = "'"c Then quoted = Not quoted
            If c = separator AndAlso Not quoted Then
                result.Add(current.ToString())
                current.Clear()
            Else
                current.Append(c)
            End If
        Next
        result.Add(current.ToString())
        Return result
    End Function

    Private Function Query(resource As String, pairs As List(Of KeyValuePair(Of String, String)), isV4 As Boolean, url As Uri, baseUrl As String) As Reply
        Try
            Dim keyCondition As Condition = Nothing
            Dim entitySet = ResolveResource(resource, keyCondition)
            Dim opt = Function(name As String) pairs.Where(Function(q) q.Key = name).Select(Function(q) q.Value).LastOrDefault()
            ' Any $expand is refused, because the generated metadata declares no navigation
            ' properties. SuccessFactors expands the navigation properties of its entity sets.
            If opt("$expand") IsNot Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"{entitySet.Name} has no navigation properties to expand")
            Dim format = opt("$format")
            ' When $format is absent, the answer is still JSON. SuccessFactors OData V2 answers
            ' Atom XML unless JSON is asked for through $format=json or the Accept header.
            If format IsNot Nothing AndAlso format.ToLowerInvariant() <> "json" Then Throw New ODataException(400, "BAD_REQUEST", $"$format={format} is not served; use json")

            Dim records = Store.Load(entitySet)
            Dim valueOf = Function(record As Dictionary(Of String, Object)) Function(name As String)
                                                                             If Not record.ContainsKey(name) Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid property name {name}")
                                                                             Return record(name)
                                                                         End Function
            If keyCondition IsNot Nothing Then
                Dim found = records.FirstOrDefault(Function(r) keyCondition.Matches(valueOf(r)))
                If found Is Nothing Then Throw New ODataException(404, "NOT_FOUND", $"No {entitySet.Name} with key {resource}")
                Return SingleRecord(entitySet, found, isV4, baseUrl, SelectList(entitySet, opt("$select")))
            End If

            ' $inlinecount and $count are never read, so no count is returned. SuccessFactors adds
            ' __count to the "d" object when $inlinecount=allpages is given.
            Dim filterText = opt("$filter")
            If Not String.IsNullOrWhiteSpace(filterText) Then
                Dim filter As Condition
                Try
                    filter = Condition.Parse(filterText)
                Catch ex As FormatException
                    Throw New ODataException(400, "BAD_REQUEST", $"Invalid $filter: {ex.Message}")
                End Try
                For Each propertyName In filter.Names()
                    Dim p = entitySet.FindProperty(propertyName)
                    If p Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid property name {propertyName} in $filter")
                    If Not p.Filterable Then Throw New ODataException(400, "BAD_REQUEST", $"Property {propertyName} is not filterable")
                Next
                Try
                    records = records.Where(Function(r) filter.Matches(valueOf(r))).ToList()
                Catch ex As FormatException
                    Throw New ODataException(400, "BAD_REQUEST", $"Invalid $filter: {ex.Message}")
                End Try
            End If

            Dim orderText = opt("$orderby")
            If Not String.IsNullOrWhiteSpace(orderText) Then
                Dim ordered As IOrderedEnumerable(Of Dictionary(Of String, Object)) = Nothing
                For Each clause In orderText.Split(","c)
                    Dim words = clause.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If words.Length = 0 OrElse entitySet.FindProperty(words(0)) Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid $orderby: {clause}")
                    Dim propertyName = words(0)
                    Dim descending = words.Length > 1 AndAlso words(1).ToLowerInvariant() = "desc"
                    Dim valueComparer = Comparer(Of Object).Create(Function(a, b) If(a Is Nothing, If(b Is Nothing, 0, -1), If(b Is Nothing, 1, Condition.CompareValues(a, b))))
                    Dim keyOf = Function(r As Dictionary(Of String, Object)) r(propertyName)
                    If ordered Is Nothing Then
                        ordered = If(descending, records.OrderByDescending(keyOf, valueComparer), records.OrderBy(keyOf, valueComparer))
                    Else
                        ordered = If(descending, ordered.ThenByDescending(keyOf, valueComparer), ordered.ThenBy(keyOf, valueComparer))
                    End If
                Next
                records = ordered.ToList()
            End If

            Dim skip = WholeNumber(opt("$skip"), "$skip", 0)
            Dim top = WholeNumber(opt("$top"), "$top", Integer.MaxValue)
            Dim size = PageSize
            If opt("customPageSize") IsNot Nothing Then size = Math.Max(1, WholeNumber(opt("customPageSize"), "customPageSize", PageSize))
            Dim offset = WholeNumber(opt("$skiptoken"), "$skiptoken", 0)
            Dim window = records.Skip(skip).Take(top).ToList()
            Dim page = window.Skip(offset).Take(size).ToList()
            Dim nextUrl As String = Nothing
            If offset + size < window.Count Then
                Dim nextPairs = pairs.Where(Function(q) q.Key <> "$skiptoken").Select(Function(q) Uri.EscapeDataString(q.Key).Replace("%24", "$") & "=" & Uri.EscapeDataString(q.Value)).ToList()
                nextPairs.Add("$skiptoken=" & (offset + size).ToString())
                nextUrl = $"{url.Scheme}://{url.Authority}{url.AbsolutePath}?{String.Join("&", nextPairs)}"
            End If
            Dim selected = SelectList(entitySet, opt("$select"))

            Dim results As New JsonArray(page.Select(Function(r) CType(RecordJson(entitySet, r, isV4, baseUrl, selected), JsonNode)).ToArray())
            Dim d As New JsonObject From {{"results", results}}
            If nextUrl IsNot Nothing Then d("__next") = nextUrl
            Dim answer As JsonObject
            If isV4 Then
                answer = New JsonObject From {{"@odata.context", JsonValue.Create(baseUrl & "$metadata#" & entitySet.Name)}, {"value", results.DeepClone()}}
                If nextUrl IsNot Nothing Then answer("@odata.nextLink") = nextUrl
                ' A standard OData V4 JSON answer has only "value" and "@odata.nextLink". The
                ' V2-style "d" object is added beside them only in this stub.
                answer("d") = d
            Else
                answer = New JsonObject From {{"d", d}}
            End If
            Return Reply.Text(200, answer.ToJsonString(Relaxed), "application/json; charset=utf-8")
        Catch ex As ODataException
            Return ErrorReply(isV4, ex.Status, ex.Code, ex.Message)
        End Try
    End Function

    Private Shared Function WholeNumber(text As String, name As String, defaultValue As Integer) As Integer
        If text Is Nothing Then Return defaultValue
        Dim value As Integer
        If Not Integer.TryParse(text.Trim(), value) OrElse value < 0 Then Throw New ODataException(400, "BAD_REQUEST", $"{name} must be a whole number, not {text}")
        Return value
    End Function

    Private Shared Function SelectList(entitySet As ODataEntitySet, text As String) As List(Of ODataProperty)
        If String.IsNullOrWhiteSpace(text) OrElse text.Trim() = "*" Then Return entitySet.Properties
        Dim result As New List(Of ODataProperty)
        For Each propertyName In text.Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
            Dim p = entitySet.FindProperty(propertyName)
            If p Is Nothing Then Throw New ODataException(400, "BAD_REQUEST", $"Invalid property name {propertyName} in $select")
            If Not result.Contains(p) Then result.Add(p)
        Next
        Return result
    End Function

    Friend Function RecordJson(entitySet As ODataEntitySet, record As Dictionary(Of String, Object), isV4 As Boolean, baseUrl As String, selected As List(Of ODataProperty)) As JsonObject
        Dim obj As New JsonObject
        If Not isV4 Then
            Dim keyText = If(entitySet.Key.Count = 1, KeyLiteral(entitySet.FindProperty(entitySet.Key(0)), record(entitySet.Key(0))),
                             String.Join(",", entitySet.Key.Select(Function(k) k & "=" & KeyLiteral(entitySet.FindProperty(k), record(k)))))
            obj("__metadata") = New JsonObject From {
                {"uri", JsonValue.Create($"{baseUrl}{entitySet.Name}({keyText})")},
                {"type", JsonValue.Create(Store.Namespace & "." & entitySet.Name)}}
        End If
        For Each p In selected
            obj(p.Name) = If(isV4, p.ToV4(record(p.Name)), p.ToV2(record(p.Name)))
        Next
        Return obj
    End Function

    Private Shared Function KeyLiteral(p As ODataProperty, value As Object) As String
        If value Is Nothing Then Return "null"
        If TypeOf value Is DateTime Then Return "datetime'" & CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        If TypeOf value Is String Then Return "'" & CStr(value).Replace("'", "''") & "'"
        Return Condition.AsText(value)
    End Function

    Private Function SingleRecord(entitySet As ODataEntitySet, record As Dictionary(Of String, Object), isV4 As Boolean, baseUrl As String, selected As List(Of ODataProperty)) As Reply
        Dim obj = RecordJson(entitySet, record, isV4, baseUrl, selected)
        Dim answer As JsonObject
        If isV4 Then
            answer = New JsonObject From {{"@odata.context", JsonValue.Create(baseUrl & "$metadata#" & entitySet.Name & "/$entity")}}
            For Each pair In obj.ToList()
                obj.Remove(pair.Key)
                answer(pair.Key) = pair.Value
            Next
        Else
            answer = New JsonObject From {{"d", obj}}
        End If
        Return Reply.Text(200, answer.ToJsonString(Relaxed), "application/json; charset=utf-8")
    End Function

#End Region

    ''' <summary>
    ''' V2: {"error":{"code","message":{"lang","value"}}}; V4: {"error":{"code","message"}}.
    ''' </summary>
    Friend Shared Function ErrorJson(isV4 As Boolean, code As String, message As String) As JsonObject
        Dim inner As New JsonObject From {{"code", JsonValue.Create(code)}}
        If isV4 Then
            inner("message") = message
        Else
            inner("message") = New JsonObject From {{"lang", JsonValue.Create("en-US")}, {"value", JsonValue.Create(message)}}
        End If
        Return New JsonObject From {{"error", inner}}
    End Function

    Friend Shared Function ErrorReply(isV4 As Boolean, status As Integer, code As String, message As String) As Reply
        Return Reply.Text(status, ErrorJson(isV4, code, message).ToJsonString(Relaxed), "application/json; charset=utf-8")
    End Function

End Class

''' <summary>
''' RSA PKCS#1 v1.5 with SHA-256 for SignedXml, registered under the name "RS256".
''' </summary>
Public Class RsaSha256SignatureDescription
    Inherits SignatureDescription

    Public Sub New()
        KeyAlgorithm = GetType(RSA).FullName
        DigestAlgorithm = GetType(SHA256Managed).FullName
        FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
        DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
    End Sub

    Public Overrides Function CreateDeformatter(key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
        Dim deformatter As New RSAPKCS1SignatureDeformatter(key)
        deformatter.SetHashAlgorithm("SHA256")
        Return deformatter
    End Function

    Public Overrides Function CreateFormatter(key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
        Dim formatter As New RSAPKCS1SignatureFormatter(key)
        formatter.SetHashAlgorithm("SHA256")
        Return formatter
    End Function
End Class

Public Class ODataException
    Inherits Exception
    Public ReadOnly Status As Integer
    Public ReadOnly Code As String

    Public Sub New(status As Integer, code As String, message As String)
        MyBase.New(message)
        Me.Status = status
        Me.Code = code
    End Sub
End Class
