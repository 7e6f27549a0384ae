' Reads and writes a DynamoDB table through the AWS SDK's PartiQL ExecuteStatement call, and lets
' the table act as either a source or a target step. Import runs a SELECT, reads every result
' page, turns each item into JSON and hands that JSON to UnstructuredDataResolver, which builds a
' DataTable shaped by Fields. Export takes the rows from GetData and resolves the statement once
' per row. It replaces each marked parameter with a "?" placeholder and records every row's
' outcome in an upload status that is saved at the end. Both paths first call IsUpdatePartiQl to
' check the statement kind, and both build their client from DynamoDBConn, so a connection must be
' set before either runs.
Imports System.ComponentModel
Imports System.Threading
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports Amazon
Imports Amazon.CognitoIdentity.Model
Imports Amazon.CognitoIdentityProvider.Model
Imports Amazon.DynamoDBv2
Imports Amazon.DynamoDBv2.DocumentModel
Imports Amazon.DynamoDBv2.Model
Imports Amazon.Runtime
Imports Microsoft.Data.Edm
Imports Microsoft.Data.SqlClient

Partial Public Class BLT_DynamoDB
    Inherits _BLT_Table_BaseClass

    Public Const ConstTypeName As String = "DynamoDB"
    ''' <summary>
    ''' Returned by objecttype, whereas TypeName returns ConstTypeName through _TypeName, which the
    ''' constructor sets.
    ''' </summary>
    Public Const ConstObjectType As String = "DXTDynamoDB"
    Private _TypeName As String
    Private _Version As String
    Private _image As Drawing.Image
    ''' <summary>
    ''' Backing field for DynamoDBConn; assign it through the property so the parent links are
    ''' updated.
    ''' </summary>
    Private _DynamoDBConn As BLC_DynamoDB

    <Browsable(False)> <JsonIgnore> <XmlIgnore>
    Public Overrides ReadOnly Property objecttype() As String
        Get
            Return ConstObjectType
        End Get
    End Property

    <Browsable(False)> <JsonIgnore>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    <Browsable(False)> <JsonIgnore>
    Public Overrides ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    <Browsable(False)> <JsonIgnore> <XmlIgnore>
    Public Overrides ReadOnly Property IconName As Drawing.Image
        Get
            Return _image
        End Get
    End Property

    ''' <summary>
    ''' Shared by every instance. Export passes it to DXCP when resolving the statement, and Import
    ''' resolves without a language.
    ''' </summary>
    Public Shared Property DXLanguage As DXLanguageBase = New DXLanguagePartiQL

    <JsonIgnore> <Category("DynamoDB")> <DisplayName("DynamoDB Connection")>
    <Description("Choose a DynamoDB Connection")>
    <System.ComponentModel.Editor(GetType(BL_PropertyGridCollectionsEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property DynamoDBConn As BLC_DynamoDB
        Set(value As BLC_DynamoDB)
            ' Runs before the assignment so that it still receives both the incoming and the
            ' outgoing connection.
            UpdateMyChildsParents(value, _DynamoDBConn)
            _DynamoDBConn = value

        End Set
        Get
            Return _DynamoDBConn
        End Get
    End Property


    ''' <summary>
    ''' Copied into every ExecuteStatementRequest built by Import and by Export.
    ''' </summary>
    <Category("DynamoDB")> <DisplayName("Consistent Read")>
    <Description("The consistency of a read operation. If set to true, then a strongly " &
                 "consistent read is used; otherwise, an eventually consistent read is used.")>
    Public Property ConsistentRead As Boolean = False

    ''' <summary>
    ''' Its leading keyword decides which direction is allowed: Import accepts only SELECT, and
    ''' Export accepts only UPDATE, INSERT or DELETE.
    ''' </summary>
    <DisplayName("PartiQL statement")>
    <System.ComponentModel.Editor(GetType(DXLanguagePartiQL), GetType(Drawing.Design.UITypeEditor))>
    <Description("PartiQL statement to narrow scope of read or update for a DynamoDB table")>
    Public Property PartiQL As String

    ''' <summary>
    ''' FromScript matches GetFields, which for a target step derives its columns from the PartiQL
    ''' script.
    ''' </summary>
    <XmlIgnore> <Browsable(False)>
    Public Overrides ReadOnly Property SourceFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromScript

    <XmlIgnore> <Browsable(False)>
    Public Overrides ReadOnly Property TargetFieldListDerivation As EnumFieldCatalogDerivationType = EnumFieldCatalogDerivationType.FromScript

    <Category("DynamoDB")> <DisplayName("Generated Final Path")>
    <JsonIgnore> <XmlIgnore>
    Public Overrides ReadOnly Property GetFinalPathForUser As String
        Get
            Return "Not yet implemented"
        End Get
    End Property


    ''' <summary>
    ''' Routes the base-class connection onto DynamoDBConn, so the same parent update runs. A value
    ''' that isn't a BLC_DynamoDB fails the conversion at runtime.
    ''' </summary>
    <Browsable(False)> <XmlIgnore> <JsonIgnore>
    Public Overrides Property GenericConnection As _BLC_Connection_BaseClass
        Get
            Return DynamoDBConn
        End Get
        Set(value As _BLC_Connection_BaseClass)
            DynamoDBConn = value
        End Set
    End Property

    Public Overrides Async Function Check(Optional p_DeepCheck As Boolean = False) As Task(Of Boolean)
        Return Await MyBase.Check(p_DeepCheck)
    End Function

    Public Overrides Async Function AddNewWizard(CT As CancellationToken) As Task(Of Boolean)

        Return True
    End Function
    ''' <summary>
    ''' Replaces the current connection through the property setter, so the old connection's parent
    ''' link is handled before the new one is returned.
    ''' </summary>
    Public Overrides Function GetNewConnection() As _BLC_Connection_BaseClass
        DynamoDBConn = New BLC_DynamoDB
        Return DynamoDBConn
    End Function

    ''' <summary>
    ''' ObjectName reads TypeName, which returns _TypeName, so _TypeName has to be assigned first.
    ''' </summary>
    Public Sub New()
        _TypeName = ConstTypeName
        _Version = "2017/001"
        _image = My.Resources.SDResources.Excel
        ObjectName = "New " & TypeName
    End Sub

    Public Overrides Async Function GetFields(CT As CancellationToken) As Task(Of Boolean)
        Dim LockHandle As IDisposable = Nothing
        ' Only target steps take the lock and parse the script; source steps defer entirely to the
        ' base implementation.
        If IsTarget Then
            ' Locks against the current task id, or Guid.Empty when no task id is available. If
            ' the lock fails, the step aborts without touching Fields.
            Dim Lock As Boolean = LockManagement.LockObject(Me, LockHandle, TaskContext.GetCurrentTaskId().GetValueOrDefault(Guid.Empty))
            If Not Lock Then
                Me.DXstatus.Add(C_Message.Level.xAbort, "Unable to import DX Step as it is already locked", C_Message.InteractionLevel.TechnicalSilent)
                Return False
            End If

            ' The Finally releases the lock on every exit from this block, including the early
            ' return when no fields are found.
            Try
                Dim FieldDatable As New DataTable
                ' Fills the columns of FieldDatable with the field variables found in the PartiQL
                ' script; an empty script can yield zero columns.
                DXLangDXFieldVariables.GetFieldVariables(PartiQL, Me, FieldDatable)
                If FieldDatable.Columns.Count = 0 Then
                    Me.DXstatus.Add(C_Message.Level.xError, "Unable to find fields in DynamoDB PartiQL Script", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                End If
                Dim retVal = Await MyBase.GetFields(FieldDatable, CT)
                ' The check is by FieldType, not FieldName. Repeated calls therefore add at most
                ' one "Export Status" field, and any existing field of type "Upload Status"
                ' prevents the addition.
                If Not Fields.Any(Function(x) x.FieldType = "Upload Status") Then
                    Fields.Add(New BLF_Field With {.FieldName = "Export Status", .FieldLength = 0, .FieldType = "Upload Status", .Include = True})
                End If
                ' Stamped in UTC whenever the base call returns, even when retVal is False.
                ConfigLastChanged = Now.ToUniversalTime
                Return retVal
            Catch ex As Exception
                Me.DXstatus.Add(C_Message.Level.xError, "Error during finding fields in the PartiQL Script", ex, C_Message.InteractionLevel.TechnicalSilent)
                Return False
            Finally
                LockHandle.Dispose()
            End Try

        Else
            Return Await MyBase.GetFields(CT)

        End If

    End Function


    Public Overrides Async Function Import(p_Mode As EnumImportMode, CT As CancellationToken) As Task(Of DataTable)

        ' Nothing means the statement began with no recognised keyword, and IsUpdatePartiQl has
        ' already logged the error.
        Dim IsUpdate As Boolean? = IsUpdatePartiQl(PartiQL)
        If Not IsUpdate.HasValue Then
            Return Nothing
        End If

        If IsUpdate.Value Then
            Me.DXstatus.Add(C_Message.Level.xError, "Import step needs to be a select statement, not an update", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If


        Dim NewResult As DataTable = New DataTable

        ' Standard retry mode; the region name is resolved at DXStatementsOnly depth and then
        ' looked up by its system name.
        Dim clientConfig As New AmazonDynamoDBConfig
        clientConfig.RetryMode = RequestRetryMode.Standard
        clientConfig.RegionEndpoint = RegionEndpoint.GetBySystemName(DXCP(DynamoDBConn.RegionName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))

        Try
            ' Every request in Import uses the token from this connection-timeout source.
            Using ConnectionCT = DX.GetCT(DX.CancellationTimeOut.Connection)
#Disable Warning BC42358
                ' The access key id is resolved at the depth that includes secure properties,
                ' while Jelszo is passed as it stands.
                Using client As New AmazonDynamoDBClient(New BasicAWSCredentials(DXCP(DynamoDBConn.SEC___AccessKeyID, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DynamoDBConn.Jelszo), clientConfig)
#Enable Warning BC42358
                    ' Resolved with variables and properties but without DXLanguage, so no
                    ' parameter markers are extracted on this path.
                    Dim ExecuteStatementRequest As New ExecuteStatementRequest With {
                        .Statement = DXCP(PartiQL, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Nothing),
                        .ConsistentRead = ConsistentRead}


                    Dim ExecuteStatementAnswer As ExecuteStatementResponse = Await client.ExecuteStatementAsync(ExecuteStatementRequest, ConnectionCT.Token)

                    ' The first response must be OK; any other status is logged by name and Import
                    ' returns Nothing.
                    Select Case ExecuteStatementAnswer.HttpStatusCode
                        Case System.Net.HttpStatusCode.OK

                        Case Else
                            Me.DXstatus.Add(C_Message.Level.xError, ExecuteStatementAnswer.HttpStatusCode.ToString, C_Message.InteractionLevel.TechnicalSilent)
                            Return Nothing
                    End Select

                    ' Follows the continuation token so every page of the result is read.
                    Dim AllItems As New List(Of Dictionary(Of String, AttributeValue))(ExecuteStatementAnswer.Items)
                    Do While Not String.IsNullOrEmpty(ExecuteStatementAnswer.NextToken)
                        ' The same request object is reused, so the statement and ConsistentRead
                        ' stay the same across pages.
                        ExecuteStatementRequest.NextToken = ExecuteStatementAnswer.NextToken
                        ExecuteStatementAnswer = Await client.ExecuteStatementAsync(ExecuteStatementRequest, ConnectionCT.Token)
                        AllItems.AddRange(ExecuteStatementAnswer.Items)
                    Loop

                    Dim JsonList As New List(Of String)
                    For Each IndItem In AllItems

                        Dim Newlist As New List(Of String)
                        ' Each attribute goes through a one-entry map to a Document and then to
                        ' JSON, and the outer braces are stripped. For example, {"id":"7"} becomes
                        ' "id":"7".
                        For Each IndKey In IndItem
                            Dim Ani As New Dictionary(Of String, AttributeValue)
                            Ani.Add(IndKey.Key, IndKey.Value)
                            Dim AttributeDocument = Document.FromAttributeMap(Ani)
                            Dim AttributeJson = AttributeDocument.ToJson
                            Newlist.Add(AttributeJson.Substring(1, AttributeJson.Length - 2))

                        Next


                        ' Rejoins the attribute fragments into one object per item, e.g. "id":"7"
                        ' and "name":"x" give {"id":"7","name":"x"}.
                        JsonList.Add("{" & String.Join(",", Newlist) & "}")


                    Next


                    ' With zero items the array is "[]".
                    Dim JsonArray As String = "[" & String.Join(",", JsonList) & "]"

                    Dim VariablesDic As List(Of Dictionary(Of String, Object)) = UnstructuredDataResolver.JsonToListOfDictionary(JsonArray)

                    Dim FieldDictionary As New Dictionary(Of String, BLF_Field)
                    ' Keyed by FieldName. If two fields share a name, ToDictionary throws, and the
                    ' outer Catch logs the exception.
                    If Not Fields Is Nothing Then FieldDictionary = Fields.ToDictionary(Function(x) x.FieldName, Function(y) y)
                    ' Resolves the parsed items against the field definitions; the result is
                    ' serialized back to JSON and converted into the returned DataTable.
                    Dim tempList = UnstructuredDataResolver.ResolveArray(Nothing, VariablesDic, FieldDictionary)
                    Dim json As String = System.Text.Json.JsonSerializer.Serialize(tempList)

                    NewResult = UnstructuredDataResolver.ConvertJsonToDataTable(json)
                End Using
                ' A conversion that yields Nothing is replaced by the empty table that
                ' MyScript.MyIntDataConn builds for this step.
                If NewResult Is Nothing Then
                    NewResult = Await MyScript.MyIntDataConn.GetEmptyDataTable(Me)
                End If
                Return NewResult
            End Using
        Catch ex As Exception
            ' After logging, the method returns NewResult, which still holds the empty table
            ' created before the client call unless the conversion had already finished.
            Me.DXstatus.Add(C_Message.Level.xError, "Could not import DynamoDB table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
        End Try

        Return NewResult
    End Function


    ''' <summary>
    ''' Trims, upper-cases and strips CR and LF, then tests the prefix only. "  select * from T"
    ''' gives False, "Update T ..." gives True, and Nothing or text with another start logs an error
    ''' and returns Nothing.
    ''' </summary>
    Public Function IsUpdatePartiQl(PartiQl As String) As Boolean?

        Dim PartiQlTrim = If(PartiQl, "").Trim.ToUpper.Replace(vbCr, "").Replace(vbLf, "")
        If PartiQlTrim.StartsWith("UPDATE") Or PartiQlTrim.StartsWith("INSERT") Or PartiQlTrim.StartsWith("DELETE") Then
            Return True
        ElseIf PartiQlTrim.StartsWith("SELECT") Then
            Return False
        Else
            Me.DXstatus.Add(C_Message.Level.xError, "Incorrect PartiQL statement. It needs to start with SELECT, INSERT, UPDATE, DELETE", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If

    End Function
    Public Overrides Async Function Export(p_mode As EnumImportMode, CT As CancellationToken) As Task(Of Boolean)

        ' Disposed by the Using block. Early returns of False skip SaveToTableOrLog; a normal end
        ' or a caught exception reaches it.
        Dim lUploadStatus As BL_UploadStatus = Await BL_UploadStatus.Init(Me, BL_UploadStatus.EnumLoggingMode.NoIdentifier)

        Using lUploadStatus
            Try
                Dim IsUpdate As Boolean? = IsUpdatePartiQl(PartiQL)
                If Not IsUpdate.HasValue Then
                    Return False
                End If
                If Not IsUpdate.Value Then
                    Me.DXstatus.Add(C_Message.Level.xError, "Export step needs to be an update, not a select", C_Message.InteractionLevel.TechnicalSilent)
                    Return False
                End If

                Using MyIDT As DataTable = Await GetData(p_mode)

                    ' GetData supplies the rows to write; an empty set logs information and
                    ' returns False without creating a client.
                    Dim RecCount As Integer = MyIDT.Rows.Count
                    If RecCount = 0 Then
                        Me.DXstatus.Add(C_Message.Level.xInformation, "Target Table has no records to process", C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If

                    Dim clientConfig As New AmazonDynamoDBConfig
                    clientConfig.RetryMode = RequestRetryMode.Standard
                    clientConfig.RegionEndpoint = RegionEndpoint.GetBySystemName(DXCP(DynamoDBConn.RegionName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
#Disable Warning BC42358
                    Using client As New AmazonDynamoDBClient(New BasicAWSCredentials(DXCP(DynamoDBConn.SEC___AccessKeyID, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), DynamoDBConn.Jelszo), clientConfig)
#Enable Warning BC42358

                        Dim ExecuteStatementAnswer As ExecuteStatementResponse

                        ' Each row gets its own request and parameter list, and
                        ' DXstatus.CurrentDataRow is pointed at the row before its statement is
                        ' resolved.
                        For Each CurrentRowT As DataRow In MyIDT.Rows
                            Dim ExecuteStatementRequest As New ExecuteStatementRequest
                            Me.DXstatus.CurrentDataRow = CurrentRowT
                            Dim ParameterList As New List(Of AttributeValue)

                            Dim Tester = 0

                            ' Resolved again for every row with DXLanguage, and the result is
                            ' scanned for parameter markers.
                            Dim ResultField = DXCP(PartiQL, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, DXLanguage)


                            ' Each marked value is replaced by "?", and its text is added in order
                            ' as a string (S) parameter. For example, "SET
                            ' a=<DXDDBParameterStart>x<DXDDBParameterEnd> WHERE
                            ' k=<DXDDBParameterStart>7<DXDDBParameterEnd>" becomes "SET a=? WHERE
                            ' k=?" with parameters "x" and "7". The loop exits when no start
                            ' marker remains or a start has no end.
                            While Not Tester = -1

                                Dim I1 = ResultField.IndexOf("<DXDDBParameterStart>", Tester)
                                If I1 = -1 Then Exit While
                                Dim I2 = ResultField.IndexOf("<DXDDBParameterEnd>", I1)
                                If I2 = -1 Then Exit While
                                Dim ParamStatus = ResultField.Substring(I1 + "<DXDDBParameterStart>".Length, I2 - I1 - "<DXDDBParameterStart>".Length)
                                ParameterList.Add(New AttributeValue With {.S = ParamStatus})
                                ' Removes the inner text plus both marker lengths at I1 and
                                ' inserts a single "?", so each later search runs over the
                                ' shortened text.
                                ResultField = ResultField.Remove(I1, ParamStatus.Length + ("<DXDDBParameterStart>").Length + ("<DXDDBParameterEnd>").Length).Insert(I1, "?")

                                Tester += 1

                            End While
                            With ExecuteStatementRequest
                                .Statement = ResultField
                                .Parameters = ParameterList
                                ' In GetFields mode, each request is limited to one item.
                                If p_mode = EnumImportMode.GetFields Then .Limit = 1
                                .ConsistentRead = Me.ConsistentRead
                            End With

                            Try
                                ' Export requests use the caller's token.
                                ExecuteStatementAnswer = Await client.ExecuteStatementAsync(ExecuteStatementRequest, CT)
                            Catch ex As AmazonDynamoDBException
                                Dim aex As AmazonDynamoDBException = ex

                                If aex.ErrorCode = "DuplicateItemException" Then
                                    ExecuteStatementAnswer = Nothing
                                    lUploadStatus.AddMessageWithKeys(CurrentRowT, aex.Message)
                                    Continue For
                                Else
                                    ExecuteStatementAnswer = Nothing
                                    lUploadStatus.AddMessageWithKeys(CurrentRowT, aex.Message)
                                    Continue For
                                End If
                            Catch ex As Exception
                                Throw
                            End Try
                            ' Records the status name for each row, e.g. "OK".
                            Select Case ExecuteStatementAnswer.HttpStatusCode
                                Case System.Net.HttpStatusCode.OK
                                    lUploadStatus.AddMessageWithKeys(CurrentRowT, ExecuteStatementAnswer.HttpStatusCode.ToString)
                                Case Else
                                    lUploadStatus.AddMessageWithKeys(CurrentRowT, ExecuteStatementAnswer.HttpStatusCode.ToString)
                            End Select


                        Next

                    End Using
                End Using
            Catch ex As Exception
                ' Rows recorded before the failure are still saved, because execution continues to
                ' SaveToTableOrLog.
                Me.DXstatus.Add(C_Message.Level.xError, "Could not export DynamoDB table", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Finally
            End Try
            Return Await lUploadStatus.SaveToTableOrLog(CT)

        End Using


    End Function

End Class
