' Records joins between tables that share a join name, and builds SQL filter text from them. Each
' table in the owning script is found in MyScript.DXObjects, and its included fields carry a
' JoinName. ListPossibleJoins gathers the distinct join names across all tables.
' GetAllJoinedFieldsForTable pairs one table's joined fields with matching fields in other tables.
' GetFilter uses FindTable, then queries the parent table's distinct values and turns them into an
' OR-chained condition on a child field.
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading.Tasks


Public Class BLF_JOIN

    Public Sub New()
    End Sub

    ''' <summary>
    ''' DisplayName and Description come from System.ComponentModel and label these properties in
    ''' property-grid style editors.
    ''' </summary>
    <DisplayName("Name of the Join"),
    Description("Uniquely Idenfifies an Object or entity and its table of Origin. For example, Personnel Number is a unique identifier and is originated from the Employee Set table. These object will also serve as the reconciliation basis")>
    Public Property JoinName() As String
    <DisplayName("Table of Origin for the Join"),
    Description("Identifies the Table of Origin for this Object. In the Joins, this table should be on the left side of the Joins in most cases")>
    Public Property MasterTable() As String
    <DisplayName("Field of Origin for the Join"),
    Description("Identifies the Field of Origin for this Object. In the Joins, this field should be on the left side of the Joins in most cases")>
    Public Property MasterField() As String
    Public Property ChildTable() As String
    Public Property ChildField() As String

    Public Shared Function ListPossibleJoins(ByVal MYDXTABLE As _BLT_Table_BaseClass) As List(Of String)

        Dim tc As New List(Of String)
        ' Only objects whose TypeGroup is "DX Table" are scanned, and only included fields with a
        ' non-empty JoinName count. Repeated names are skipped and the result is sorted
        ' alphabetically.
        For Each zz In MYDXTABLE.MyScript.DXObjects.Where(Function(x) x.Value.TypeGroup = "DX Table")
            For Each yy In CType(zz.Value, _BLT_Table_BaseClass).Fields.Where(Function(x) x.Include = True And DXC.NZ(x.JoinName, "") <> "")
                If tc.Contains(yy.JoinName) = False Then
                    tc.Add(yy.JoinName)
                End If
            Next
        Next
        tc.Sort()
        Return tc
    End Function


    Public Shared Function GetAllJoinedFieldsForTable(ByVal MYDXTABLE As _BLT_Table_BaseClass, ByVal ImportedTablesOnly As Boolean) As List(Of BLF_JOIN)

        Dim tc As New List(Of BLF_JOIN)

        For Each ff In MYDXTABLE.Fields.Where(Function(x) x.Include = True And DXC.NZ(x.JoinName, "") <> "")
            ' The given table is always the child side and every other table is a master
            ' candidate. If field A carries join "PERNR" and two other tables each have one
            ' "PERNR" field, two entries result.
            For Each zz In MYDXTABLE.MyScript.DXObjects.Where(Function(X) X.Value.TypeGroup = "DX Table" And X.Value.ObjectName <> MYDXTABLE.ObjectName).Select(Function(x) x.Value)
                Dim Checktbl As _BLT_Table_BaseClass = CType(zz, _BLT_Table_BaseClass)
                ' With ImportedTablesOnly set, tables whose DXstatus.DataRows is Nothing are
                ' skipped.
                If ImportedTablesOnly = True AndAlso Checktbl.DXstatus.DataRows Is Nothing Then Continue For
                ' This match uses JoinName alone, so a master field is paired whether or not it is
                ' included.
                For Each dd In Checktbl.Fields.Where(Function(x) x.JoinName = ff.JoinName)
                    tc.Add(New BLF_JOIN With {.JoinName = ff.JoinName, .ChildField = ff.FieldName, .ChildTable = MYDXTABLE.ObjectName, .MasterField = dd.FieldName, .MasterTable = Checktbl.ObjectName})

                Next

            Next
        Next
        Return tc

    End Function


    Public Shared Function FindTable(ByVal DXO As _BL_GENERICITem_BaseClass, ByVal TableName As String) As _BLT_Table_BaseClass
        ' FirstOrDefault yields a default pair when nothing matches, so the test is on Value. The
        ' caller gets Nothing after a silent technical warning.
        Dim tbl = DXO.MyScript.DXObjects.FirstOrDefault(Function(x) TypeOf x.Value Is _BLT_Table_BaseClass And x.Value.ObjectName = TableName)
        If tbl.Value Is Nothing Then
            DXO.DXstatus.Add(C_Message.Level.xWarning, "DXObject " & TableName & " was not found for Smart Filter Processing.", C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End If

        Return CType(tbl.Value, _BLT_Table_BaseClass)


    End Function

    Public Shared Async Function GetFilter(ByVal DXO As _BL_GENERICITem_BaseClass, ByVal ParentTableName As String, ByVal ParentFieldName As String, ByVal ChildFieldName As String, ByVal EqOperator As String) As Task(Of String)

        Dim tbl = FindTable(DXO, ParentTableName)
        If tbl Is Nothing Then Return Nothing
        ' The field name is compared case-insensitively through ToUpper.
        Dim FND = tbl.Fields.Find(Function(x) x.FieldName.ToUpper = ParentFieldName.ToUpper)

        If FND Is Nothing Then Return Nothing

        Dim TMPDT = Await DXO.MyScript.MyIntDataConn.RunSQLCommandForDataTable(DXO, String.Format("Select distinct {0} from {1}", BLCI_SQLLocalDB.BracketF(ParentFieldName), BLCI_SQLLocalDB.BracketT(ParentTableName)), False)

        Using TMPDT
            ' With no parent rows the result is a constant comparison, so "=" gives "(1 = 2)".
            If TMPDT Is Nothing OrElse TMPDT.Rows.Count = 0 Then Return String.Format("(1 {0} 2)", EqOperator)
            Dim LL As New List(Of String)
            ' Number and Currency values go in unquoted, with NULL for null. Parent values 5 and
            ' null with "=" give "Cust = 5 or Cust = NULL". Other types are quoted with
            ' apostrophes doubled, so O'Brien becomes 'O''Brien'.
            Select Case FND.FieldType
                Case "Number", "Currency"
                    For Each rr As DataRow In TMPDT.Rows
                        LL.Add(String.Format("{0} {1} {2}", ChildFieldName, EqOperator, If(rr.IsNull(ParentFieldName), "NULL", rr(ParentFieldName))))
                    Next

                Case Else
                    For Each rr As DataRow In TMPDT.Rows
                        LL.Add(String.Format("{0} {1} '{2}'", ChildFieldName, EqOperator, rr(ParentFieldName).ToString().Replace("'", "''")))
                    Next
            End Select

            ' The terms are joined without outer parentheses, so callers combining this with other
            ' conditions must add them.
            Return String.Join(" or ", LL)
        End Using


    End Function

    Public Enum EnumJoinLogic
        Unidentified
        SingleTable
        LeftJoin
        InnerJoin
        FullOuterJoin
        Union
        Compare
        Cross

    End Enum

End Class
