''' <summary>
''' Resolves a field-variable statement to text at run time. An undotted token reads a column of the
''' owning object's current data row. A dotted "object.column" token reads from a named DX Table,
''' which must return exactly one row, or from a DX Step's current loop row. Execute stores the text
''' in ResultScript and sets ResolutionStatus; in the dotted form, a trailing "?" turns not-found
''' into a Final Nothing result instead of a failure. GetFieldVariables walks a script with FindNext
''' and adds one string column per distinct undotted field token that passes Check_DXObjectName.
''' </summary>
Public Class DXLangDXFieldVariables
    Inherits DXStatement

    Public Const ConstToken = "#["
    Overrides Property Token As String = "#[]#"

    Public Overrides ReadOnly Property DXStatementType As DXStatement.DXStatementTypes
        Get
            Return DXStatementTypes.DXRunTimeScriptResolvers
        End Get
    End Property

    Overrides Sub Execute(ResolutionDepth As ResolutionDepth)
        ' Without an owning object there are no script objects or rows to look in, so resolution
        ' fails at once.
        If DXO Is Nothing Then
            ResolutionStatus = EnumResolutionStatus.Failed
            Exit Sub
        End If

        Dim IfNotFoundNothing As Boolean
        ' The suffix is stripped from Token itself, and TrimEnd removes every trailing "?"; for
        ' example, "Cust.Name?" becomes "Cust.Name" with IfNotFoundNothing set.
        If Token.Last = "?" Then
            Token = Token.TrimEnd("?")
            IfNotFoundNothing = True
        Else
            IfNotFoundNothing = False
        End If

        If Token.Contains(".") Then

            ' Only the first two dot-separated parts are used, so "A.B.C" reads column "B" of
            ' object "A".
            Dim DxObjectname As String = Token.Split(".")(0)
            Dim ColumnName As String = Token.Split(".")(1)
            Dim ResultObjectName As String = Nothing
            ' A name containing ":" is compared case-insensitively with whole keys. Otherwise it
            ' is compared with the text after the first ":" of each key, so "Orders" matches a key
            ' "X:Orders".
            If DxObjectname.Contains(":") Then
                ResultObjectName = DXO.MyScript.DXObjects.Keys.ToList.Find(Function(x) x.ToUpper = DxObjectname.ToUpper)
            Else
                Dim q = DXO.MyScript.DXObjects.Keys.ToList.FindAll(Function(x) x.Split(":")(1).ToUpper = DxObjectname.ToUpper)
                ' No match leaves ResultObjectName as Nothing, which is handled as not found
                ' below. More than one match fails rather than picking one.
                Select Case q.Count
                    Case 0
                    Case 1
                        ResultObjectName = q.First
                    Case Else
                        DXO.DXstatus.Add(C_Message.Level.xError, $"DXObject '{DxObjectname}' in the DX Variable would resolve to more than one DX objects (Maybe a DX Step and a DX Table have the same name? Name one of the objects uniquely so they are different!)", Token, C_Message.InteractionLevel.TechnicalSilent)
                        ResolutionStatus = EnumResolutionStatus.Failed
                        Exit Sub
                End Select
            End If

            Dim ResultObject As _BL_GENERICITem_BaseClass = Nothing
            ' TryGetValue uses the key exactly as stored, which Find and FindAll returned, so the
            ' upper-casing only affects matching.
            If ResultObjectName Is Nothing OrElse Not DXO.MyScript.DXObjects.TryGetValue(ResultObjectName, ResultObject) Then
                If IfNotFoundNothing Then
                    ResultScript = Nothing
                    ResolutionStatus = EnumResolutionStatus.Final
                    Exit Sub
                End If
                DXO.DXstatus.Add(C_Message.Level.xError, "DXObject " & ResultObjectName & " was not found (does not exist or has not been created) for the DX Variable.", Token, C_Message.InteractionLevel.TechnicalSilent)
                ResolutionStatus = EnumResolutionStatus.Failed
                Exit Sub
            End If
            ' Only "DX Table" and "DX Step" are handled; any other TypeGroup leaves
            ' ResolutionStatus as it was.
            Select Case True
                Case ResultObject.TypeGroup = "DX Table"
                    ' GetData runs on the thread pool in Preview mode, and this thread blocks
                    ' until the table is returned.
                    Using dt As DataTable = Task.Run(Function()
                                                         Return CType(ResultObject, _BLT_Table_BaseClass).GetData(_BLT_Table_BaseClass.EnumImportMode.Preview)
                                                     End Function).GetAwaiter.GetResult 'This would be a lookup table so something small we can afford to download
                        ' Zero rows and several rows are both treated as not found, because a
                        ' single value could not be chosen.
                        If dt Is Nothing OrElse dt.Rows.Count <> 1 Then
                            If IfNotFoundNothing Then
                                ResultScript = Nothing
                                ResolutionStatus = EnumResolutionStatus.Final
                                Exit Sub
                            Else
                                DXO.DXstatus.Add(C_Message.Level.xError, "DXObject " & ResultObjectName & " datatable either does not exist, or it has a row count not equal to 1. Therefore a constant cannot be retrieved from this table or it would be ambigous", Token, C_Message.InteractionLevel.TechnicalSilent)
                                ResolutionStatus = EnumResolutionStatus.Failed
                                Exit Sub
                            End If
                        End If
                        ' NZ is given "" as the fallback for the field value.
                        ResultScript = NZ(CStr(dt.Rows(0).Field(Of Object)(ColumnName)), "")
                        ResolutionStatus = EnumResolutionStatus.Final
                    End Using
                ' Here the "?" suffix is not honoured: a missing current row or column always
                ' fails.
                Case ResultObject.TypeGroup = "DX Step"
                    If ResultObject Is Nothing OrElse ResultObject.DXstatus.CurrentDataRow Is Nothing OrElse Not ResultObject.DXstatus.CurrentDataRow.Table.Columns.Contains(ColumnName) Then
                        DXO.DXstatus.Add(C_Message.Level.xError, "No looptable record found (or the Object is not a DX Step or Table) : ", Token, C_Message.InteractionLevel.TechnicalSilent)
                        ResolutionStatus = EnumResolutionStatus.Failed
                    Else
                        ResultScript = NZ(ResultObject.DXstatus.CurrentDataRow.Field(Of Object)(ColumnName), "").ToString
                        ResolutionStatus = EnumResolutionStatus.Final
                    End If
            End Select

        Else
            ' An undotted token reads from the owning object's own current row; with no row yet
            ' the status is UnResolved rather than Failed.
            Dim Rw As DataRow = DXO.DXstatus.CurrentDataRow
            If Rw Is Nothing Then
                ResolutionStatus = EnumResolutionStatus.UnResolved
                Exit Sub
            End If

            ' A column missing from the row fails even when the token had a "?" suffix.
            If Rw.Table.Columns.Contains(Token) And Rw IsNot Nothing Then
                ResultScript = NZ(Rw(Token), "").ToString
                ResolutionStatus = EnumResolutionStatus.Final
            Else
                ResolutionStatus = EnumResolutionStatus.Failed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the field names that a script reads from the main row as string columns of
    ''' GetFieldsDatatable, which the caller supplies and which is changed in place.
    ''' </summary>
    Public Shared Sub GetFieldVariables(ByVal Script As String, ByVal DXO As _BL_GENERICITem_BaseClass, GetFieldsDatatable As DataTable)
        Dim StartPosition As Integer = 0
        Do
            Dim DXS As DXStatement = FindNext(DXO, Script, StartPosition, True, ResolutionDepth.ResolveVariablesAndPropertiesAsWell, DefaultLanguage, -1)
            If DXS Is Nothing Then Exit Sub
            ' For other statement kinds the scan resumes just past that statement's token, so
            ' nested statements are still found.
            If TypeOf DXS Is DXLangDXFieldVariables = False Then
                StartPosition = DXS.StatementStarts + DXS.Token.Length
                Continue Do
            End If

            ' Dotted tokens read other objects and are skipped, and existing columns are not added
            ' twice; for example, "#[Name]#" appearing twice yields one "Name" column.
            If Not DXS.Token.Contains(".") AndAlso Not GetFieldsDatatable.Columns.Contains(DXS.Token) AndAlso Check_DXObjectName(DXS.Token) Then 'loop only through the main table - like other select fields
                Dim dc As DataColumn = GetFieldsDatatable.Columns.Add(DXS.Token, GetType(String))
                dc = Nothing
            End If
            ' The scan resumes after the whole matched field statement.
            StartPosition = DXS.StatementEnds + 1
        Loop
    End Sub

End Class
