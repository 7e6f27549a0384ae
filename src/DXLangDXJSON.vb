''' <summary>
''' Produces a JSON-related script fragment from the statement arguments. With two arguments it
''' returns DXJSON.GetJSONParam's value; with three it builds a SQL SELECT that expands a JSON
''' column of a named table through CROSS APPLY OPENJSON. Any other argument count logs an error and
''' fails.
''' </summary>
Public Class DXLangDXJSON
    Inherits DXStatement

    Public Const ConstDXJSON = "#JSON"
    Overrides Property Token As String = ConstDXJSON

    Public Overrides ReadOnly Property DXStatementType As DXStatement.DXStatementTypes
        Get
            Return DXStatementTypes.DXStaticScriptResolvers
        End Get
    End Property

    Public Overrides Sub Execute(ResolutionDepth As ResolutionDepth)
        If Arguments(0) Is Nothing Then
            ResolutionStatus = EnumResolutionStatus.Failed
        Else
            ' ResultScript is cleared so that a failed branch leaves no stale text behind.
            ResultScript = Nothing

            Select Case Arguments.Count
                Case 2
                    ResultScript = DXJSON.GetJSONParam(Arguments(0), Arguments(1))
                    If ResultScript Is Nothing Then
                        ResolutionStatus = EnumResolutionStatus.Failed
                    Else
                        ResolutionStatus = EnumResolutionStatus.Final
                    End If
                Case 3
                    Dim jsonFieldName = BLCI_SQLLocalDB.BracketF(Arguments(1))
                    ' The table name is matched with its surrounding square brackets trimmed. With
                    ' no match, FirstOrDefault yields a default pair whose Value is Nothing, which
                    ' the TryCast check below catches.
                    Dim item = DXO.MyScript.DXObjects.Where(Function(x) x.Value.ObjectName = Arguments(0).Trim("[]".ToCharArray()) AndAlso TypeOf x.Value Is _BLT_Table_BaseClass).FirstOrDefault()
                    Dim tbl = TryCast(item.Value, _BLT_Table_BaseClass)
                    If tbl Is Nothing Then
                        DXO.DXstatus.Add(C_Message.Level.xError, "Table does not exist for JsonOperation", C_Message.InteractionLevel.TechnicalSilent)
                        ResolutionStatus = EnumResolutionStatus.Failed
                        Exit Select
                    End If
                    ' Only fields flagged as Key come from the base table, under the alias m, so
                    ' each expanded JSON row can be traced back to its source row.
                    Dim columnNames As List(Of String) = tbl.Fields.Where(Function(w) w.Key).Select(Function(f) "m." & BLCI_SQLLocalDB.BracketF(f.FieldName)).ToList()
                    Dim jsonParams = Arguments(2)
                    ' Each comma-separated JSON property name is trimmed and selected from alias
                    ' s.
                    For Each f In jsonParams.Split(",")
                        columnNames.Add($"s.[{f.Trim()}]")
                    Next
                    Dim colNames As New List(Of String)
                    For Each col In jsonParams.Split(",")
                        colNames.Add($"{col.Trim()} nvarchar(max) '$.{col.Trim()}'")
                    Next
                    ' For example, arguments "[T]", "Data" and "a, b" produce the key columns plus
                    ' s.[a] and s.[b], with WITH (a nvarchar(max) '$.a', b nvarchar(max) '$.b').
                    Dim txt As String = $"Select {String.Join(",", columnNames)} from {BLCI_SQLLocalDB.BracketT(tbl.ObjectName)} m cross apply openjson( m.{jsonFieldName} )  WITH ( {String.Join(",", colNames)} ) s"
                    ResultScript = txt
                    ResolutionStatus = EnumResolutionStatus.Final
                Case Else
                    DXO.DXstatus.Add(C_Message.Level.xError, "#JSON needs two parameters, but count of arguments is " & Arguments.Count.ToString, Token, C_Message.InteractionLevel.TechnicalSilent)
                    ResolutionStatus = EnumResolutionStatus.Failed
            End Select

        End If

    End Sub

End Class
