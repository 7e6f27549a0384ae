' Resolves a "#DX" statement into replacement text stored in ResultScript, and reports the outcome
' through ResolutionStatus. Execute inspects the first argument and dispatches on it. A leading
' "!" goes to DXBuiltInConst for key codes, dates, folders, status counters, table checks and file
' conversions. A leading "?" tests whether a connection parameter has a value. A single plain
' argument is looked up by GetUserConstant among the script's user constants. Boolean answers come
' back as the comparison text "( 1 = 1 )" or "( 1 = 0 )", so the result can be embedded in a
' condition. Any exception raised in these paths is logged, and the statement is marked Failed.
Imports System.Threading.Tasks
Imports OpenQA.Selenium.DevTools.V133.Runtime
Imports OpenQA.Selenium.Interactions
Imports BririNia.DXLanguage_Base
Imports BririNia.DXLanguage_Base.DXStatement
Imports BririNia.DXLanguage_Base.Interfaces
Imports BririNia.DXStatement

Public Class DXLangDXParameter
    Inherits DXStatement

    Public Const DXC_Token As String = "#DX"
    ''' <summary>
    ''' Booleans are written as always-false and always-true comparison text rather than True/False,
    ''' so the substituted text can stand as a predicate in the surrounding script.
    ''' </summary>
    Private Const Result_False As String = "( 1 = 0 )"
    Private Const Result_True As String = "( 1 = 1 )"

    Public Overrides Property Token As String = DXC_Token
    Public Overrides ReadOnly Property DXStatementType() As DXStatement.DXStatementTypes = DXStatement.DXStatementTypes.DXStaticScriptResolvers

    Public Overrides Sub Execute(ResolutionDepth As ResolutionDepth)
        Try
            ' Clears any earlier result, so a branch that sets no value leaves Nothing behind.
            ' Final is the default status, which each branch may then overwrite.
            ResultScript = Nothing
            ResolutionStatus = EnumResolutionStatus.Final
            If Arguments Is Nothing OrElse Arguments(0) Is Nothing Then
                ResolutionStatus = EnumResolutionStatus.Failed
                Exit Sub
            End If

            ' Select Case True tests the cases in order and takes the first that holds. The prefix
            ' checks therefore win over the argument-count checks; for example "!FOLDEROF" with a
            ' path argument still reaches the built-in handler.
            Select Case True
                Case Arguments(0).StartsWith("!") ' Built IN Constants

                    ResolutionStatus = DXBuiltInConst(Arguments, ResolutionDepth)
                    Exit Select

                Case Arguments(0).StartsWith("?")

                    If Arguments.Count > 1 Then
                        DXO.DXstatus.Add(C_Message.Level.xError, $"You may no longer use connection property checks : {StatementScript}", C_Message.InteractionLevel.TechnicalSilent)
                        Exit Sub

                    End If

                    ' Connection parameters are keyed with a leading "@". For example, "? Server "
                    ' becomes "Server" after Substring(1) and Trim, and it matches a key such as
                    ' "@server " because both sides are trimmed and compared ignoring case.
                    Dim param As BL_USERConstants = DXO.MyScript.ConnectionParameters.Find(Function(x) String.Equals(x.Key.Trim(), "@" & Arguments(0).Substring(1).Trim(), StringComparison.InvariantCultureIgnoreCase))
                    If param Is Nothing Then
                        ResultScript = Result_False
                        DXO.DXstatus.Add(C_Message.Level.xError, $"Parameter or Connection does not exist to check its value: {Arguments(0)}", C_Message.InteractionLevel.TechnicalSilent)
                    ElseIf String.IsNullOrEmpty(param.RunTimeValue(DXO, False)) Then
                        ResultScript = Result_False
                    Else
                        ResultScript = Result_True
                    End If

                    ResolutionStatus = DXStatement.EnumResolutionStatus.Final

                Case Arguments.Count = 1 'Global Constants

                    ' GetUserConstant may return UnResolved for password constants. The statement
                    ' then stays pending instead of failing.
                    ResolutionStatus = GetUserConstant(Arguments(0), ResolutionDepth)


                ' Extra arguments without a "!" or "?" prefix are rejected. The earlier cases have
                ' already claimed every prefixed form.
                Case Arguments.Count > 1

                    ResolutionStatus = EnumResolutionStatus.Failed
                    DXO.DXstatus.Add(C_Message.Level.xError, $"Obsolete #DX() Usage of ConnectionObject for {Arguments(0)} {Arguments(1)}", C_Message.InteractionLevel.TechnicalSilent)
                    Exit Sub

                Case Else
                    ResolutionStatus = GETConstantfromDB(Arguments, ResolutionDepth)

            End Select


        Catch ex As Exception
            ' DXBuiltInConst and GetUserConstant have no handlers of their own, so their
            ' exceptions land here. That includes a bad index or cast, a missing file and invalid
            ' Base64, and each one turns the statement into Failed.
            DXO.DXstatus.Add(C_Message.Level.xError, "Unable to evaulate DX statement: " & StatementScript, ex, C_Message.InteractionLevel.TechnicalSilent)
            Me.ResolutionStatus = EnumResolutionStatus.Failed
        End Try

    End Sub

    ''' <summary>
    ''' Builds a single-row query on the MSSQL provider. PARTS(0) is the FROM source, PARTS(1) the
    ''' selected expression, and the optional PARTS(2) a WHERE condition that is added only when it
    ''' is non-empty.
    ''' </summary>
    Private Function GETConstantfromDB(PARTS As List(Of String), ResolutionDepth As ResolutionDepth) As EnumResolutionStatus
        Try
            Dim testSQL As New BLD_SQLParts(DXO, BLD_SQLParts.DBProvider.MSSQLServer)
            testSQL.SelectList.Add(DXC.NZ(PARTS(1), ""))
            testSQL.FromFinal = DXC.NZ(PARTS(0), "")
            testSQL.SelectTopNumber = 1
            If PARTS.Count > 2 Then
                If DXC.NZ(PARTS(2), "") = "" Then
                Else
                    testSQL.WhereList.Add(DXC.NZ(PARTS(2), ""))
                End If
                End If

                ' The asynchronous lookup runs through Task.Run and blocks on GetResult. The
                ' caller therefore gets the value synchronously, and any exception from the query
                ' is rethrown into the Catch blocks below.
                ResultScript = Task.Run(Async Function() Await DXO.MyScript.MyIntDataConn.GetSingleValueFromDB(DXO, testSQL.SQLStatement)).GetAwaiter.GetResult()
            testSQL = Nothing
            ' No row, or a null value, is normalised to an empty string and logged only as
            ' information. The statement still ends Final.
            If ResultScript Is Nothing Then
                ResultScript = ""
                DXO.DXstatus.Add(C_Message.Level.xInformation, "#DX Table entry lookup returned no entries" & StatementScript & " ", PARTS(0) & "," & PARTS(1) & "," & PARTS(2), C_Message.InteractionLevel.TechnicalSilent)
            End If
        Catch ex As DXMissingUserParameter
            DXO.DXstatus.Add(C_Message.Level.xError, "DX Statement could not be evaluated as user parameter was missing:" & StatementScript & " " & String.Join(",", PARTS), ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Catch ex As Exception
            ' Only this general handler reports Failed. A DXMissingUserParameter is logged, and
            ' execution then continues to the Final return below.
            DXO.DXstatus.Add(C_Message.Level.xError, "DX Statement could not be evaluated:" & StatementScript & " " & String.Join(",", PARTS), ex, C_Message.InteractionLevel.TechnicalSilent)
            Return EnumResolutionStatus.Failed
        End Try
        Return EnumResolutionStatus.Final
    End Function

    Private Function GetUserConstant(ConstName As String, ResolutionDepth As ResolutionDepth) As EnumResolutionStatus

        ' The stored key is trimmed but ConstName is not, and both are upper-cased. For example,
        ' "region" matches the key " REGION ", while " region" does not.
        Dim constant As BL_USERConstants = DXO.MyScript.UserConstants.Find(Function(x) x.Key.Trim.ToUpper = ConstName.ToUpper)
        If constant Is Nothing Then
            Return EnumResolutionStatus.Failed
        ElseIf constant.InputType = BL_USERConstants.EnumInputType.DXPassword And Not ResolutionDepth = ResolutionDepth.AllIncludingSecureProperties Then
            Return EnumResolutionStatus.UnResolved
        Else
            ResultScript = DXC.NZ(constant.RunTimeValue(DXO, False), "")
            Return EnumResolutionStatus.Final
        End If

    End Function

    ''' <summary>
    ''' Holds a name, a usage label and a description per entry. The Select in DXBuiltInConst does
    ''' not read this dictionary, so a name added here is not resolvable unless a matching case is
    ''' added there too.
    ''' </summary>
    Public Shared Property BuiltInConstants As New Dictionary(Of String, (Usage As String, Description As String)) From
        {
            {"KEY_DOWN", ("Down Arrow Key", " ")},
            {"KEY_RIGHT", ("Right Arrow Key", " ")},
            {"KEY_LEFT", ("Left Arrow Key", " ")},
            {"KEY_UP", ("Up Arrow Key", " ")},
            {"KEY_ENTER", ("Enter Key", " ")},
            {"KEY_TAB", ("Tab Key", " ")},
            {"KEY_END", ("End Key", " ")},
            {"KEY_HOME", ("Home Key", " ")},
            {"LOGFILEFOLDER", ("DX Log File Folder", " ")},
            {"LOGFILENAME", ("DX Log File Name", " ")},
            {"APPFOLDER", ("DX Application Folder", " ")},
            {"STATUS_OK", ("Return True if current DX Object is not in error state", " ")},
            {"TODAY_YYYYMMDD", ("Today (YYYYMMDD)", "Gets the current date in YYYYMMDD form")},
            {"TODAY_USSHORT", ("Today (US)", "Get current date in US form (MM/DD/YYYY)")}
            }

    Private Function DXBuiltInConst(Params As List(Of String), ResolutionDepth As ResolutionDepth) As EnumResolutionStatus
        ' Its always resolved immediately

        Select Case UCase(Params(0).Substring(1))
            Case "KEY_ESCAPE"
                ResultScript = OpenQA.Selenium.Keys.Escape
            Case "KEY_DOWN"
                ResultScript = OpenQA.Selenium.Keys.Down
            Case "KEY_RIGHT"
                ResultScript = OpenQA.Selenium.Keys.Right
            Case "KEY_LEFT"
                ResultScript = OpenQA.Selenium.Keys.Left
            Case "KEY_UP"
                ResultScript = OpenQA.Selenium.Keys.Up
            Case "KEY_ENTER"
                ResultScript = OpenQA.Selenium.Keys.Enter
            Case "KEY_TAB"
                ResultScript = OpenQA.Selenium.Keys.Tab
            Case "KEY_END"
                ResultScript = OpenQA.Selenium.Keys.End
            Case "KEY_HOME"
                ResultScript = OpenQA.Selenium.Keys.Home
            Case "KEY_DELETE"
                ResultScript = OpenQA.Selenium.Keys.Delete
            Case "KEY_BACKSPACE"
                ResultScript = OpenQA.Selenium.Keys.Backspace
            Case "KEY_PAGEDOWN"
                ResultScript = OpenQA.Selenium.Keys.PageDown
            Case "KEY_PAGEUP"
                ResultScript = OpenQA.Selenium.Keys.PageUp

            Case "TODAY_YYYYMMDD"
                ' The pattern yields a four-digit year, a two-digit month and a two-digit day with
                ' no separators. Now() uses local time, including under the TODAY_UTC name.
                ResultScript = Format(Now(), "yyyyMMdd")
            Case "TODAY_UTC"  ' For Compatibility REading from legacy mode datafile entry
                ResultScript = Format(Now(), "yyyyMMdd")

            Case "TODAY_USSHORT" '"mm/dd/yyyy"
                ' ToShortDateString follows the current culture's short date pattern. The text is
                ' month/day/year only when that culture's pattern is.
                ResultScript = Now.ToShortDateString

            Case "PROJECTFOLDER"
                ResultScript = CScriptWorker.ScriptWorkerCurrentDirectory

            Case "APPFOLDER"
                ResultScript = DX.TorvaVioMainDirectory

            Case "FOLDEROF"
                If Params.Count = 2 Then
                    ' For example, "C:\data\in.csv" yields "C:\data". FILENAMEOF below yields
                    ' "in.csv" from the same path.
                    ResultScript = IO.Path.GetDirectoryName(Params(1))
                Else
                    DXO.DXstatus.Add(C_Message.Level.xError, $"Built-In Constant FOLDEROF needs a filepath argument'", C_Message.InteractionLevel.TechnicalSilent)
                End If

            Case "FILENAMEOF"
                If Params.Count = 2 Then
                    ResultScript = IO.Path.GetFileName(Params(1))
                Else
                    DXO.DXstatus.Add(C_Message.Level.xError, $"Built-In Constant FILENAMEOF needs a filepath argument'", C_Message.InteractionLevel.TechnicalSilent)
                End If


            Case "SSEP"
                Dim x As String = "<ENCRYPTED_SECRET_PLACEHOLDER>"
                ResultScript = DXSecurity.DecryptData("DX", x)
            Case "ERRORCOUNT"
                ' The casts require the script's status object to be a C_DXSTATUS_Project. Any
                ' other type throws, and Execute's catch marks the statement Failed.
                ResultScript = (CType(DXO.MyScript.DXstatus, C_DXSTATUS_Project).UserErrorCount + CType(DXO.MyScript.DXstatus, C_DXSTATUS_Project).TechnicalErrorCount).ToString

            Case "SUCCESSCOUNT"
                ResultScript = (CType(DXO.MyScript.DXstatus, C_DXSTATUS_Project).SuccessCount).ToString

            Case "DATAROWS"
                ResultScript = DXO.MyScript.DXstatus.DataRows.ToString

            Case "CURRENTINDEX"
                ResultScript = DXO.MyScript.DXstatus.CurrentRowIndex.ToString

            Case "INERROR"
                Dim errorlevel As StatusHelper.SLevels

                Select Case True
                    ' An argument that contains ":" is matched against whole registry keys,
                    ' ignoring case. Without a colon, the argument is matched against the part of
                    ' each key after its first colon. With no argument, the first parent's worst
                    ' child status is used instead.
                    Case Params.Count = 2 AndAlso Params(1).Contains(":")
                        Dim found = DXO.MyScript.DXObjects.FirstOrDefault(Function(x) String.Equals(x.Key.ToUpper, Params(1).ToUpper))
                        ' When nothing matches, FirstOrDefault returns a default pair whose Key is
                        ' Nothing, so that is the not-found test.
                        If found.Key Is Nothing OrElse found.Value Is Nothing Then
                            DXO.DXstatus.Add(C_Message.Level.xError, $"Could not find DX Object in Registry: {Params(1)}", C_Message.InteractionLevel.TechnicalSilent)
                            Return EnumResolutionStatus.Failed
                        End If
                        errorlevel = found.Value.DXstatus.StatusEnum
                    Case Params.Count = 2
                        Dim found = DXO.MyScript.DXObjects.FirstOrDefault(Function(x) String.Equals(x.Key.Split(":"c)(1).ToUpper, Params(1).ToUpper))
                        If found.Key Is Nothing OrElse found.Value Is Nothing Then
                            DXO.DXstatus.Add(C_Message.Level.xError, $"Could not find DX Object in Registry: {Params(1)}", C_Message.InteractionLevel.TechnicalSilent)
                            Return EnumResolutionStatus.Failed
                        End If
                        DXO.DXstatus.Add(C_Message.Level.xInformation, $"Found DX Object in Registry: {found.Key}", C_Message.InteractionLevel.TechnicalSilent)

                        errorlevel = found.Value.DXstatus.StatusEnum
                    Case Params.Count = 1
                        errorlevel = DXO.DXParents(0).DXstatus.MyChildrenWorseStatus
                    Case Else
                        Return EnumResolutionStatus.Failed
                End Select
                ' Only the Errors level counts as being in error. Any lower level gives the false
                ' text.
                If errorlevel = StatusHelper.SLevels.Errors Then
                    ResultScript = Result_True
                Else
                    ResultScript = Result_False
                End If


            Case "TABLEEXISTS"
                Dim tables As List(Of _BL_GenericItem_Interface)
                tables = DXO.MyScript.GetObjects(GetType(_BLT_Table_BaseClass))
                If Params.Count < 2 Then Return EnumResolutionStatus.Failed
                Dim found = tables.FirstOrDefault(Function(x) x.ObjectName.ToUpper = Params(1).ToUpper)
                ' The table must both exist (matched by name, ignoring case) and have a DataRows
                ' value. A table object whose data has never been counted therefore reports false.
                If found IsNot Nothing AndAlso found.DXstatus.DataRows.HasValue Then
                    ResultScript = Result_True
                Else
                    ResultScript = Result_False
                End If

            Case "TABLEROWCOUNT"
                If Params.Count < 2 Then Return EnumResolutionStatus.Failed
                Dim tables As List(Of _BL_GenericItem_Interface) = DXO.MyScript.GetObjects(GetType(_BLT_Table_BaseClass))
                ' Unlike TABLEEXISTS, this lookup matches the name with its case exactly.
                Dim found = tables.FirstOrDefault(Function(x) x.ObjectName = Params(1))
                If found Is Nothing OrElse found.DXstatus Is Nothing Then
                    ResultScript = ""
                    Return EnumResolutionStatus.Failed
                End If
                ' "No Data" marks a table whose DataRows has no value, which is distinct from a
                ' count of zero.
                If Not found.DXstatus.DataRows.HasValue Then
                    ResultScript = "No Data"
                Else
                    ResultScript = DXC.NZ(found.DXstatus.DataRows.ToString, "0")
                End If

            Case "GETTARGETTABLEFILEPATH"
                If Params.Count < 2 Then Return EnumResolutionStatus.Failed
                Dim table As _BLT_Table_BaseClass
                table = DXO.MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).FirstOrDefault(Function(x) x.ObjectName = Params(1))
                If table Is Nothing OrElse table.DXstatus Is Nothing Then
                    ResultScript = ""
                    Return EnumResolutionStatus.Failed
                End If
                ' A table with no final path gives both the text "No File Found" and a Failed
                ' status.
                If String.IsNullOrEmpty(table.GetFinalPathForUser) Then
                    ResultScript = "No File Found"
                    Return EnumResolutionStatus.Failed
                Else
                    ResultScript = table.GetFinalPathForUser
                End If

            Case "FALSE"
                ' These literals carry no inner spaces, unlike Result_True and Result_False. They
                ' also return OK rather than Final.
                ResultScript = "(1 = 0)"
                Return EnumResolutionStatus.OK

            Case "TRUE"
                ResultScript = "(1 = 1)"
                Return EnumResolutionStatus.OK


            Case "SMARTFILTER"
                ' Four arguments after the name are required. With fewer, the index access throws
                ' and Execute reports Failed. A Nothing filter from GetFilter also fails.
                ResultScript = Task.Run(Async Function() Await BLF_JOIN.GetFilter(DXO, Params(1), Params(2), Params(3), Params(4))).GetAwaiter.GetResult
                If ResultScript Is Nothing Then Return EnumResolutionStatus.Failed

            Case "FROMBASE64"
                Dim x As String = Params(1)
                ' The raw path expression is registered for clean-up before the file is written.
                ' The write itself uses the path resolved through DXCP at DXStatementsOnly depth,
                ' with surrounding single quotes trimmed.
                DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.InternalTemporaryFile, "FromBase64 file", x)
                System.IO.File.WriteAllBytes(DXO.DXCP(x, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing).Trim("'"c), System.Convert.FromBase64String(Params(2)))

                ResultScript = $"Base64 string decrypted to {x}"
                Return EnumResolutionStatus.OK

            Case "READFILEASBASE64"
                ' The path argument is resolved through DXCP first, so it may contain further DX
                ' statements. The whole file is read into memory before it is encoded.
                Dim x As String = DXO.DXCP(Params(1), DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
                ResultScript = System.Convert.ToBase64String(IO.File.ReadAllBytes(x))
                Return EnumResolutionStatus.Final
            Case "PROCESSNAME"

                ResultScript = DXO.MyScript.Name
                Return EnumResolutionStatus.Final
            Case Else
                ' Unknown names fail. Execute then leaves the statement Failed with no result
                ' text.
                Return EnumResolutionStatus.Failed

        End Select
        ' Cases that do not return explicitly fall through to Final, including FOLDEROF and
        ' FILENAMEOF when their argument is missing.
        Return EnumResolutionStatus.Final
    End Function


End Class
