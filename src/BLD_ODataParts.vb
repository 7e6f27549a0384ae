''' <summary>
''' Builds the relative OData resource path and query string for a table object, and pulls entity
''' names, entity paths and comma-separated option values back out of such URIs.
''' GetOdataResourceAndQuery adds options to a list in a fixed order: $select, $filter, $top,
''' $expand, the override text, paging, then $format. It skips any option that the override text
''' already contains, then joins the list with ampersands after the last segment of the entity path.
''' The other helpers are stateless and each works on its own.
''' </summary>
Public Class BLD_ODataParts

    Public Const SelectKeyWord As String = "$select"
    Public Const FilterKeyWord As String = "$filter"
    Public Const OrderbyKeyWord As String = "$orderby"
    Public Const CountKeyWord As String = "$count"
    Public Const TopKeyWord As String = "$top"
    Public Const SkipKeyWord As String = "$skip"
    Public Const ExpandKeyWord As String = "$expand"
    Public Const FormatKeyWord As String = "$format"
    Public Const DXNOPaging As String = "#dxnopaging"
    Public Const PagingKeyWord As String = "paging"
    Public Const PageSizeKeyWord As String = "customPageSize"

    Public Shared Function GetOdataResourceAndQuery(DXO As _BLT_Table_BaseClass, p_mode As _BLT_Table_BaseClass.EnumImportMode, URIOverride As String, Entity As String) As String

        Dim odataParts As List(Of String) = New List(Of String)
        ' The entity is resolved through DXO.DXCP, stripped of whitespace and split on slashes,
        ' and only the last segment is kept as the resource name, so "a/b/Users" gives "Users".
        Dim sEntitySteps = DXC.RemoveWhiteSpace(DXC.NZ(DXO.DXCP(Entity, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "")).Trim.Split("/")
        Dim sEntityFinal = If(sEntitySteps Is Nothing OrElse sEntitySteps.Length <= 0, "", sEntitySteps.Last)
        Dim sURIOverride As String = DXC.RemoveWhiteSpace(DXC.NZ(DXO.DXCP(URIOverride, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing), "")).Trim
        ' An override containing "?" is returned almost as is when DXO is not a target, with
        ' $format=json added if no format is given. For example, "?$top=5" with entity Users
        ' becomes "Users?$top=5&$format=json". In every other case it falls through and is
        ' appended later as one more option.
        If sURIOverride.Contains("?"c) Then
            Select Case True
                Case Not sURIOverride.StartsWith("?"c) And Not DXO.IsTarget
                    Return New Uri(sURIOverride & If(sURIOverride.ToLower.Contains(FormatKeyWord), "", "&$format=json"), UriKind.RelativeOrAbsolute).ToString
                Case sURIOverride.StartsWith("?"c) And Not DXO.IsTarget
                    Return New Uri(sEntityFinal & sURIOverride & If(sURIOverride.ToLower.Contains(FormatKeyWord), "", "&$format=json"), UriKind.Relative).ToString
            End Select
        End If

        ' Only included, non-virtual fields go into $select, and only when the override has no
        ' $select of its own.
        Dim fields = From x In DXO.Fields Where x.Include And Not x.IsVirtual
        If Not sURIOverride.ToLower.Contains(SelectKeyWord) And fields.Count > 0 Then odataParts.Add("$select=" & String.Join(",", From y In fields Select y.FieldName))

        If Not sURIOverride.ToLower.Contains(FilterKeyWord) Then
            Dim AndText As String = " and "
            ' Each field filter is prefixed with its field name and wrapped in parentheses, so
            ' field Age with filter "gt 30" gives "(Age gt 30) ". These parts are joined with "
            ' and ".
            Dim Filter As String = String.Join(AndText, From x In DXO.Fields Where Not Trim(DXC.NZ(x.Filter, "")) = "" Select "(" & x.FieldName & " " & x.Filter & ") ")
            ' The table-level filter is added in parentheses after the field filters, or is used
            ' alone when there are no field filters.
            If Not DXC.NZ(DXO.Filter, "").Trim = "" Then
                If Not DXC.NZ(Filter, "").Trim = "" Then
                    Filter = Filter & $" and ({DXO.Filter}) "
                Else
                    Filter = DXO.Filter
                End If
            End If
            If Not DXC.NZ(Filter, "") = "" Then odataParts.Add("$filter=" & Filter)
        End If

        ' Preview caps rows at PreviewRecords and GetFields caps them at 100. Other modes add no
        ' $top.
        Select Case p_mode
            Case _BLT_Table_BaseClass.EnumImportMode.Preview
                odataParts.Add("$top=" & Trim(DX.ScriptWorker.PreviewRecords.ToString))
            Case _BLT_Table_BaseClass.EnumImportMode.GetFields
                odataParts.Add("$top=100")
        End Select

        If Not sURIOverride.ToLower.Contains(ExpandKeyWord) Then
            ' Included fields typed Array or ExpandedArray become the comma-separated $expand
            ' list.
            Dim DcExpand = String.Join(",", From y In DXO.Fields Where y.Include And (y.FieldType = "Array" Or y.FieldType = "ExpandedArray") Select y.FieldName)
            If DcExpand > "" Then odataParts.Add("$expand=" & DcExpand)
        End If

        ' Leading and trailing ampersands are trimmed off the override so that joining does not
        ' double them.
        If sURIOverride <> "" Then odataParts.Add(sURIOverride.Trim("&"c))
        ' This checks the raw URIOverride, not the resolved one. The presence of #dxnopaging
        ' suppresses the paging option.
        If DXC.NZ(URIOverride, "").ToLower.Contains(DXNOPaging) Then
        Else
            ' The override entry is part of this check, so an override starting with $top or $skip
            ' also prevents paging=snapshot.
            If Not odataParts.Any(Function(x) x.StartsWith(TopKeyWord) Or x.StartsWith(SkipKeyWord)) Then odataParts.Add("paging=snapshot")
        End If

        If Not sURIOverride.ToLower.Contains(FormatKeyWord) Then odataParts.Add("$format=json")

        Dim sUri = String.Join("&", odataParts)
        If DXC.NZ(sUri, "") <> "" Then
            Dim sQuery = DXO.DXCP(sEntityFinal & "?" & sUri, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
            ' The joined query goes through DXCP again, and Nothing from it yields Nothing.
            ' Otherwise doubled ampersands are collapsed, whitespace is removed and "@DX@" markers
            ' are stripped.
            If sQuery Is Nothing Then Return Nothing Else Return New Uri(DXC.RemoveWhiteSpace(sQuery.Replace("&&", "&")).Replace("@DX@", ""), UriKind.Relative).ToString
        Else
            Dim sQuery = DXO.DXCP(sEntityFinal, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
            If sQuery Is Nothing Then Return Nothing Else Return New Uri(DXC.RemoveWhiteSpace(sQuery).Replace("@DX@", ""), UriKind.Relative).ToString
        End If

    End Function

    ''' <summary>
    ''' Takes the text from the first occurrence of Keyword up to the next ampersand, splits it on
    ''' commas and trims each piece. For "Users?$select=a, b&amp;$top=5" with keyword "$select=",
    ''' iStart is 7+8-1=14 and iEnd is 18, which gives "a, b" and then ["a","b"]. An absent keyword
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function GetElementsFromURI(URI As String, Keyword As String) As List(Of String)
        Dim List As List(Of String) = New List(Of String)
        If URI.Contains(Keyword) Then
            Dim str As String
            Dim iStart As Integer = InStr(URI, Keyword) + Keyword.Length - 1
            Dim iEnd As Integer = InStr(iStart, URI, "&") - 1
            If iEnd = -1 Then
                str = URI.Substring(iStart)
            Else
                str = URI.Substring(iStart, iEnd - iStart)
            End If
            ' Line breaks are removed so that values written across lines split cleanly.
            str = str.Trim.Replace(vbLf, "").Replace(vbCr, "")
            List.AddRange(str.Split(","c).Select(Function(x) x.Trim))
        End If
        Return List
    End Function

    ''' <summary>
    ''' Returns the last slash segment before any "?", so "api/v2/Users?$top=1" gives "Users". Null
    ''' input gives Nothing.
    ''' </summary>
    Public Shared Function GetEntityFromURI(URI As String) As String
        If URI Is Nothing Then Return Nothing
        Return URI.Split(Char.Parse("?"c))(0).Split("/"c).Last
    End Function

    ''' <summary>
    ''' Returns everything before the last segment, including the trailing slash, so "api/v2/Users"
    ''' gives "api/v2/".
    ''' </summary>
    Public Shared Function GetEntityPath(Entity As String) As String
        If Entity Is Nothing Then Return Nothing
        Dim x = Entity.Split(Char.Parse("?"c))(0).Split("/"c).Last
        Return Entity.Substring(0, Entity.Length - x.Length)
    End Function
End Class
