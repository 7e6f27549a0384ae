''' <summary>
''' Builds the relative OData resource-and-query string for a table object and reads pieces back out
''' of finished strings. GetOdataResourceAndQuery assembles $select, $filter, $top, $expand and
''' $format parts from the object's fields and settings. It skips any part whose keyword the
''' override text already contains, merges the override in, passes the result through the object's
''' DXCP, and wraps it in a relative Uri. GetElementsFromURI and GetEntityFromURI work the other
''' way: one returns the comma-separated values after a keyword, the other the last path segment
''' before the query.
''' </summary>
Public Class BLD_ODataPartsV4

    Public Const SelectKeyWord As String = "$select"
    Public Const FilterKeyWord As String = "$filter"
    Public Const OrderbyKeyWord As String = "$orderby"
    Public Const CountKeyWord As String = "$count"
    Public Const TopKeyWord As String = "$top"
    Public Const SkipKeyWord As String = "$skip"
    Public Const ExpandKeyWord As String = "$expand"
    Public Const FormatKeyWord As String = "$format"
    Public Const PagingKeyWord As String = "paging"
    Public Const PageSizeKeyWord As String = "customPageSize"

    Public Shared Function GetOdataResourceAndQuery(DXO As _BLT_Table_BaseClass, p_mode As _BLT_Table_BaseClass.EnumImportMode, URIOverride As String, Entity As String) As String
        Dim QueryParts As New List(Of String)
        Dim EntityName As String = DXC.RemoveWhiteSpace(DXC.NZ(DXO.DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "")).Trim()
        Dim OverrideText As String = DXC.RemoveWhiteSpace(DXC.NZ(DXO.DXCP(URIOverride, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "")).Trim()
        Dim IncludedFields As IEnumerable(Of BLF_Field)
        Dim QueryText As String

        ' When the object is not a target, an override holding a query decides the result alone. A
        ' full resource-plus-query is returned as given, and a bare query starting with "?" is
        ' appended to the entity name. Target objects, and overrides without "?", fall through so
        ' the override is merged with the generated parts below.
        If OverrideText.Contains("?"c) Then
            Select Case True
                Case Not OverrideText.StartsWith("?"c) And Not DXO.IsTarget
                    Return New Uri(OverrideText, UriKind.RelativeOrAbsolute).ToString()
                Case OverrideText.StartsWith("?"c) And Not DXO.IsTarget
                    Return New Uri(EntityName & OverrideText, UriKind.Relative).ToString()
            End Select
        End If

        IncludedFields = DXO.Fields.Where(Function(x) x.Include And Not x.IsVirtual())
        If Not OverrideText.ToLower().Contains(SelectKeyWord) And IncludedFields.Count() > 0 Then
            QueryParts.Add("$select=" & String.Join(",", IncludedFields.Select(Function(y) y.FieldName)))
        End If

        If Not OverrideText.ToLower().Contains(FilterKeyWord) Then
            ' Each field with a non-blank Filter becomes "(FieldName Filter) ", and these are
            ' joined with " and ". For example, Status "eq 'A'" and Age "gt 30" give "(Status eq
            ' 'A')  and (Age gt 30) ". A table-level Filter is then added as " and (...)", or used
            ' alone if no field has a filter.
            Dim FilterText As String = String.Join(" and ", DXO.Fields.Where(Function(x) Trim(DXC.NZ(x.Filter, "")) <> "").Select(Function(y) "(" & y.FieldName & " " & y.Filter & ") "))
            If DXC.NZ(DXO.Filter, "").Trim() <> "" Then
                If DXC.NZ(FilterText, "").Trim() <> "" Then
                    FilterText &= String.Format(" and ({0}) ", DXO.Filter)
                Else
                    FilterText = DXO.Filter
                End If
            End If
            If DXC.NZ(FilterText, "") <> "" Then QueryParts.Add("$filter=" & FilterText)
        End If

        If Not OverrideText.ToLower().Contains(TopKeyWord) Then
            ' Only Preview and GetFields add a row limit; every other mode sends no $top.
            Select Case p_mode
                Case _BLT_Table_BaseClass.EnumImportMode.Preview
                    QueryParts.Add("$top=" & Trim(DX.ScriptWorker.PreviewRecords.ToString()))
                Case _BLT_Table_BaseClass.EnumImportMode.GetFields
                    QueryParts.Add("$top=100")
            End Select
        End If

        If Not OverrideText.ToLower().Contains(ExpandKeyWord) Then
            Dim ExpandText As String = String.Join(",", DXO.Fields.Where(Function(x) x.Include And (x.FieldType = "Array" Or x.FieldType = "ExpandedArray")).Select(Function(y) y.FieldName))
            If ExpandText > "" Then QueryParts.Add("$expand=" & ExpandText)
        End If

        ' The override goes in as one raw part after the generated ones, with leading and trailing
        ' "&" trimmed so the join does not double them.
        If OverrideText <> "" Then QueryParts.Add(OverrideText.Trim("&"c))
        If Not OverrideText.ToLower().Contains(FormatKeyWord) Then QueryParts.Add("$format=json")

        ' Example: entity EmpJob, included fields userId and startDate, Preview mode with
        ' PreviewRecords of 50 and no override give
        ' "EmpJob?$select=userId,startDate&$top=50&$format=json".
        QueryText = String.Join("&", QueryParts)
        If DXC.NZ(QueryText, "") <> "" Then
            Dim ResolvedQuery As String = DXO.DXCP(EntityName & "?" & QueryText, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
            If ResolvedQuery Is Nothing Then
                Return Nothing
            Else
                ' After resolution, any doubled "&" is collapsed, whitespace is removed and the
                ' @DX@ text is stripped. A Nothing result from DXCP is returned as Nothing.
                Return New Uri(DXC.RemoveWhiteSpace(ResolvedQuery.Replace("&&", "&")).Replace("@DX@", ""), UriKind.Relative).ToString()
            End If
        Else
            Dim ResolvedEntity As String = DXO.DXCP(EntityName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
            If ResolvedEntity Is Nothing Then
                Return Nothing
            Else
                Return New Uri(DXC.RemoveWhiteSpace(ResolvedEntity).Replace("@DX@", ""), UriKind.Relative).ToString()
            End If
        End If
    End Function

    Public Shared Function GetElementsFromURI(URI As String, Keyword As String) As List(Of String)
        Dim Elements As New List(Of String)
        If URI.Contains(Keyword) Then
            Dim ElementText As String
            ' Only the first case-sensitive match is read, and a URI without Keyword yields an
            ' empty list. InStr is 1-based, so StartPos is the 0-based index just past the
            ' keyword. For example, "E?$select=a,b&$top=5" with "$select=" gives StartPos 10,
            ' EndPos 13 and the elements "a" and "b". With no later "&", InStr returns 0, EndPos
            ' becomes -1 and the rest of the string is taken.
            Dim StartPos As Integer = InStr(URI, Keyword) + Keyword.Length - 1
            Dim EndPos As Integer = InStr(StartPos, URI, "&") - 1
            If EndPos = -1 Then
                ElementText = URI.Substring(StartPos)
            Else
                ElementText = URI.Substring(StartPos, EndPos - StartPos)
            End If
            ElementText = ElementText.Trim().Replace(vbLf, "").Replace(vbCr, "")
            Elements.AddRange(ElementText.Split(","c).Select(Function(x) x.Trim()))
        End If
        Return Elements
    End Function

    Public Shared Function GetEntityFromURI(URI As String) As String
        ' Takes the text before the first "?" and returns its last "/" segment, so
        ' "/odata/v2/EmpJob?$top=5" gives "EmpJob". Nothing in gives Nothing out.
        If URI IsNot Nothing Then
            Dim ResourcePart As String = URI.Split("?"c)(0)
            If ResourcePart Is Nothing Then
                Return Nothing
            Else
                Dim EntityName As String = ResourcePart.Split("/"c).Last()
                If EntityName Is Nothing Then Return Nothing Else Return EntityName
            End If
        Else
            Return Nothing
        End If
    End Function

End Class
