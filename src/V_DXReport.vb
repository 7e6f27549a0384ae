''' <summary>
''' Builds a flat, indented report of a whole script tree and shows it as a table. ShowReport
''' defines the columns, then ResolveTree walks the tree depth-first, and AddLine writes one row per
''' item from its DXstatus and configuration data.
''' </summary>
Public Class V_DXReport
    Private Shared Sub AddLine(p_DXobject As _BL_GENERICITem_BaseClass, ident As Integer, ReportData As DataTable)
        Dim le = p_DXobject.DXstatus
        ' Values follow the column order set in ShowReport. Passing Nothing for "#" lets the
        ' auto-increment column number the rows.
        ReportData.Rows.Add(Nothing, Space(ident * 4) + p_DXobject.ObjectName, le.StatusEnum.ToString, le.LastExecuted, le.ExecutedDurationSeconds, le.DataRows, p_DXobject.ConfigLastChanged, p_DXobject.Documentation)
    End Sub



    ''' <summary>
    ''' Pre-order walk: each parent's row comes before its children's. For example, a root at level
    ''' 0, a child at level 1 indented 4 spaces, and a grandchild indented 8.
    ''' </summary>
    Private Shared Sub ResolveTree(p_group As _BL_GENERICITem_BaseClass, level As Integer, ReportData As DataTable)
        AddLine(p_group, level, ReportData)
        If TypeOf (p_group) Is _BL_Group_BaseClass Then
            For Each pi In (CType(p_group, _BL_Group_BaseClass)).Children
                ResolveTree(pi, level + 1, ReportData)
            Next
        End If

    End Sub
    Public Shared Async Function ShowReport(DXItem As _BL_GENERICITem_BaseClass) As Task(Of Boolean)
        Dim ReportData As New DataTable
        ReportData.Columns.Add(New DataColumn("#", GetType(Integer)))
        ReportData.Columns(0).AutoIncrement = True
        ReportData.Columns(0).AutoIncrementSeed = 1
        ReportData.Columns(0).AutoIncrementStep = 1
        ReportData.Columns.Add(New DataColumn("Step", GetType(String)))
        ReportData.Columns.Add(New DataColumn("Execution Status", GetType(String)))
        ReportData.Columns.Add(New DataColumn("Executed at", GetType(DateTime)))
        ReportData.Columns.Add(New DataColumn("Executed Duration (seconds)", GetType(String)))
        ReportData.Columns.Add(New DataColumn("Data Row Count", GetType(String)))
        ReportData.Columns.Add(New DataColumn("Changed at", GetType(DateTime)))
        ReportData.Columns.Add(New DataColumn("Documentation", GetType(String)))
        ' The walk starts from the item's MyScript root, so the report covers the whole script,
        ' not just DXItem's own branch.
        ResolveTree(DXItem.MyScript, 0, ReportData)
        Await VD_TABLEDATA_DISPLAY.DisplayDataTable(ReportData, "DX Sequence Report", False)
        Return True
    End Function
End Class
