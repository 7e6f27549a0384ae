' Builds a SQL query from clause lists for SQL Server or MySQL, then resolves the joined text
' through the owning item's DXCP call. Callers fill the lists, either directly or through
' GetPartsFromSourceTable, which sets the row limit, cast columns and filters from a source table.
' They then call SQLStatement, which writes the clauses in a fixed order: INSERT, SELECT, FROM,
' WHERE, GROUP BY, HAVING, ORDER BY, then closing text. GB quotes identifiers and
' GetFieldTypeString picks cast types, both by SQLProvider, so the provider must be set before
' parts are added because ImportCast text is fixed when it is added.
Imports System.Linq

Public Class BLD_SQLParts


    Public Property SQLProvider As DBProvider

    Public Property MyObject As _BL_GENERICITem_BaseClass

    REM transform
    Public Property TransformSection As String
    ''' <summary>
    ''' SQLStatement reads neither Transform nor TransformSection.
    ''' </summary>
    Public Property Transform As New List(Of String)


    REM insert
    Public Property InsertSection As String = "INSERT"
    Public Property InsertList As New List(Of String)

    REM select
    Public Property SelectSection As String = "SELECT"
    Public Property SelectTopSection As String = "TOP"

    ''' <summary>
    ''' MySQL has no TOP, so for MySQL SQLStatement turns SelectTopNumber into "LIMIT n" and stores
    ''' it in ClosingStatement.
    ''' </summary>
    Public Property SelectTopSectionMySQL As String = "LIMIT"

    ''' <summary>
    ''' Nothing means no row limit; any value, including 0, adds one.
    ''' </summary>
    Public Property SelectTopNumber As Integer?
    Public Property SelectDistinctSection As String = "DISTINCT"
    Public Property SelectDistinct As Boolean = False
    Public Property SelectList As New List(Of String)

    REM from
    Public Property FromSection As String = "FROM"
    Public Property FromJoinTYPE As String = "LEFT JOIN"
    ''' <summary>
    ''' Items are joined with FromJoinTYPE plus a trailing space only, so every item but the last
    ''' must end in its own space to keep the join keyword separate.
    ''' </summary>
    Public Property FromJoinParts As New List(Of String)
    ''' <summary>
    ''' When set, this text follows FROM as it stands and FromJoinParts and FromJoinTYPE are
    ''' ignored.
    ''' </summary>
    Public Property FromFinal As String

    REM Where
    Public Property WhereSection As String = "WHERE"
    Public Property WhereList As New List(Of String)

    REM Group
    Public Property GroupBySection As String = "GROUP BY"
    Public Property GroupbyList As New List(Of String)

    REM having
    Public Property HavingSection As String = "HAVING"
    Public Property HavingList As New List(Of String)

    REM Order
    Public Property OrderBySection As String = "ORDER BY"
    Public Property OrderbyList As New List(Of String)

    REM PIVOT
    Public Property PivotSection As String = "PIVOT"
    Public Property PivotList As New List(Of String)

    REM Closing Statement for MySQL
    Public Property ClosingStatement As String = Nothing

    Public Sub New(ByVal DXobject As _BL_GENERICITem_BaseClass, Optional ByVal Provider As DBProvider = DBProvider.MSSQLServer)
        MyObject = DXobject
        SQLProvider = Provider

    End Sub


    ''' <summary>
    ''' The separator is p_operator plus a space, e.g. ("WHERE", " AND", {"(a)", "(b)"}) gives
    ''' "WHERE (a)  AND (b)"; an empty sequence gives "".
    ''' </summary>
    Public Shared Function BuildPart(ByVal p_section As String, ByVal p_operator As String, ByVal Parts As IEnumerable(Of String)) As String
        If Parts.Any Then
            Return p_section & " " & String.Join(p_operator & " ", Parts)
        End If
        Return ""
    End Function


    ''' <summary>
    ''' With one string, as SQLStatement uses it, this returns the section, a space and that string;
    ''' an empty string still yields "FROM " because the array length is 1.
    ''' </summary>
    Public Shared Function BuildPart(ByVal p_section As String, ByVal p_operator As String, ByVal ParamArray PartList() As String) As String
        If PartList.Length > 0 Then
            Return p_section & " " & String.Join(p_operator & " ", PartList)
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Each clause becomes one line, joined by vbLf; empty clauses are skipped except FROM, which
    ''' is always added.
    ''' </summary>
    Public Function SQLStatement() As String

        Dim x As New List(Of String)

        REM insert into (columns) parts are part of the insert string
        REM and are NOT part of the select phase only fromsource
        If InsertList.Count > 0 Then
            ' Example: InsertList {"a", "b"} gives "INSERT ( a, b) "; the select text follows on
            ' the next line as the source rows.
            x.Add(BuildPart(InsertSection & " (", ",", InsertList) & ") ")
        End If

        Dim xx As New List(Of String)
        xx.Add(SelectSection)

        REM select

        Select Case SQLProvider
            Case DBProvider.MSSQLServer
                If SelectDistinct Then
                    xx.Add(SelectDistinctSection)
                End If

                ' SQL Server order is SELECT DISTINCT TOP n columns, with "*" when no columns are
                ' listed.
                If SelectTopNumber IsNot Nothing Then
                    xx.Add(SelectTopSection & " " & SelectTopNumber.ToString)
                End If

                If SelectList.Count > 0 Then
                    xx.Add(String.Join(",", SelectList))
                Else
                    xx.Add("*")
                End If
            Case DBProvider.MySQL
                If SelectDistinct Then
                    xx.Add(SelectDistinctSection)

                End If

                If SelectList.Count > 0 Then
                    xx.Add(String.Join(",", SelectList))
                Else
                    xx.Add("*")
                End If

                REM add the closing LIMIT statement for MySQL 
                If SelectTopNumber IsNot Nothing Then
                    ' This writes a property, so calling SQLStatement with MySQL changes the
                    ' object's state.
                    ClosingStatement = SelectTopSectionMySQL & " " & SelectTopNumber.ToString

                End If
        End Select

        x.Add(String.Join(" ", xx))

        REM From
        REM there can be a FromFinal set if the main from table is also a sql snippet
        REM in that case also the joins have already been incoropotared into the words
        If FromFinal IsNot Nothing Then
            x.Add(BuildPart(FromSection, "", FromFinal))
        Else
            x.Add(BuildPart(FromSection, "", String.Join(FromJoinTYPE & " ", FromJoinParts)))

        End If

        REM WHERE
        If WhereList.Count > 0 Then
            ' Each condition is wrapped in parentheses so an OR inside one cannot mix with the
            ' others, e.g. {"a=1 OR b=2", "c=3"} gives "WHERE (a=1 OR b=2)  AND (c=3)".
            x.Add(BuildPart(WhereSection, " AND", From w In WhereList Select String.Format("({0})", w)))
        End If

        REM Group
        If GroupbyList.Count > 0 Then
            x.Add(BuildPart(GroupBySection, ",", GroupbyList))
        End If

        REM HAVING
        If HavingList.Count > 0 Then
            x.Add(BuildPart(HavingSection, " AND", From w In HavingList Select String.Format("({0})", w)))
        End If

        REM ORDER BY
        If OrderbyList.Count > 0 Then
            x.Add(BuildPart(OrderBySection, ",", OrderbyList))
        End If

        REM closing statement like LIMIT for MySQL
        If ClosingStatement IsNot Nothing Then
            x.Add(ClosingStatement)

        End If

        Dim res As String = String.Join(vbLf, x)
        REM We want to resolve any script here
        res = MyObject.DXCP(res, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing)
        ' A Nothing result from the resolution is returned as "".
        If res Is Nothing Then
            Return ""
        Else
            Return res
        End If
    End Function


    ''' <summary>
    ''' GetFields limits the query to one row, Preview to PreviewRecords, and PreviewAll sets no
    ''' limit. The lists are added to and not cleared, so repeated calls add duplicate conditions.
    ''' </summary>
    Public Sub GetPartsFromSourceTable(ByVal DXtable As _BLT_Table_BaseClass, ByVal p_importmode As _BLT_Table_BaseClass.EnumImportMode)
        Select Case p_importmode
            Case _BLT_Table_BaseClass.EnumImportMode.GetFields
                SelectTopNumber = 1
            Case _BLT_Table_BaseClass.EnumImportMode.Preview
                SelectTopNumber = DX.ScriptWorker.PreviewRecords
            Case _BLT_Table_BaseClass.EnumImportMode.PreviewAll
        End Select

        ' Columns are listed only when at least one field is excluded; if all are included, SELECT
        ' stays "*" and no casts are applied.
        If DXtable.Fields.Any(Function(x) Not x.Include) Then
            SelectList.AddRange(From x In DXtable.Fields Where x.Include Select ImportCast(x))
        End If

        REM lastly the main filter condition
        If DXC.NZ(DXtable.Filter, "") <> "" Then
            WhereList.Add(DXtable.Filter)
        End If

        REM the import filters of the fields should be added
        REM we then have an importfield column in memory table with a filter condition
        REM we need to add that to the where statement
        WhereList.AddRange(From x In DXtable.Fields Where DXC.NZ(x.Filter, "") <> "" Select x.FieldName & x.Filter)
    End Sub


    Public Function ImportCast(DXField As BLF_Field) As String
        ' Example on SQL Server: FieldName "T.Name", Text, length 50, no decimals gives
        ' "CAST([T].[Name] AS NVARCHAR ( 50) )  AS [T.Name] "; the alias always uses brackets,
        ' whatever the provider.
        Return String.Format("CAST({0} AS {1})  AS [{2}] ", GB(DXField.FieldName), GetFieldTypeString(DXField), DXField.FieldName)
    End Function

    Public Function GB(p_input As String) As String
        Select Case SQLProvider
            Case DBProvider.MSSQLServer
                REM encapsulate column names into [column]
                REM table.column needs table names to be encaspulated, it can
                REM be signaled by containing a DOT (.)
                If p_input.Contains("[") Then
                    Return p_input
                Else
                    Return "[" & Replace(p_input, ".", "].[") & "]"
                End If
            Case DBProvider.MySQL
                REM encapsulate column names into `column`
                If p_input.Contains("`") Then
                    Return p_input
                Else
                    Return "`" & Replace(p_input, ".", "`.`") & "`"
                End If
        End Select
        ' A provider outside the two cases yields an empty name.
        Return ""
    End Function

    Public Function GetFieldTypeString(ByVal DXField As BLF_Field) As String
        Dim ct As String = ""

        Select Case SQLProvider
            Case DBProvider.MSSQLServer
                Select Case DXField.FieldType
                    Case "Text"
                        If DXField.FieldLength = 0 Then
                            ct = "NVARCHAR (MAX)"
                        Else
                            ' Str puts a leading space before positive numbers, and the length
                            ' drops by one when Decimals > 0, e.g. length 10 with 2 decimals gives
                            ' "NVARCHAR ( 9) ".
                            ct = "NVARCHAR (" & Str(DXField.FieldLength - CInt(IIf(DXField.Decimals > 0, 1, 0))) & ") "
                        End If

                    Case "Number", "Currency"

                        ' Decimals 0 gives BIGINT, 1 to 5 gives DECIMAL(16,d), and any other
                        ' value, negatives included, gives FLOAT.
                        Select Case DXField.Decimals
                            Case 0
                                ct = "BIGINT"
                            Case 1 To 5
                                ct = "DECIMAL(16," & DXField.Decimals & ")"
                            Case Else
                                ct = "FLOAT"
                        End Select

                    Case "Date"
                        ct = "DATETIME"
                    Case "TrueFalse"
                        ct = "bit"
                    Case Else
                        If DXField.FieldLength = 0 Then
                            ct = "NVARCHAR (MAX)"
                        Else
                            ct = "NVARCHAR (" & Str(DXField.FieldLength - CInt(IIf(DXField.Decimals > 0, 1, 0))) & ") "
                        End If

                End Select
            Case DBProvider.MySQL
                Select Case DXField.FieldType
                    Case "Text"
                        If DXField.FieldLength = 0 Then
                            ' MySQL CAST takes CHAR rather than VARCHAR; with no length, CHAR is
                            ' used bare.
                            ct = "CHAR"
                        Else
                            ct = "CHAR (" & Str(DXField.FieldLength - CInt(IIf(DXField.Decimals > 0, 1, 0))) & ") "
                        End If

                    Case "Number", "Currency"

                        Select Case DXField.Decimals
                            Case 0
                                ' MySQL casts whole numbers with SIGNED, which it accepts in CAST,
                                ' where SQL Server uses BIGINT.
                                ct = "SIGNED"
                            Case 1 To 5
                                ct = "DECIMAL(16," & DXField.Decimals & ")"
                            Case Else
                                ct = "FLOAT"
                        End Select

                    Case "Date"
                        ct = "DATETIME"
                    Case "TrueFalse"
                        ct = "bit"
                    Case Else
                        ct = "CHAR"
                End Select
        End Select

        ' Stays "" for a provider outside the two cases.
        Return ct

    End Function

    Enum DBProvider

        MSSQLServer
        MySQL
    End Enum
End Class
