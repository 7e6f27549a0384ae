' Stand-in for the SAP system behind the program's SAP connection (BLC_SAP, BLT_SAP_TABLE,
' BLT_SAP_BATCH, BL_SAP_Common and the proxy in Reference.vb / _TELDETOR_CLOUDDXSOAPCONNECTOR3Client.vb):
' the SOAP 1.1 operation _-teldetor_-hrdxMain (namespace urn:sap-com:document:sap:soap:functions:mc-style)
' at any path, over HTTPS with Basic credentials (--user / --password), on the tables, recordings
' and sessions of DATAFOLDER/sap.json (see SapStore.vb). Mode and Convtargettype:
'   GET_FIELDS  SAP TABLE: FieldsTable of the table; SAP BATCH: ScriptTable of the recording named
'               Convtarget; SAP QUERY: FieldsTable of the query's columns
'   DOWNLOAD    SAP TABLE: the FieldsTable fields asked for (all when none), rows matching the
'               OptionsTable WHERE text; SAP QUERY: DataTable clauses S/T/J/W (one table, no joins
'               or GROUP BY). Each row is one fixed-width record laid out by the answer's
'               FieldsTable (Offset, Length), sent in DataTable items of up to 1024 characters:
'               Idata without trailing blanks, Row = the item's full length, Dxcontinue "X" while
'               the record goes on
'   UPLOAD_EXT  SAP TABLE: the DataTable records (tab-separated values in the table's field order,
'               items joined while Dxcontinue is "X") inserted, or updated by key; SAP BATCH: a
'               batch session of the ScriptTable, one transaction per record, kept unprocessed
'   UPLOAD_DIR  SAP BATCH: each record's transaction run at once: "[NAME]" placeholders in the
'               script take the record's values in order of first appearance, and every
'               FIELD(TABLE-FIELD, value) of a kept table is written to that table (by key)
'   DELETE      SAP TABLE: the rows with the records' keys are deleted
' ReturnTable carries S messages for work done and E messages (Row = record number) for failures;
' DataTable, FieldsTable, ReturnTable and ScriptTable are always present in the answer.
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class SapServer
    Inherits StubServer

    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const SapNs As String = "urn:sap-com:document:sap:soap:functions:mc-style"
    Private Const ChunkSize As Integer = 1024

    Private ReadOnly Store As SapStore

    Public Sub New(dataFolder As String, options As StubOptions)
        MyBase.New(dataFolder, options)
        Store = New SapStore(dataFolder)
    End Sub

    Protected Overrides ReadOnly Property Name As String = "SAP SOAP"

    Private Class Answer
        Public Data As New List(Of String())
        Public Fields As New List(Of String())
        Public Messages As New List(Of Tuple(Of String, String, Integer))
        Public Script As New List(Of String())

        Public Sub Message(type As String, text As String, Optional row As Integer = 0)
            Messages.Add(Tuple.Create(type, text, row))
        End Sub

        Public ReadOnly Property Failed As Boolean
            Get
                Return Messages.Any(Function(m) m.Item1 = "E")
            End Get
        End Property
    End Class

    Protected Overrides Function Route(request As HttpListenerRequest, body As Byte()) As Reply
        Dim credentials = BasicCredentials(request)
        If credentials Is Nothing OrElse credentials.Item1 <> User OrElse credentials.Item2 <> Password Then
            Return Reply.Text(401, "Logon failed").WithHeader("WWW-Authenticate", "Basic realm=""SAP NetWeaver Application Server""")
        End If
        If request.HttpMethod <> "POST" Then Return Reply.Text(405, "Send the SOAP request as POST")

        Dim document As New XmlDocument With {.PreserveWhitespace = True}
        Try
            document.LoadXml(Encoding.UTF8.GetString(body))
        Catch ex As XmlException
            Return Fault("soap-env:Client", $"The request is not XML: {ex.Message}")
        End Try
        Dim main = document.GetElementsByTagName("_-teldetor_-hrdxMain", SapNs).OfType(Of XmlElement)().FirstOrDefault()
        If main Is Nothing Then Return Fault("soap-env:Client", "The body has no _-teldetor_-hrdxMain element")

        Dim mode = Text(main, "Mode").Trim().ToUpperInvariant()
        Dim targetType = Text(main, "Convtargettype").Trim().ToUpperInvariant()
        Dim target = Text(main, "Convtarget").Trim()
        Dim answer As New Answer
        Try
            Select Case mode
                Case "GET_FIELDS"
                    Select Case targetType
                        Case "SAP TABLE" : GetTableFields(target, answer)
                        Case "SAP BATCH" : GetRecording(target, answer)
                        Case "SAP QUERY" : RunQuery(main, answer, False)
                        Case Else : answer.Message("E", $"Target type {targetType} is not supported")
                    End Select
                Case "DOWNLOAD"
                    Select Case targetType
                        Case "SAP TABLE" : Download(main, target, answer)
                        Case "SAP QUERY" : RunQuery(main, answer, True)
                        Case Else : answer.Message("E", $"DOWNLOAD is not supported for {targetType}")
                    End Select
                Case "UPLOAD_EXT", "UPLOAD_DIR", "DELETE"
                    Select Case True
                        Case targetType = "SAP TABLE" AndAlso mode = "DELETE" : DeleteRows(main, target, answer)
                        Case targetType = "SAP TABLE" AndAlso mode = "UPLOAD_EXT" : ModifyRows(main, target, answer)
                        Case targetType = "SAP BATCH" AndAlso mode <> "DELETE" : RunBatch(main, target, mode, answer)
                        Case Else : answer.Message("E", $"{mode} is not supported for {targetType}")
                    End Select
                Case Else
                    answer.Message("E", $"Mode {mode} is not supported")
            End Select
        Catch ex As FormatException
            answer.Message("E", ex.Message)
        End Try
        Return Envelope(answer)
    End Function

#Region "Request reading"

    Private Shared Function Child(parent As XmlElement, name As String) As XmlElement
        Return parent.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(x) x.LocalName = name)
    End Function

    Private Shared Function Text(parent As XmlElement, name As String) As String
        Dim element = Child(parent, name)
        Return If(element Is Nothing, "", element.InnerText)
    End Function

    Private Shared Function Items(main As XmlElement, table As String) As List(Of XmlElement)
        Dim element = Child(main, table)
        If element Is Nothing Then Return New List(Of XmlElement)
        Return element.ChildNodes.OfType(Of XmlElement)().Where(Function(x) x.LocalName = "item").ToList()
    End Function

    ''' <summary>
    ''' The DataTable items joined into records: an item whose Dxcontinue is "X" goes on in the next.
    ''' </summary>
    Private Shared Function Records(main As XmlElement) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder
        Dim open = False
        For Each item In Items(main, "DataTable")
            current.Append(Text(item, "Idata"))
            open = True
            If Text(item, "Dxcontinue") <> "X" Then
                result.Add(current.ToString())
                current.Clear()
                open = False
            End If
        Next
        If open Then result.Add(current.ToString())
        Return result
    End Function

    ''' <summary>
    ''' The OptionsTable lines joined, as the WHERE condition; Nothing when there are none.
    ''' </summary>
    Private Shared Function Where(main As XmlElement) As Condition
        Dim text = String.Concat(Items(main, "OptionsTable").Select(Function(x) SapServer.Text(x, "Text")))
        If text.Trim() = "" Then Return Nothing
        Try
            Return Condition.Parse(text)
        Catch ex As FormatException
            Throw New FormatException($"Invalid WHERE condition '{text.Trim()}': {ex.Message}")
        End Try
    End Function

    Private Function FindTable(name As String, answer As Answer) As SapTable
        Dim table As SapTable = Nothing
        If Not Store.Tables.TryGetValue(name.Trim(), table) Then answer.Message("E", $"Table {name.Trim()} does not exist")
        Return table
    End Function

