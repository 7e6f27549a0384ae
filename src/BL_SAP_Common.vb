''' <summary>
''' Exchanges table data with an SAP system through a single SOAP operation, in both directions.
''' SAPSOAPAsync builds one request from the table: exported rows, a SELECT statement split into
''' tagged pieces by AnalyzeSelectQuery, a batch script parsed with the shared BatchDXLanguage, and
''' field and filter definitions. It sends the request with the connection's credentials. It then
''' logs the returned messages and either rewrites the batch script or builds a DataTable from the
''' fixed-width records in the response. Every failure is reported on the table's DXstatus and
''' turned into a Nothing result rather than an exception.
''' </summary>
Public Class BL_SAP_Common
    Private Shared DXLanguage As New DXLanguageSAPBatch
    ''' <summary>
    ''' Shared by all calls: SAPSOAPAsync passes this instance to DXStatement.FindNext when it
    ''' splits a batch script into statements.
    ''' </summary>
    Private Shared BatchDXLanguage As New DXLanguageSAPBatch


    ''' <summary>
    ''' Rewrites every "#[" to "[" and every "]#" to "]" wherever they occur, so "#[MATNR]#" becomes
    ''' "[MATNR]"; a lone "]#" outside a field marker is shortened too.
    ''' </summary>
    Public Shared Function TemporaryDownGradeFieldVariables(ByVal NewScript As String) As String
        'Temporary Fix: The new batch script uses #[ ]# instead of [ ] to differentiate filed variables.....
        Dim TempS As String = NewScript.Replace("#[", "[")
        TempS = TempS.Replace("]#", "]")
        Return TempS
    End Function
    ''' <summary>
    ''' One tagged piece of a SELECT statement: S is the select list, T a table name, J the text
    ''' between a table and the next keyword (join type or ON condition), G the group-by list, W the
    ''' where clause.
    ''' </summary>
    Public Class SAPSelectObject
        Public Property Statement As String

        Public Property StatementIndicator As Char
    End Class

    ''' <summary>
    ''' Walks the space-separated tokens once and closes the current piece at each keyword. For
    ''' "SELECT a, b FROM t1 JOIN t2 ON x = y WHERE c = 1" the result is S " a, b", T "t1", J " JOIN
    ''' ", T "t2", J " ON x = y", W " c = 1". Keywords are matched only as whole tokens,
    ''' case-insensitively. DXO is not read.
    ''' </summary>
    Public Shared Function AnalyzeSelectQuery(DXO As _BL_GENERICITem_BaseClass, SQLStatement As String) As List(Of BL_SAP_Common.SAPSelectObject)
        ' Line breaks and tabs become spaces so Split sees one token stream; a space after each
        ' comma keeps "a,b" from staying a single token.
        Dim TokenizerInput As String = SQLStatement.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Replace(",", ", ")
        ' Only the first " GROUP BY " is joined into the single token "GROUP#BY" so the loop can
        ' match it as one keyword. Mid starts at the position plus 11, which is the character
        ' after the ten-character phrase.
        Dim GroupByPosition As Integer = TokenizerInput.ToUpper.IndexOf(" GROUP BY ")
        If GroupByPosition = -1 Then
            'Do nothing
        Else
            TokenizerInput = Left(TokenizerInput, GroupByPosition) + " GROUP#BY " + Mid(TokenizerInput, GroupByPosition + 11)
        End If
        ' Runs of spaces produce empty tokens; the Case "" branch below skips them.
        Dim SplitInput() As String = TokenizerInput.Split(" ")

        Dim ResultCollection As New List(Of BL_SAP_Common.SAPSelectObject)
        ' Text before the first SELECT goes into this initial piece, which has no indicator set
        ' and a Nothing statement; it is added at the end or at the next FROM, JOIN, GROUP BY or
        ' WHERE.
        Dim CurrentLineObject As New BL_SAP_Common.SAPSelectObject
        For Each Favorites In SplitInput
            Select Case Favorites.ToUpper()
                Case "SELECT"
                    CurrentLineObject = New BL_SAP_Common.SAPSelectObject
                    CurrentLineObject.StatementIndicator = "S"
                    CurrentLineObject.Statement = ""
                Case "FROM"
                    ResultCollection.Add(CurrentLineObject)
                    CurrentLineObject = New BL_SAP_Common.SAPSelectObject
                    CurrentLineObject.StatementIndicator = "T"
                    CurrentLineObject.Statement = ""
                ' The join keyword is appended to the current J piece, so "INNER JOIN" yields J "
                ' INNER JOIN ". The new T piece then expects the joined table name.
                Case "JOIN"
                    CurrentLineObject.Statement += " JOIN "
                    ResultCollection.Add(CurrentLineObject)
                    CurrentLineObject = New BL_SAP_Common.SAPSelectObject
                    CurrentLineObject.Statement = ""
                    CurrentLineObject.StatementIndicator = "T"
                Case "GROUP#BY"
                    ResultCollection.Add(CurrentLineObject)
                    CurrentLineObject = New BL_SAP_Common.SAPSelectObject
                    CurrentLineObject.StatementIndicator = "G"
                    CurrentLineObject.Statement = ""
                Case "WHERE"
                    ResultCollection.Add(CurrentLineObject)
                    CurrentLineObject = New BL_SAP_Common.SAPSelectObject
                    CurrentLineObject.StatementIndicator = "W"
                    CurrentLineObject.Statement = ""
                Case ""
                Case Nothing
                Case Else
                    CurrentLineObject.Statement += " " + Favorites
                    ' A T piece holds exactly one token: the table name closes it at once, and a J
                    ' piece starts to collect whatever follows, such as ON conditions or an alias.
                    If CurrentLineObject.StatementIndicator = "T" Then
                        CurrentLineObject.Statement = CurrentLineObject.Statement.Trim()
                        ResultCollection.Add(CurrentLineObject)
                        CurrentLineObject = New BL_SAP_Common.SAPSelectObject
                        CurrentLineObject.StatementIndicator = "J"
                    End If
            End Select
        Next
        ' Adds the last open piece, for example the WHERE clause, which no keyword closed.
        ResultCollection.Add(CurrentLineObject)
        'Filter out unused objects
        ResultCollection = ResultCollection.Where(Function(x) x.StatementIndicator <> "T" OrElse x.Statement <> "(").ToList
        Return ResultCollection

    End Function

    ''' <summary>
    ''' Returns the imported table for ImportAll, an empty schema table for GetFields, and Nothing
    ''' for ExportAll, for a SAP QUERY call other than ImportAll, when user messages came back on
    ''' import, or on any exception. AdditionalInfo is not sent; a fixed value is used instead.
    ''' </summary>
    Public Shared Async Function SAPSOAPAsync(DXTable As _BLT_Table_BaseClass, CallType As _BLT_Table_BaseClass.EnumImportMode, SAPTargetType As String, SAPTarget As String, Mode As String, AdditionalInfo As String) As Task(Of DataTable)
        Dim DiagnosticString As String = ""
        Dim DiagnosticStringS As String = ""
        Dim DiagnosticStringAnd As String = ""
        Dim DiagnosticStringOpt As String = ""
        Dim Parameters As New _teldetor_hrdxMain
        Dim ParametersResponse As New _teldetor_hrdxMainResponse1
        Dim Culture As New System.Globalization.CultureInfo("en-US")
        ' This is set on the connection's binding object before the client is constructed from it,
        ' so it also stays in effect for later uses of that connection.
        CType(DXTable.GenericConnection, BLC_SAP).Binding.MaxReceivedMessageSize = 1000000000
        Try
            Using SAPSOAPService As New _TELDETOR_CLOUDDXSOAPCONNECTOR3Client(CType(DXTable.GenericConnection, BLC_SAP).Binding, CType(DXTable.GenericConnection, BLC_SAP).EndPoint)

                ' The target is upper-cased and cut to its first 255 characters.
                Parameters.Convtarget = Left(UCase(SAPTarget), 255)
                Parameters.Convtargettype = UCase(SAPTargetType)
                Parameters.Mode = Mode
                Parameters.AdditionalInfo = UCase("{""PARALLEL"":3,""TIMEOUT"":9999}")
                Dim SAPData As New List(Of _teldetor_hrdxData)
                Dim OK As Boolean = True

                Dim LocalTable As DataTable

                ' OK is always True here, so each test reads as "if the condition in parentheses
                ' holds". Export takes precedence over the SAP QUERY branch.
                If OK = (CallType = _BLT_Table_BaseClass.EnumImportMode.ExportAll) Then
                    'Preprocess
                    Dim PreprocessTable As DataTable = Await DXTable.GetData(CallType)
                    Try
                        If PreprocessTable Is Nothing Then
                            Throw New Exception("No Data is available to export")
                        End If
                        Dim DataString As String = ""
                        ' Each row becomes one tab-separated line, which is sent in 1024-character
                        ' chunks. Every chunk except the last is flagged "X". For example, 2500
                        ' characters give 1024 "X", 1024 "X" and 452 " ". A line of exactly 1024
                        ' characters is sent as one chunk flagged " ". A line that joins to ""
                        ' sends nothing.
                        For Each Row As DataRow In PreprocessTable.Rows
                            DataString = String.Join(vbTab, Row.ItemArray)
                            Do While Not DataString = ""
                                Dim CurrentData As New _teldetor_hrdxData
                                If Len(DataString) > 1024 Then
                                    CurrentData.Idata = Left(DataString, 1024)
                                    DataString = DataString.Remove(0, 1024)
                                    If Not DataString = "" Then CurrentData.Dxcontinue = "X"
                                Else
                                    CurrentData.Idata = DataString
                                    CurrentData.Dxcontinue = " "
                                    DataString = ""
                                End If
                                SAPData.Add(CurrentData)
                            Loop
                        Next
                    Finally
                        ' The exported table is disposed even when building the chunks fails. A
                        ' missing table is raised as an error and ends in the outer handler.
                        If PreprocessTable IsNot Nothing Then PreprocessTable.Dispose()
                    End Try
                ElseIf OK = (SAPTargetType = "SAP QUERY") Then
                    ' Each tagged SELECT piece travels as one data line, with its text in Idata
                    ' and its indicator letter in Dxcontinue.
                    Dim SQLObjects = BL_SAP_Common.AnalyzeSelectQuery(DXTable, SAPTarget)

                    Select Case CallType
                        Case _BLT_Table_BaseClass.EnumImportMode.ImportAll
                            For Each Favorites In SQLObjects
                                Dim CurrentData As New _teldetor_hrdxData
                                CurrentData.Idata = Favorites.Statement
                                CurrentData.Dxcontinue = Favorites.StatementIndicator
                                SAPData.Add(CurrentData)
                            Next
                        Case _BLT_Table_BaseClass.EnumImportMode.GetFields
                            ' For SAP QUERY, only ImportAll calls the service; every other call
                            ' type returns before any request is built.
                            Return Nothing
                        Case Else
                            Return Nothing
                    End Select
                Else
                End If


                Parameters.DataTable = SAPData.ToArray()
                Dim SAPScript As New List(Of _teldetor_hrdxScript)
                ' A script is sent only when a SAP BATCH table is exported; for other calls an
                ' empty script table goes out.
                If SAPTargetType = "SAP BATCH" And CallType = _BLT_Table_BaseClass.EnumImportMode.ExportAll Then
                    Dim Pointer As Integer = 0
                    ' The stored script first has its #[ ]# markers reduced to [ ], then goes
                    ' through DXCP with variables and properties resolved, before it is parsed.
                    Dim CrawlString As String = DXTable.DXCP(BL_SAP_Common.TemporaryDownGradeFieldVariables(CType(DXTable, BLT_SAP_BATCH).SAPScriptNew), DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell)
                    Do
                        ' FindNext scans from Pointer and returns Nothing when no statement
                        ' remains, which ends the loop. Comment statements are skipped but still
                        ' advance Pointer.
                        Dim CurrentStatement As DXStatement = DXStatement.FindNext(DXTable, CrawlString, Pointer, False, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, BL_SAP_Common.BatchDXLanguage)
                        If CurrentStatement Is Nothing Then Exit Do
                        If CurrentStatement.DXStatementType = DXStatement.DXStatementTypes.DXComments Then
                            'Do nothing
                        Else
                            Dim CurrentScriptLine As New _teldetor_hrdxScript
                            CurrentScriptLine.Command = CurrentStatement.Token.ToUpper()
                            ' Only the first three arguments are sent; missing ones stay Nothing
                            ' through ElementAtOrDefault.
                            CurrentScriptLine.Argument1 = CurrentStatement.Arguments.ElementAtOrDefault(0)
                            CurrentScriptLine.Argument2 = CurrentStatement.Arguments.ElementAtOrDefault(1)
                            CurrentScriptLine.Argument3 = CurrentStatement.Arguments.ElementAtOrDefault(2)
                            SAPScript.Add(CurrentScriptLine)
                        End If
                        ' Restarting one character past the statement's end keeps the next search
                        ' from finding the same statement again.
                        Pointer = CurrentStatement.StatementEnds + 1


                    Loop
                Else
                End If
                Parameters.ScriptTable = SAPScript.ToArray()


                Dim Fields As New List(Of RfcDbFld)
                Dim Options As New List(Of RfcDbOpt)
                ' Field and option tables are filled only for ImportAll; for other calls they are
                ' sent empty.
                If CallType = _BLT_Table_BaseClass.EnumImportMode.ImportAll Then
                    For Each Favorites In DXTable.Fields
                        Dim CurrentField As New RfcDbFld
                        ' An included field is sent with its upper-cased name and length, and with
                        ' its type mapped to D, P or $, or to C for any other type.
                        If Favorites.Include Then
                            CurrentField.Fieldname = UCase(Favorites.FieldName)
                            CurrentField.Type = Favorites.FieldType
                            Select Case Favorites.FieldType
                                Case "Date"
                                    CurrentField.Type = "D"
                                Case "Number"
                                    CurrentField.Type = "P"
                                Case "Currency"
                                    CurrentField.Type = "$"
                                Case Else
                                    CurrentField.Type = "C"
                            End Select
                            CurrentField.Length = Favorites.FieldLength.ToString
                            Fields.Add(CurrentField)
                        Else
                            'Do not include
                        End If
                        'Find Not included but information needed
                        If DXC.NZ(Favorites.Filter, "").Trim = "" Then
                            'Nothing to add
                        Else
                            Dim CurrentOption As New RfcDbOpt
                            ' Every field with a non-blank filter adds an option, whether or not
                            ' the field is included; options after the first start with " AND ".
                            ' For example, a filter "= 'X'" on field werks gives " AND WERKS =
                            ' 'X'".
                            CurrentOption.Text = IIf(Options.Count > 0, " AND ", "").ToString + UCase(Favorites.FieldName) + " " + DXTable.DXCP(Favorites.Filter, DXStatement.ResolutionDepth.DXStatementsOnly)
                            Options.Add(CurrentOption)
                        End If

                    Next
                    ' The table-level filter is resolved, its double quotes are turned into single
                    ' quotes, and it is wrapped in parentheses, then appended after the per-field
                    ' options.
                    If DXC.NZ(DXTable.Filter, "").Trim = "" Then
                        'Do nothing
                    Else
                        DiagnosticStringOpt = DXTable.DXCP(DXC.NZ(DXTable.Filter, ""), DXStatement.ResolutionDepth.DXStatementsOnly)
                        DiagnosticStringOpt = " ( " + Replace(DiagnosticStringOpt, """", "'") + " ) "
                        ' The wrapped text is never empty, so a separate " AND " line is added
                        ' whenever at least one per-field option exists.
                        If Options.Count > 0 And Not DiagnosticStringOpt = "" Then
                            Dim CurrentOptI As New RfcDbOpt
                            CurrentOptI.Text = " AND "
                            Options.Add(CurrentOptI)

                        End If

                        Do While Not DiagnosticStringOpt = ""
                            Dim CurrentOpt As New RfcDbOpt
                            ' Each option line is cut at the first space at or after character 40,
                            ' so every line but the last is at least 40 characters long. The space
                            ' at the cut ends one line and also starts the next. Text with no
                            ' space past character 40 stays on one line of any length.
                            Dim BreakPoint As Integer = InStr(40, DiagnosticStringOpt, " ")
                            If BreakPoint > 0 Then
                                CurrentOpt.Text = Left(DiagnosticStringOpt, BreakPoint)
                                DiagnosticStringOpt = Mid(DiagnosticStringOpt, BreakPoint)
                            Else
                                CurrentOpt.Text = DiagnosticStringOpt
                                DiagnosticStringOpt = ""
                            End If
                            Options.Add(CurrentOpt)
                        Loop
                    End If

                End If
                Parameters.FieldsTable = Fields.ToArray()
                Parameters.OptionsTable = Options.ToArray()

                ' The user name goes through DXCP; the password is passed unchanged. Both are set
                ' before the call so they apply to this request.
                SAPSOAPService.ClientCredentials.UserName.UserName = DXTable.DXCP(CType(DXTable.GenericConnection, BLC_SAP).SEC___SAPUser, DXStatement.ResolutionDepth.DXStatementsOnly)
                SAPSOAPService.ClientCredentials.UserName.Password = CType(DXTable.GenericConnection, BLC_SAP).Jelszo
                SAPSOAPService.InnerChannel.OperationTimeout = New TimeSpan(0, 0, DX.ScriptWorker.ConnectionTimeOutInSeconds)
                ParametersResponse = Await SAPSOAPService._teldetor_hrdxMainAsync(Parameters)

                Dim SAPMessageCount As Integer = 0
                ' Messages of type E or A, or with a blank type, are logged as errors tagged with
                ' the reported row, in the form type, id and number. Logging stops with a warning
                ' once 50 have been counted.
                If ParametersResponse._teldetor_hrdxMainResponse.ReturnTable.Length > 0 Then
                    Dim ResultCollection() As Bapiret2 = ParametersResponse._teldetor_hrdxMainResponse.ReturnTable
                    For Indexer As Integer = 0 To ResultCollection.Length - 1
                        Dim CurrentResult As Bapiret2 = ResultCollection(Indexer)
                        If "EA ".Contains(CurrentResult.Type) Then
                            Dim RowIndex As Integer = CurrentResult.Row
                            DXTable.DXstatus.UpdateFunctionalContext(DXTable.ObjectName, CurrentResult.Row.ToString)
                            DXTable.DXstatus.Add(C_Message.Level.xError, CurrentResult.Message, CurrentResult.Type + CurrentResult.Id + CurrentResult.Number, C_Message.InteractionLevel.EndUser)
                            SAPMessageCount += 1
                        End If
                        If SAPMessageCount = 50 Then
                            DXTable.DXstatus.Add(C_Message.Level.xWarning, "Importing/Exportin Web Data - Too many messages received", C_Message.InteractionLevel.EndUser)
                            Exit For
                        End If
                    Next
                End If
                ' On export the returned messages are only logged. On any other call, even one
                ' counted message makes the result Nothing.
                If CallType = _BLT_Table_BaseClass.EnumImportMode.ExportAll Then
                    'Nothing to analyze
                ElseIf SAPMessageCount > 0 Then
                    DXTable.DXstatus.Add(C_Message.Level.xError, $"User messages exist ({SAPMessageCount})", C_Message.InteractionLevel.TechnicalSilent)
                    Return Nothing
                Else
                    'No error but nothing to analyze -> Continue
                End If
                ' GetFields on a SAP BATCH table replaces the stored script with the script
                ' returned by the service, as one formatted line per entry, each ending in CRLF.
                If DXTable.TypeName = "SAP BATCH" And CallType = _BLT_Table_BaseClass.EnumImportMode.GetFields Then
                    CType(DXTable, BLT_SAP_BATCH).SAPScriptNew = Nothing
                    For Each Favorites In ParametersResponse._teldetor_hrdxMainResponse.ScriptTable
                        CType(DXTable, BLT_SAP_BATCH).SAPScriptNew += DXLanguageSAPBatch.ConvertToFormattedScriptLine(Favorites.Command, Favorites.Argument1, Favorites.Argument2, Favorites.Argument3) + vbCrLf
                    Next
                Else
                    'Do Nothing
                End If
                If CallType = _BLT_Table_BaseClass.EnumImportMode.ExportAll Then
                    Return Nothing
                Else
                    'postprocess
                    LocalTable = New DataTable()
                    ' Columns follow the response's field list: P becomes Decimal, D becomes
                    ' DateTime, and every other type becomes String. The field text becomes the
                    ' caption.
                    For Each Favorites In ParametersResponse._teldetor_hrdxMainResponse.FieldsTable
                        Dim CurrentCol As DataColumn
                        Select Case Favorites.Type
                            Case "P"
                                CurrentCol = LocalTable.Columns.Add(Favorites.Fieldname, GetType(Decimal))
                            Case "D"
                                CurrentCol = LocalTable.Columns.Add(Favorites.Fieldname, GetType(DateTime))
                                CurrentCol.AllowDBNull = True
                            Case Else
                                CurrentCol = LocalTable.Columns.Add(Favorites.Fieldname, GetType(String))
                        End Select
                        CurrentCol.Caption = Favorites.Fieldtext
                    Next
                    ' For GetFields the empty table carries only the column layout.
                    If CallType = _BLT_Table_BaseClass.EnumImportMode.GetFields Then
                        'Do not export data
                        Return LocalTable
                    End If
                    Dim SAPReturnData As String = ""
                    ' A record may span several chunks. Chunks are appended until one is not
                    ' flagged "X", and only then is the row built.
                    For Each Data As _teldetor_hrdxData In ParametersResponse._teldetor_hrdxMainResponse.DataTable
                        Dim ByteSS As Byte() = System.Text.Encoding.UTF8.GetBytes(Data.Idata)
                        SAPReturnData += Data.Idata
                        ' The chunk is padded with spaces to the length in its Row value so the
                        ' fixed offsets still line up. For example, a 1000-character chunk with
                        ' Row 1024 gets 24 spaces.
                        Dim Ujszoveg As Integer = CInt(Data.Row) - Len(Data.Idata)
                        If Ujszoveg > 0 Then
                            SAPReturnData += Space(Ujszoveg)
                        End If
                        If Data.Dxcontinue = "X" Then
                        Else
                            Dim NewRow As DataRow = LocalTable.NewRow()
                            For Each Favorites In ParametersResponse._teldetor_hrdxMainResponse.FieldsTable

                                Select Case Favorites.Type
                                    Case "P"
                                        ' Offsets in the field list are zero-based, so one is
                                        ' added for Mid. A P value that CDec cannot convert raises
                                        ' and ends the whole import through the outer handler.
                                        NewRow(Favorites.Fieldname) = CDec(Mid(SAPReturnData, CInt(Favorites.Offset) + 1, CInt(Favorites.Length)))
                                    Case "D"
                                        Dim TempDate As String = Mid(SAPReturnData, CInt(Favorites.Offset) + 1, CInt(Favorites.Length))
                                        Dim ReturningDate As Date
                                        ' The date "00000000" and any text that does not parse as
                                        ' yyyyMMdd leave the cell as DBNull.
                                        If TempDate.Trim() = "00000000" Then
                                            'Nothing to do = Null
                                        ElseIf Date.TryParseExact(TempDate.Trim(), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ReturningDate) Then
                                            Try
                                                NewRow(Favorites.Fieldname) = ReturningDate
                                            Catch

                                            Finally
                                                'Not working - leave null
                                            End Try
                                        Else
                                            'Not working - leave null
                                        End If
                                    Case Else
                                        ' Character values keep their padding; they are not
                                        ' trimmed.
                                        NewRow(Favorites.Fieldname) = Mid(SAPReturnData, CInt(Favorites.Offset) + 1, CInt(Favorites.Length))
                                End Select
                            Next
                            LocalTable.Rows.Add(NewRow)
                            ' The record buffer is cleared so the next chunk starts a new record.
                            SAPReturnData = ""
                        End If
                    Next
                    Return LocalTable
                End If

            End Using

        Catch ex As Exception
            ' The full exception text goes to the end user, and the message with its inner
            ' exception is logged silently for technical use. The call then returns Nothing
            ' instead of rethrowing.
            DXTable.DXstatus.Add(C_Message.Level.xError, "SAP Communication Error", ex.ToString, C_Message.InteractionLevel.EndUser)
            DXTable.DXstatus.Add(C_Message.Level.xError, ex.Message, DXC.NZ(ex.InnerException, "").ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try

    End Function
End Class