#End Region

#Region "Reading"

    Private Sub GetTableFields(target As String, answer As Answer)
        Dim table = FindTable(target, answer)
        If table Is Nothing Then Return
        AddFields(answer, table.Fields.Select(Function(f) Tuple.Create(f.Fieldname, f)))
    End Sub

    Private Sub GetRecording(target As String, answer As Answer)
        Dim recording = Store.Recordings.FirstOrDefault(Function(x) String.Equals(x.Key, target, StringComparison.OrdinalIgnoreCase))
        If recording.Value Is Nothing Then
            answer.Message("E", $"Batch input recording {target} does not exist")
            Return
        End If
        For Each line In CType(recording.Value, JsonArray)
            answer.Script.Add({"Command", "Argument1", "Argument2", "Argument3"}.Select(Function(n) If(line(n)?.GetValue(Of String)(), "")).ToArray())
        Next
        answer.Message("S", $"Recording {recording.Key} has {answer.Script.Count} lines")
    End Sub

    ''' <summary>
    ''' Adds FieldsTable lines (name in the answer, field) with offsets in the order given.
    ''' </summary>
    Private Shared Sub AddFields(answer As Answer, fields As IEnumerable(Of Tuple(Of String, SapField)))
        Dim offset = 0
        For Each entry In fields
            Dim f = entry.Item2
            answer.Fields.Add({entry.Item1, offset.ToString(), f.Length.ToString(), f.Type, f.Fieldtext})
            offset += f.Length
        Next
    End Sub

    Private Sub Download(main As XmlElement, target As String, answer As Answer)
        Dim table = FindTable(target, answer)
        If table Is Nothing Then Return
        Dim wanted As New List(Of Tuple(Of String, SapField))
        For Each item In Items(main, "FieldsTable")
            Dim name = Text(item, "Fieldname").Trim()
            Dim f = table.FindField(name)
            If f Is Nothing Then
                answer.Message("E", $"Field {name} does not exist in table {table.Name}")
            Else
                wanted.Add(Tuple.Create(f.Fieldname, f))
            End If
        Next
        If answer.Failed Then Return
        If wanted.Count = 0 Then wanted.AddRange(table.Fields.Select(Function(f) Tuple.Create(f.Fieldname, f)))
        Dim rows = Filter(table, Where(main), answer)
        If rows Is Nothing Then Return
        AddFields(answer, wanted)
        AddRecords(answer, rows, wanted.Select(Function(x) x.Item2).ToList())
    End Sub

    Private Function Filter(table As SapTable, condition As Condition, answer As Answer) As List(Of Dictionary(Of String, String))
        If condition Is Nothing Then Return table.Rows
        For Each fieldName In condition.Names()
            If table.FindField(fieldName) Is Nothing Then
                answer.Message("E", $"Field {fieldName} in the WHERE condition does not exist in table {table.Name}")
                Return Nothing
            End If
        Next
        Return table.Rows.Where(Function(r) condition.Matches(Function(n)
                                                                  Dim f = table.FindField(n)
                                                                  Return f.Typed(r(f.Fieldname))
                                                              End Function)).ToList()
    End Function

    ''' <summary>
    ''' One fixed-width record per row, cut into DataTable items of at most 1024 characters.
    ''' </summary>
    Private Shared Sub AddRecords(answer As Answer, rows As List(Of Dictionary(Of String, String)), fields As List(Of SapField))
        For Each row In rows
            Dim record = String.Concat(fields.Select(Function(f) f.Layout(row(f.Fieldname))))
            Dim start = 0
            Do
                Dim piece = record.Substring(start, Math.Min(ChunkSize, record.Length - start))
                start += piece.Length
                answer.Data.Add({piece.TrimEnd(" "c), If(start < record.Length, "X", ""), piece.Length.ToString()})
            Loop While start < record.Length
        Next
        answer.Message("S", $"{rows.Count} records selected")
    End Sub

    ''' <summary>
    ''' SAP QUERY: DataTable items carry the clauses of the SELECT (Dxcontinue S select list, T table,
    ''' J text after the table, G group by, W where). One table; columns may be *, name, table~name
    ''' and "name AS alias".
    ''' </summary>
    Private Sub RunQuery(main As XmlElement, answer As Answer, withRows As Boolean)
        Dim clauses = Items(main, "DataTable").Select(Function(x) Tuple.Create(Text(x, "Dxcontinue").Trim(), Text(x, "Idata"))).ToList()
        Dim tables = clauses.Where(Function(c) c.Item1 = "T").Select(Function(c) c.Item2.Trim()).ToList()
        ' Only one T clause is accepted, and J text other than "AS alias" is refused below. SAP
        ' Open SQL itself allows joins after the table, so a query that would run on SAP gets an E
        ' message from this stub and no rows.
        If tables.Count <> 1 Then
            answer.Message("E", If(tables.Count = 0, "The query names no table", "Joins are not supported: the query must read one table"))
            Return
        End If
        Dim extra = String.Join(" ", clauses.Where(Function(c) c.Item1 = "J").Select(Function(c) c.Item2.Trim())).Trim()
        Dim tableAlias = ""
        If extra <> "" Then
            Dim m = Regex.Match(extra, "^AS\s+(\w+)$", RegexOptions.IgnoreCase)
            If Not m.Success Then
                answer.Message("E", $"'{extra}' after the table is not supported (no joins)")
                Return
            End If
            tableAlias = m.Groups(1).Value
        End If
        ' GROUP BY clauses that are not blank are refused here, although Open SQL supports
        ' grouping.
        If clauses.Any(Function(c) c.Item1 = "G" AndAlso c.Item2.Trim() <> "") Then
            answer.Message("E", "GROUP BY is not supported")
            Return
        End If
        Dim table = FindTable(tables(0), answer)
        If table Is Nothing Then Return

        Dim columns As New List(Of Tuple(Of String, SapField))
        For Each column In String.Join(" ", clauses.Where(Function(c) c.Item1 = "S").Select(Function(c) c.Item2)).Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
            If column = "*" Then
                columns.AddRange(table.Fields.Select(Function(x) Tuple.Create(x.Fieldname, x)))
                Continue For
            End If
            Dim m = Regex.Match(column, "^(\S+)(\s+AS\s+(\S+))?$", RegexOptions.IgnoreCase)
            Dim f = If(m.Success, table.FindField(m.Groups(1).Value), Nothing)
            If f Is Nothing Then
                answer.Message("E", $"Column {column} does not exist in table {table.Name}")
                Continue For
            End If
            columns.Add(Tuple.Create(If(m.Groups(3).Success, m.Groups(3).Value.ToUpperInvariant(), f.Fieldname), f))
        Next
        If answer.Failed Then Return
        If columns.Count = 0 Then
            answer.Message("E", "The query selects no columns")
            Return
        End If

        Dim whereText = String.Join(" ", clauses.Where(Function(c) c.Item1 = "W").Select(Function(c) c.Item2)).Trim()
        Dim condition As Condition = Nothing
        If whereText <> "" Then
            If tableAlias <> "" Then whereText = Regex.Replace(whereText, "\b" & tableAlias & "~", "", RegexOptions.IgnoreCase)
            condition = Condition.Parse(whereText)
        End If
        Dim options = Where(main)
        Dim rows = Filter(table, condition, answer)
        If rows Is Nothing Then Return
        If options IsNot Nothing Then
            rows = Filter(New SapTable With {.Name = table.Name, .Fields = table.Fields, .Rows = rows}, options, answer)
            If rows Is Nothing Then Return
        End If
        AddFields(answer, columns)
        If withRows Then AddRecords(answer, rows, columns.Select(Function(x) x.Item2).ToList())
    End Sub

#End Region

#Region "Writing"

    ''' <summary>
    ''' The record's tab-separated values, by position, as internal texts of the table's fields.
    ''' </summary>
    Private Shared Function RowValues(table As SapTable, record As String) As Dictionary(Of String, String)
        Dim values = record.Split(ChrW(9))
        If values.Length > table.Fields.Count Then Throw New FormatException($"The record has {values.Length} values, table {table.Name} has {table.Fields.Count} fields")
        Dim result As New Dictionary(Of String, String)
        For i = 0 To table.Fields.Count - 1
            result(table.Fields(i).Fieldname) = table.Fields(i).Normalize(If(i < values.Length, values(i), ""))
        Next
        Return result
    End Function

    Private Sub ModifyRows(main As XmlElement, target As String, answer As Answer)
        Dim table = FindTable(target, answer)
        If table Is Nothing Then Return
        Dim inserted = 0
        Dim updated = 0
        Dim rowNumber = 0
        For Each record In Records(main)
            rowNumber += 1
            Try
                Dim values = RowValues(table, record)
                Dim existing = table.FindRow(values)
                If existing Is Nothing Then
                    table.Rows.Add(values)
                    inserted += 1
                Else
                    For Each pair In values
                        existing(pair.Key) = pair.Value
                    Next
                    updated += 1
                End If
            Catch ex As FormatException
                answer.Message("E", $"Record {rowNumber}: {ex.Message}", rowNumber)
            End Try
        Next
        Store.Save()
        answer.Message("S", $"Table {table.Name}: {inserted} records inserted, {updated} updated")
    End Sub

    Private Sub DeleteRows(main As XmlElement, target As String, answer As Answer)
        Dim table = FindTable(target, answer)
        If table Is Nothing Then Return
        Dim deleted = 0
        Dim rowNumber = 0
        For Each record In Records(main)
            rowNumber += 1
            Try
                Dim values = RowValues(table, record)
                Dim existing = table.FindRow(values)
                If existing Is Nothing Then
                    answer.Message("E", $"Record {rowNumber}: no entry {table.KeyText(values)} in table {table.Name}", rowNumber)
                Else
                    table.Rows.Remove(existing)
                    deleted += 1
                End If
            Catch ex As FormatException
                answer.Message("E", $"Record {rowNumber}: {ex.Message}", rowNumber)
            End Try
        Next
        Store.Save()
        answer.Message("S", $"Table {table.Name}: {deleted} records deleted")
    End Sub

    Private Shared ReadOnly Placeholder As New Regex("#?\[([^\[\]]+)\]#?")

    ''' <summary>
    ''' UPLOAD_DIR runs each record's transaction; UPLOAD_EXT keeps them as an unprocessed session.
    ''' Both are recorded in the sessions list of sap.json.
    ''' </summary>
    Private Sub RunBatch(main As XmlElement, target As String, mode As String, answer As Answer)
        Dim script = Items(main, "ScriptTable").Select(Function(x) {Text(x, "Command").Trim().ToUpperInvariant(), Text(x, "Argument1"), Text(x, "Argument2"), Text(x, "Argument3")}).ToList()
        If Not script.Any(Function(s) s(0) = "TRANSACTION") Then
            answer.Message("E", "The batch script has no TRANSACTION command")
            Return
        End If
        Dim names As New List(Of String)
        For Each line In script
            For Each argument In line.Skip(1)
                For Each m As Match In Placeholder.Matches(argument)
                    If Not names.Contains(m.Groups(1).Value) Then names.Add(m.Groups(1).Value)
                Next
            Next
        Next

        Dim process = (mode = "UPLOAD_DIR")
        Dim transactions As New JsonArray
        Dim rowNumber = 0
        Dim done = 0
        For Each record In Records(main)
            rowNumber += 1
            Dim values = record.Split(ChrW(9))
            If values.Length < names.Count Then
                answer.Message("E", $"Record {rowNumber} has {values.Length} values for the {names.Count} fields of the script ({String.Join(", ", names)})", rowNumber)
                Continue For
            End If
            Dim fill = Function(argument As String) Placeholder.Replace(argument, Function(m) values(names.IndexOf(m.Groups(1).Value)))
            Dim screens As New JsonArray
            Dim screenFields As JsonArray = Nothing
            Dim tcode As String = Nothing
            For Each line In script
                Select Case line(0)
                    Case "TRANSACTION"
                        tcode = fill(line(1)).Trim()
                    Case "SCREEN"
                        screenFields = New JsonArray
                        screens.Add(New JsonObject From {{"program", JsonValue.Create(fill(line(1)).Trim())}, {"dynpro", JsonValue.Create(fill(line(2)).Trim())}, {"fields", screenFields}})
                    Case "FIELD"
                        If screenFields Is Nothing Then
                            screenFields = New JsonArray
                            screens.Add(New JsonObject From {{"program", Nothing}, {"dynpro", Nothing}, {"fields", screenFields}})
                        End If
                        screenFields.Add(New JsonObject From {{"name", JsonValue.Create(fill(line(1)).Trim())}, {"value", JsonValue.Create(fill(line(2)))}})
                End Select
            Next
            Dim transaction As New JsonObject From {{"record", JsonValue.Create(rowNumber)}, {"transaction", JsonValue.Create(tcode)}, {"screens", screens}}
            If process Then
                ' This stub never runs the transaction's screens or their checks. ApplyTransaction
                ' only copies FIELD values named TABLE-FIELD into kept tables. In SAP, batch input
                ' drives the transaction's own program, and that program decides what is stored
                ' and which messages come back.
                Dim result = ApplyTransaction(screens, rowNumber, answer)
                transaction("result") = result
                If result.StartsWith("OK") Then done += 1
            End If
            transactions.Add(transaction)
        Next

        ' An UPLOAD_EXT session is stored with status "New" and stays that way, because nothing in
        ' this server ever processes it. In SAP, a batch input session changes data only when it
        ' is processed later.
        Store.Sessions.Add(New JsonObject From {
            {"name", JsonValue.Create(target)},
            {"mode", JsonValue.Create(mode)},
            {"created", JsonValue.Create(DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ"))},
            {"status", JsonValue.Create(If(process, "Processed", "New"))},
            {"transactions", transactions}})
        Store.Save()
        If process Then
            answer.Message("S", $"Batch {target}: {done} of {rowNumber} transactions processed")
        Else
            answer.Message("S", $"Batch input session {target} created with {transactions.Count} transactions")
        End If
    End Sub

    ''' <summary>
    ''' Writes the FIELD values named TABLE-FIELD of kept tables into those tables, one row per
    ''' table, updating the row with the same key or adding one. BDC_* fields are screen control.
    ''' </summary>
    Private Function ApplyTransaction(screens As JsonArray, rowNumber As Integer, answer As Answer) As String
        Dim perTable As New Dictionary(Of SapTable, Dictionary(Of String, String))
        Try
            For Each screen In screens
                For Each field In CType(screen("fields"), JsonArray)
                    Dim fieldName = field("name").GetValue(Of String)()
                    If fieldName.StartsWith("BDC_", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim dash = fieldName.IndexOf("-"c)
                    If dash <= 0 Then Continue For
                    Dim table As SapTable = Nothing
                    If Not Store.Tables.TryGetValue(fieldName.Substring(0, dash), table) Then Continue For
                    Dim f = table.FindField(fieldName.Substring(dash + 1))
                    If f Is Nothing Then Throw New FormatException($"Field {fieldName} does not exist")
                    If Not perTable.ContainsKey(table) Then perTable(table) = New Dictionary(Of String, String)
                    perTable(table)(f.Fieldname) = f.Normalize(field("value")?.GetValue(Of String)())
                Next
            Next
            If perTable.Count = 0 Then Throw New FormatException("the transaction fills no field of a kept table")
            Dim saved As New List(Of String)
            For Each pair In perTable
                Dim table = pair.Key
                Dim missing = table.Fields.Where(Function(f) f.Key AndAlso Not pair.Value.ContainsKey(f.Fieldname)).Select(Function(f) f.Fieldname).ToList()
                If missing.Count > 0 Then Throw New FormatException($"key field(s) {String.Join(", ", missing)} of {table.Name} have no value")
            Next
            For Each pair In perTable
                Dim table = pair.Key
                Dim existing = table.FindRow(pair.Value)
                If existing Is Nothing Then
                    existing = table.Fields.ToDictionary(Function(f) f.Fieldname, Function(f) f.Normalize(""))
                    table.Rows.Add(existing)
                End If
                For Each value In pair.Value
                    existing(value.Key) = value.Value
                Next
                saved.Add($"{table.Name} {table.KeyText(existing)}")
            Next
            Return "OK " & String.Join("; ", saved)
        Catch ex As FormatException
            answer.Message("E", $"Record {rowNumber}: {ex.Message}", rowNumber)
            Return "ERROR " & ex.Message
        End Try
    End Function

#End Region

#Region "Answer writing"

    Private Shared Function Envelope(answer As Answer) As Reply
        Dim builder As New StringBuilder
        Using writer = XmlWriter.Create(builder, New XmlWriterSettings With {.OmitXmlDeclaration = False, .Encoding = Encoding.UTF8})
            writer.WriteStartElement("soap-env", "Envelope", SoapNs)
            writer.WriteStartElement("soap-env", "Header", SoapNs)
            writer.WriteEndElement()
            writer.WriteStartElement("soap-env", "Body", SoapNs)
            writer.WriteStartElement("n0", "_-teldetor_-hrdxMainResponse", SapNs)
            WriteTable(writer, "DataTable", {"Idata", "Dxcontinue", "Row"}, answer.Data)
            WriteTable(writer, "FieldsTable", {"Fieldname", "Offset", "Length", "Type", "Fieldtext"}, answer.Fields)
            ' Every message here gets the same fixed message class ZDX and the fixed System
            ' DXSTUB. The number is 001 for E and 000 otherwise, and MessageV1 to MessageV4 stay
            ' empty. In SAP, these return-table fields come from the message that was actually
            ' raised.
            WriteTable(writer, "ReturnTable", {"Type", "Id", "Number", "Message", "LogNo", "LogMsgNo", "MessageV1", "MessageV2", "MessageV3", "MessageV4", "Parameter", "Row", "Field", "System"},
                       answer.Messages.Select(Function(m) {m.Item1, "ZDX", If(m.Item1 = "E", "001", "000"), m.Item2, "", "000000", "", "", "", "", "", m.Item3.ToString(), "", "DXSTUB"}).ToList())
            WriteTable(writer, "ScriptTable", {"Command", "Argument1", "Argument2", "Argument3"}, answer.Script)
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Using
        Return Reply.Text(200, builder.ToString().Replace("encoding=""utf-16""", "encoding=""utf-8"""), "text/xml; charset=utf-8")
    End Function

    Private Shared Sub WriteTable(writer As XmlWriter, name As String, columns As String(), rows As List(Of String()))
        writer.WriteStartElement(name)
        For Each row In rows
            writer.WriteStartElement("item")
            For i = 0 To columns.Length - 1
                writer.WriteElementString(columns(i), If(row(i), ""))
            Next
            writer.WriteEndElement()
        Next
        writer.WriteFullEndElement()
    End Sub

    Private Shared Function Fault(code As String, message As String) As Reply
        Dim xml = $"<?xml version=""1.0"" encoding=""utf-8""?><soap-env:Envelope xmlns:soap-env=""{SoapNs}""><soap-env:Body><soap-env:Fault><faultcode>{code}</faultcode><faultstring xml:lang=""en"">{Global.System.Security.SecurityElement.Escape(message)}</faultstring></soap-env:Fault></soap-env:Body></soap-env:Envelope>"
        Return Reply.Text(500, xml, "text/xml; charset=utf-8")
    End Function

#End Region

End Class
