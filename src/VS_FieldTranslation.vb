' Modal editor for one BL_Translation. It shows two grids: one bound to the field translations,
' with expression columns 1 to 5 and a documentation button column, and one bound to the source
' view fields, with a filter in column 1 and a join in column 2. Load wraps the translation's
' lists in binding lists and builds the context menus that insert fields, constants, scriplets and
' examples at the caret. Every edit is checked with CheckExpression, coloured and summarised in
' the tab captions by UpdateScreen. Preview and analysis commands first push pending grid edits
' through UpdateDatafromGrids and then await the async translation calls.
Imports System.ComponentModel

Public Class VS_FieldTranslation
    ''' <summary>
    ''' The translation being edited. ShowMe assigns it before ShowDialog, so it is already set when
    ''' Load runs; the value-changed handlers still return early while it is Nothing.
    ''' </summary>
    Dim MyBL As BL_Translation
    ''' <summary>
    ''' Binds TextBox_TableFilter.Text to MyBL.Filter. WriteValue is called on every text change and
    ''' again on close, so the property never waits for the default validation-time update.
    ''' </summary>
    Dim FilterBinding As Binding
    ''' <summary>
    ''' Wraps MyBL.FieldTranslations, so grid edits land directly in the translation's own objects
    ''' that ShowMe later serialises.
    ''' </summary>
    Dim BLT As BindingList(Of BL_FieldTranslation)
    ''' <summary>
    ''' Wraps MyBL.SourceViewFields in list order. UpdateDatafromGrids replaces it with a fresh
    ''' wrapper after the translation is updated.
    ''' </summary>
    Dim BLSW As BindingList(Of BLF_Field)
    ''' <summary>
    ''' Count of overlapping busy operations; BusyState shows the busy cursor while it is above
    ''' zero.
    ''' </summary>
    Private Busyprocesses As Integer
    ''' <summary>
    ''' Bold copy of the translation grid's font, built in Load and used by RowPrePaint for
    ''' documentation cells that hold text.
    ''' </summary>
    Dim EnhancedFont As Font

    ''' <summary>
    ''' The EditingControlShowing handlers are attached here by hand, unlike the other grid events,
    ''' which use Handles.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler DataGridViewTranslations.EditingControlShowing, AddressOf DataGridViewTranslations_EditingControlShowing
        AddHandler DataGridViewSourceView.EditingControlShowing, AddressOf DataGridViewSourceview_EditingControlShowing
    End Sub

    ''' <summary>
    ''' Serialises the translation to text before and after the dialog and stamps ConfigLastChanged
    ''' only when the two strings differ. Opening and closing without edits therefore leaves the
    ''' timestamp untouched. MyBL must be set before ShowDialog because Load reads it immediately.
    ''' </summary>
    Public Shared Sub ShowMe(Translation As BL_Translation)
        Dim before = DXJSON.MSerialize(Translation)
        Using frm As New VS_FieldTranslation
            frm.MyBL = Translation
            frm.ShowDialog()
        End Using
        Dim after = DXJSON.MSerialize(Translation)
        If before <> after Then
            ' The change stamp is stored in UTC.
            Translation.ConfigLastChanged = Now.ToUniversalTime
        End If
    End Sub

    ''' <summary>
    ''' The source view fields are refreshed and translations proposed before the binding lists are
    ''' built, so the grids show the lists in their updated state.
    ''' </summary>
    Private Sub VS_Translation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MyBL.RefreshSourceViewFields()

        MyBL.ProposeTranslations(False, Nothing)
        MiscUIUtilities.DoubleBuffer(DataGridViewTranslations)
        MiscUIUtilities.DoubleBuffer(DataGridViewSourceView)
        ' Every row's Documentation button shows the same "≡" glyph instead of a bound value.
        Documentation.UseColumnTextForButtonValue = True
        Documentation.Text = "≡"
        Documentation.FlatStyle = FlatStyle.Flat
        EnhancedFont = New Font(DataGridViewTranslations.DefaultCellStyle.Font, FontStyle.Bold)

        TextBox_Documentation.Visible = True
        TableLayoutPanel2.Visible = True
        ' With automatic columns off, the designer's columns stay and keep their fixed positions,
        ' which the handlers address by index (0 to 5 and 7 here, 0 to 2 in the source view).
        DataGridViewTranslations.AutoGenerateColumns = False
        DataGridViewSourceView.AutoGenerateColumns = False
        DataGridViewSourceView.DataSource = Nothing
        DataGridViewTranslations.DataSource = Nothing

        BLT = New BindingList(Of BL_FieldTranslation)(MyBL.FieldTranslations)
        BLSW = New BindingList(Of BLF_Field)(MyBL.SourceViewFields)

        ' Two-way binding between the filter text box and MyBL's Filter property.
        FilterBinding = New Binding("Text", MyBL, "Filter")
        TextBox_TableFilter.DataBindings.Add(FilterBinding)
        TextBox_Documentation.Text = MyBL.MyMigration.Documentation
        DataGridViewSourceView.DataSource = BLSW
        DataGridViewTranslations.DataSource = BLT
        TabControl_tablefilter.SelectedTab = TabControl_tablefilter.TabPages(0)
        ' The title uses the first parent object's name.
        Text = MyBL.DXParents(0).ObjectName & " Translations"

        ' For Compare joins, the field menu lists only fields whose name starts with "[" plus the
        ' second source table name. This join type therefore needs two source tables.
        Select Case MyBL.JoinType
            Case = BLF_JOIN.EnumJoinLogic.Compare

                ' Example: if the second source table is named Orders, only fields whose names
                ' begin with "[Orders" reach the menu.
                BL_DXMenuBuilder.Add_ContextMenu(MENU_TranslationSourceViewFields, MyBL.SourceViewFields.Where(Function(x) x.FieldName.StartsWith("[" & MyBL.MyMigration.SourceTables(1).ObjectName)).ToList, AddressOf ContextTranslationConstants)
            Case Else
                BL_DXMenuBuilder.Add_ContextMenu(MENU_TranslationSourceViewFields, MyBL.SourceViewFields, AddressOf ContextTranslationConstants)
        End Select

        ' Single-table translations have no joins, so the AdditionalJoin column is hidden.
        If MyBL.JoinType = BLF_JOIN.EnumJoinLogic.SingleTable Then
            AdditionalJoin.Visible = False
        End If

        ' Translation menus route through ContextTranslationConstants and filter menus through
        ' ContextSourceViewFilterConstants; each inserts the clicked item's Tag into the editing
        ' text of its own grid.
        BL_DXMenuBuilder.Add_Parameters(MENU_TranslationConstants, MyBL.MyScript.UserConstants, AddressOf ContextTranslationConstants)
        BL_DXMenuBuilder.Add_Scriplets(MENU_TranslationConstants, MyBL.MyScript.Scriplets, MyBL.MyScript.NORSANORScriplets, AddressOf ContextTranslationConstants)
        BL_DXMenuBuilder.Add_ContextMenu(MENU_SourceViewFilterFields, MyBL.SourceViewFields, AddressOf ContextSourceViewFilterConstants)
        BL_DXMenuBuilder.Add_Parameters(MENU_SourceViewFilterConstants, MyBL.MyScript.UserConstants, AddressOf ContextSourceViewFilterConstants)
        BL_DXMenuBuilder.Add_Scriplets(MENU_SourceViewFilterConstants, MyBL.MyScript.Scriplets, MyBL.MyScript.NORSANORScriplets, AddressOf ContextSourceViewFilterConstants)

        BL_DXMenuBuilder.Add_ContextMenu(SQLExamplesToolStripMenuItem, My.Resources.SDResources.SQLLanguage, AddressOf ContextTranslationConstants)
        ' The filter examples resource is bytes and is decoded as UTF-8 text, whereas the SQL
        ' examples resource is passed as it is.
        BL_DXMenuBuilder.Add_ContextMenu(FilterExamplesToolStripMenuItem, System.Text.Encoding.UTF8.GetString(My.Resources.SDResources.SQLConditionLanguage), AddressOf ContextSourceViewFilterConstants)
        ' Registers the status strip for status updates; the Closed handler removes it again.
        MyBL.DXstatus.UpdateControl(StatusStrip1)
        UniqueValuesOnlyToolStripMenuItem.Checked = MyBL.UniqueValues
        GroupingToolStripMenuItem.Checked = MyBL.AdvancedQuery
        DataGridViewTranslations.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewTranslations.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        DataGridViewTranslations.AutoResizeColumns()

        DataGridViewSourceView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewSourceView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        DataGridViewSourceView.AutoResizeColumns()

        DataGridViewTranslations.AllowUserToResizeColumns = True
        DataGridViewSourceView.AllowUserToResizeColumns = True
        DataGridViewTranslations.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        ' With programmatic edit mode, a cell is edited only after a BeginEdit call, such as the
        ' one in CellEnter; this is also why check boxes are toggled by hand in CellContentClick.
        DataGridViewTranslations.EditMode = DataGridViewEditMode.EditProgrammatically
        DataGridViewSourceView.EditMode = DataGridViewEditMode.EditProgrammatically
        ' Both binding lists reject new items, and the grid shows no new-row line.
        BLT.AllowNew = False
        BLSW.AllowNew = False

        DataGridViewTranslations.AllowUserToAddRows = False
        ' Sets the captions and column visibility once the bindings exist.
        UpdateScreen()
        ' Sizes the form to 90% of the monitor in each direction and centres it.
        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)
    End Sub

    ''' <summary>
    ''' Recomputes the tab captions, the advanced columns and the menu check marks from MyBL rather
    ''' than from the grids, so edits must already be in the bound objects when it runs. It is
    ''' called after each cell change, filter keystroke, zoom and option change.
    ''' </summary>
    Public Sub UpdateScreen()
        ' The AdvancedOption and PostFilter columns appear only in advanced (grouping) query mode.
        AdvancedOption.Visible = MyBL.AdvancedQuery
        PostFilter.Visible = MyBL.AdvancedQuery

        ' Exactly one of the three automatic-translation check marks matches DynamicOption.
        AutomaticSampleValueRecordToolStripMenuItem.Checked = MyBL.DynamicOption = BL_Translation.EnumDynamicTranslation.Sample
        AutomaticSimpleMatchupToolStripMenuItem.Checked = MyBL.DynamicOption = BL_Translation.EnumDynamicTranslation.Simple

        NoAutomaticTranslationToolStripMenuItem.Checked = MyBL.DynamicOption = BL_Translation.EnumDynamicTranslation.None


        ' Counts fields with a non-blank filter, plus one for a non-empty table-level filter.
        ' Example: two filtered fields and a Filter of "x > 1" give 3. The table filter is tested
        ' with IsNullOrEmpty, so a filter of spaces also adds one.
        Dim FilterCount = MyBL.SourceViewFields.AsQueryable.Count(Function(x) NZ(x.Filter, "").Trim > "") + If(String.IsNullOrEmpty(MyBL.Filter), 0, 1)
        Dim JoinCount = MyBL.SourceViewFields.AsQueryable.Count(Function(x) NZ(x.JoinName, "").Trim > "")
        ' Example: 0 filters and 0 joins give "(None)"; 3 filters and 1 join give "Source View (3
        ' Filters and 1 Joins exist)".
        If FilterCount = 0 And JoinCount = 0 Then
            TabControl_tablefilter.TabPages(1).Text = $"Source View Filters and Joins (None)"
        Else
            TabControl_tablefilter.TabPages(1).Text = $"Source View ({FilterCount} Filters and {JoinCount} Joins exist)"
        End If

        ' VB's string "=" treats Nothing as equal to "", so translations whose expression is
        ' Nothing are counted as undefined along with empty ones.
        Dim TranslationCount = MyBL.FieldTranslations.AsQueryable.Count(Function(x) x.SourceField_Expr = "")
        If TranslationCount = 0 Then
            TabControl_tablefilter.TabPages(0).Text = $"Translations (Complete)"
        Else
            TabControl_tablefilter.TabPages(0).Text = $"Translations ({TranslationCount} undefined)"
        End If
        ' The documentation tab turns green when MyBL.Documentation holds non-blank text;
        ' otherwise it takes the form's foreground colour.
        If NZ(MyBL.Documentation, "").Trim <> "" Then
            TabControl_tablefilter.TabPages(2).Text = "Documentation (Exists)"
            TabControl_tablefilter.TabPages(2).ForeColor = Color.Green
        Else
            TabControl_tablefilter.TabPages(2).Text = "Documentation (None)"
            TabControl_tablefilter.TabPages(2).ForeColor = ForeColor
        End If
    End Sub

    ''' <summary>
    ''' Time of the last left click on an editable translation cell, set in MouseClick and compared
    ''' in EditingControlMousedown.
    ''' </summary>
    Private LeftClickedAt As Date
    ''' <summary>
    ''' CellEnter lays the edit box over the cell at the first click, so the second click of a
    ''' double-click lands on the box: as a single click within the double-click time of the grid's
    ''' click, or as a double-click when the box was open already. It is handed to the grid's
    ''' double-click handler.
    ''' </summary>
    Private Sub EditingControlMousedown(sender As Object, e As MouseEventArgs)
        ' Converts the click from edit-box coordinates to grid coordinates by way of the screen,
        ' so that HitTest in the double-click handler finds the right cell.
        Dim At = DataGridViewTranslations.PointToClient(CType(sender, Control).PointToScreen(e.Location))
        If e.Button = MouseButtons.Left AndAlso (e.Clicks = 2 OrElse Now < LeftClickedAt.AddMilliseconds(SystemInformation.DoubleClickTime)) Then DataGridViewTranslations_MouseDoubleClick(sender, New MouseEventArgs(e.Button, 2, At.X, At.Y, e.Delta))
    End Sub
    Private Sub SourceViewfilterEditingCOntrolMouseDown(sender As Object, e As MouseEventArgs)
    End Sub
    ''' <summary>
    ''' The grid reuses its editing control, and this event fires each time it is shown. Removing
    ''' the handler before adding it keeps exactly one subscription; removing a handler that is not
    ''' attached does nothing. Text boxes also get the translation context menu, so a right click
    ''' inside the edit box offers the same insert items.
    ''' </summary>
    Private Sub DataGridViewTranslations_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        RemoveHandler e.Control.MouseDown, AddressOf EditingControlMousedown
        AddHandler e.Control.MouseDown, AddressOf EditingControlMousedown
        If TypeOf e.Control Is TextBox Then e.Control.ContextMenuStrip = MENU_TranslationContext
    End Sub
    ''' <summary>
    ''' Same single-subscription pattern for the source view's edit box, which gets the filter
    ''' context menu.
    ''' </summary>
    Private Sub DataGridViewSourceview_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        RemoveHandler e.Control.MouseDown, AddressOf SourceViewfilterEditingCOntrolMouseDown
        AddHandler e.Control.MouseDown, AddressOf SourceViewfilterEditingCOntrolMouseDown
        If TypeOf e.Control Is TextBox Then e.Control.ContextMenuStrip = MENU_SourceViewFiltersContext
    End Sub

    ''' <summary>
    ''' Validates columns 1 to 5 of one row. It colours each cell pink with a tooltip when
    ''' CheckExpression reports an error or when the row's key setup is inconsistent, and white
    ''' otherwise. Negative row indexes, such as the header, are ignored.
    ''' </summary>
    Private Sub DataGridViewRowCheck(GridRow As Integer)
        If GridRow < 0 Then Return
        Dim Errmsg = ""
        Dim StatusRemark = ""
        ' A row uses key translation when column 1 contains "DXTRANSLATE()", and it has keys when
        ' any of columns 2 to 5 is non-empty.
        Dim HasDXKEY = NZ(DataGridViewTranslations.Rows(GridRow).Cells(1).Value, "").Contains("DXTRANSLATE()")
        Dim HasTargetKey = (NZ(DataGridViewTranslations.Rows(GridRow).Cells(2).Value, "") &
                            NZ(DataGridViewTranslations.Rows(GridRow).Cells(3).Value, "") &
                            NZ(DataGridViewTranslations.Rows(GridRow).Cells(4).Value, "") &
                            NZ(DataGridViewTranslations.Rows(GridRow).Cells(5).Value, "")) <> ""
        ' The remark appears only when exactly one side is present. Example: column 1 holds
        ' "DXTRANSLATE()" and columns 2 to 5 are empty, which gives the "Key Translation are
        ' missing" remark. Both present or both absent gives no remark.
        If HasDXKEY Xor HasTargetKey Then
            StatusRemark = If(HasTargetKey, "DXTRANSLATE() key word is missing, but Key Translation(s) exist(s)", "DXTRANSLATE() key word exists, but Key Translation are missing")
        End If

        ' The documentation button cell is green when the bound item has documentation text.
        DataGridViewTranslations.Rows(GridRow).Cells("Documentation").Style.BackColor =
            If(String.IsNullOrEmpty(CType(DataGridViewTranslations.Rows(GridRow).DataBoundItem, BL_FieldTranslation).Documentation), Color.Transparent, Color.Green)

        ' Each non-empty cell is checked as a translation expression, and the "near AS." fragment
        ' is removed from the message. An expression error takes precedence over the row remark. A
        ' cell with no error, even an empty one, shows the remark. Example: a row holding only a
        ' valid "DXTRANSLATE()" shows all five cells pink with the missing-keys remark.
        For col = 1 To 5
            Dim Script = NZ(DataGridViewTranslations.Rows(GridRow).Cells(col).Value, "")
            If Script <> "" Then
                Errmsg = MyBL.MyScript.MyIntDataConn.CheckExpression(MyBL, Script, _BLCI_Connection_Interface.EnumExpressionType.Translation)
                Errmsg = Errmsg.Replace("near AS.", " ")
            Else
                ' Resetting here keeps one column's error from carrying into the next column.
                Errmsg = ""
            End If

            If Errmsg = "" Then Errmsg = StatusRemark
            DataGridViewTranslations.Rows(GridRow).Cells(col).ToolTipText = Errmsg
            If Errmsg = "" Then
                DataGridViewTranslations.Rows(GridRow).Cells(col).Style.BackColor = Color.White
            Else
                DataGridViewTranslations.Rows(GridRow).Cells(col).Style.BackColor = Color.Pink
            End If
        Next

    End Sub

    ''' <summary>
    ''' Inserts the clicked menu item's Tag text into the current translation cell at the caret. The
    ''' caret is read first, while the edit box still holds it, so the grid must be editing a
    ''' TextBox cell. The first commit moves typed but uncommitted text into the cell value before
    ''' the insertion, and RefreshEdit copies the result back into the edit box.
    ''' </summary>
    Private Sub ContextTranslationConstants(Sender As Object, e As EventArgs)
        Dim Start = DirectCast(DataGridViewTranslations.EditingControl, TextBox).SelectionStart
        Dim Script As String = Nothing
        Dim Tag = CType(Sender, ToolStripMenuItem).Tag
        Script = CType(Sender, ToolStripMenuItem).Tag

        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
        DataGridViewTranslations.CurrentCell.Value = BL_DXMenuBuilder.InsertChosenMenuItemIntoScript(NZ(CStr(DataGridViewTranslations.CurrentCell.Value), "").ToString, Start, Script)
        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
        DataGridViewTranslations.RefreshEdit()
    End Sub
    ''' <summary>
    ''' Same insertion for the source view's filter and join cells, using the filter menus' Tag
    ''' text.
    ''' </summary>
    Private Sub ContextSourceViewFilterConstants(Sender As Object, e As EventArgs)
        Dim Start = DirectCast(DataGridViewSourceView.EditingControl, TextBox).SelectionStart
        Dim Script As String = CType(Sender, ToolStripMenuItem).Tag
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
        DataGridViewSourceView.CurrentCell.Value = BL_DXMenuBuilder.InsertChosenMenuItemIntoScript(NZ(CStr(DataGridViewSourceView.CurrentCell.Value), "").ToString, Start, Script)
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
        DataGridViewSourceView.RefreshEdit()
    End Sub

    ''' <summary>
    ''' Clicks on columns 1 to 5 and 7 make the clicked cell current, which raises CellEnter and
    ''' starts editing. A left click records its time for double-click detection, and a right click
    ''' opens the translation context menu at the pointer.
    ''' </summary>
    Private Sub DataGridViewTranslations_MouseClick(sender As Object, e As MouseEventArgs) Handles DataGridViewTranslations.MouseClick
        Dim HitTest = DataGridViewTranslations.HitTest(e.X, e.Y)

        If HitTest.RowIndex >= 0 AndAlso HitTest.ColumnIndex >= 0 Then
            Select Case HitTest.ColumnIndex

                Case 1, 2, 3, 4, 5, 7
                    DataGridViewTranslations.CurrentCell = DataGridViewTranslations.Rows(HitTest.RowIndex).Cells(HitTest.ColumnIndex)
                    Select Case e.Button
                        Case MouseButtons.Left
                            LeftClickedAt = Now
                        Case MouseButtons.Right
                            MENU_TranslationContext.Show(DataGridViewTranslations, New Point(e.X, e.Y))
                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Only right clicks on the filter and join columns act here. The clicked cell is made current
    ''' before the menu opens, because the menu handlers insert into CurrentCell through its edit
    ''' box.
    ''' </summary>
    Private Sub DataGridViewSourceView_MouseClick(sender As Object, e As MouseEventArgs) Handles DataGridViewSourceView.MouseClick
        If e.Button <> MouseButtons.Right Then Return


        Dim HitTest = DataGridViewSourceView.HitTest(e.X, e.Y)

        If HitTest.RowIndex >= 0 AndAlso HitTest.ColumnIndex >= 0 Then
            Select Case HitTest.ColumnIndex

                Case 1, 2

                    Select Case e.Button
                        Case MouseButtons.Left
                        Case MouseButtons.Right
                            DataGridViewSourceView.CurrentCell = DataGridViewSourceView.Rows(HitTest.RowIndex).Cells(HitTest.ColumnIndex)
                            MENU_SourceViewFiltersContext.Show(DataGridViewSourceView, New Point(e.X, e.Y))
                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A double-click on an expression column opens the value translation dialog when any VTK value
    ''' is set, and the zoom editor otherwise. VB's "&amp;" turns Nothing into "", so VTK1 = "A"
    ''' with the rest Nothing gives "A" &gt; "", which opens the value translations.
    ''' </summary>
    Private Sub DataGridViewTranslations_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles DataGridViewTranslations.MouseDoubleClick
        Dim HitTest = DataGridViewTranslations.HitTest(e.X, e.Y)
        If HitTest.RowIndex >= 0 AndAlso HitTest.ColumnIndex >= 0 Then
            Select Case HitTest.ColumnIndex
                Case 1, 2, 3, 4, 5
                    Dim BLTran = CType(DataGridViewTranslations.Rows(HitTest.RowIndex).DataBoundItem, BL_FieldTranslation)

                    If BLTran.VTK1 & BLTran.VTK2 & BLTran.VTK3 & BLTran.VTK4 > "" Then
                        VS_ValueTranslations.ShowMe(MyBL, BLTran)
                    Else
                        ZoomToolStripMenuItem_Click(Nothing, Nothing)
                    End If

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Delete clears the selected cell to "" instead of the default handling. Column 0 is excluded
    ''' and keeps its value.
    ''' </summary>
    Private Sub DataGridViewTranslations_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridViewTranslations.KeyDown
        If DataGridViewTranslations.CurrentCell Is Nothing Then Return
        If DataGridViewTranslations.CurrentCell.ColumnIndex = 0 Then Return
        If e.KeyCode = Keys.Delete And DataGridViewTranslations.CurrentCell.Selected = True Then
            DataGridViewTranslations.CurrentCell.Value = ""
            e.Handled = True
        End If
    End Sub

    Private Sub DataGridViewSourceView_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridViewSourceView.KeyDown
        If DataGridViewSourceView.CurrentCell Is Nothing Then Return
        If DataGridViewSourceView.CurrentCell.ColumnIndex = 0 Then Return
        If e.KeyCode = Keys.Delete And DataGridViewSourceView.CurrentCell.Selected = True Then
            DataGridViewSourceView.CurrentCell.Value = ""
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A non-empty key in columns 2 to 5 while column 1 is empty fills column 1 with
    ''' "DXTRANSLATE()". Setting that value raises this event again for column 1, so the row is
    ''' checked twice. The row is then validated and the captions refreshed.
    ''' </summary>
    Private Sub DataGridViewTranslation_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewTranslations.CellValueChanged
        If MyBL Is Nothing Then Return
        If e.ColumnIndex = 0 Then Return
        Select Case e.ColumnIndex
            Case 2, 3, 4, 5
                If NZ(DataGridViewTranslations.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, "") <> "" Then
                    If NZ(DataGridViewTranslations.Rows(e.RowIndex).Cells(1).Value, "") = "" Then
                        DataGridViewTranslations.Rows(e.RowIndex).Cells(1).Value = "DXTRANSLATE()"
                    End If
                End If
        End Select
        DataGridViewRowCheck(e.RowIndex)
        UpdateScreen()
    End Sub

    ''' <summary>
    ''' Validates and colours the source view cell that changed. Column 1 is a filter expression and
    ''' column 2 a join expression; both are checked as Filter expressions, with error messages
    ''' joined on separate lines into the tooltip.
    ''' </summary>
    Private Sub DataGridViewSourceView_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewSourceView.CellValueChanged
        Dim Msgs As New List(Of String)

        If MyBL Is Nothing Then Return
        If e.ColumnIndex = 0 Then Return

        Select Case e.ColumnIndex
            Case 1

                With DataGridViewSourceView.Rows(e.RowIndex).Cells(e.ColumnIndex)
                    Dim Script As String = NZ(.Value, "")
                    If Script.Trim <> "" Then
                        Dim R = MyBL.MyScript.MyIntDataConn.CheckExpression(MyBL, Script, _BLCI_Connection_Interface.EnumExpressionType.Filter)
                        If R <> "" Then Msgs.Add(R)
                    End If


                    ' No errors: {AutoField} (case-insensitive) marks the filter cell light blue,
                    ' anything else white. Errors: pink, with the messages as tooltip.
                    Select Case 0 = Msgs.Count

                        Case True
                            If Script.Contains("{AutoField}", StringComparison.InvariantCultureIgnoreCase) Then
                                .Style.BackColor = Color.LightBlue
                                .ToolTipText = Nothing
                            Else
                                .ToolTipText = Nothing
                                .Style.BackColor = Color.White
                            End If
                        Case False
                            .ToolTipText = String.Join(vbNewLine, Msgs)
                            .Style.BackColor = Color.Pink
                    End Select
                End With
            Case 2

                With DataGridViewSourceView.Rows(e.RowIndex).Cells(e.ColumnIndex)

                    Dim Script As String = NZ(.Value, "")
                    ' Joins are refused on fields of the first source table. The field is looked
                    ' up by grid row index, which matches the list index because BLSW wraps
                    ' SourceViewFields in order.
                    If Script.Trim <> "" AndAlso
                    MyBL.SourceViewFields(e.RowIndex).MyTable = MyBL.MyMigration.SourceTables(0).ObjectName Then Msgs.Add("You may not use a join expression on the first Source Table!")
                    If Script.Trim <> "" Then
                        Dim R = MyBL.MyScript.MyIntDataConn.CheckExpression(MyBL, Script, _BLCI_Connection_Interface.EnumExpressionType.Filter)
                        If R <> "" Then Msgs.Add(R)
                    End If
                    ' The first matching case wins: errors turn the cell pink, then {AutoJoin}
                    ' light gray, then {AutoField} light blue, otherwise white. Example:
                    ' "{AutoJoin}" on a field of the second table, with no error, turns light
                    ' gray.
                    Select Case True
                        Case Msgs.Count > 0
                            .ToolTipText = String.Join(vbNewLine, Msgs)
                            .Style.BackColor = Color.Pink
                        Case Script.Contains("{AutoJoin}", StringComparison.InvariantCultureIgnoreCase)
                            .ToolTipText = Nothing
                            .Style.BackColor = Color.LightGray
                        Case Script.Contains("{AutoField}", StringComparison.InvariantCultureIgnoreCase)
                            .ToolTipText = Nothing
                            .Style.BackColor = Color.LightBlue

                        Case Msgs.Count = 0
                            .ToolTipText = Nothing
                            .Style.BackColor = Color.White
                    End Select


                End With


        End Select


        ' The captions count filters and joins, so they are refreshed after either column changes.
        UpdateScreen()


    End Sub

    ''' <summary>
    ''' Copies the menu item's check state into AdvancedQuery and refreshes, which shows or hides
    ''' the advanced columns.
    ''' </summary>
    Private Sub GroupingToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles GroupingToolStripMenuItem.Click
        MyBL.AdvancedQuery = GroupingToolStripMenuItem.Checked
        UpdateScreen()
    End Sub

    ''' <summary>
    ''' Both grids are committed first so the generated SQL includes edits still in progress; the
    ''' SQL opens read-only.
    ''' </summary>
    Private Sub MENU_SHOWSQL_Click_1(sender As Object, e As EventArgs) Handles MENU_SHOWSQL.Click
        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DataGridViewTranslations.EndEdit()
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DataGridViewSourceView.EndEdit()
        NiceTextEditorForm.ShowMe(MyBL.GetSQL, "Generated SQL Statement", ReadOnlyForm:=True, New DXLanguageSQLExpression, MyBL)

    End Sub

    ''' <summary>
    ''' Only stores the option; nothing on screen depends on it, so no refresh follows.
    ''' </summary>
    Private Sub UniqueValuesOnlyToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles UniqueValuesOnlyToolStripMenuItem.Click
        MyBL.UniqueValues = UniqueValuesOnlyToolStripMenuItem.Checked
    End Sub

    ''' <summary>
    ''' Nesting counter for the busy cursor. Example: two previews start (count 2); the first ends
    ''' (1, still busy); the second ends (0, default cursor). The count is clamped at zero, so extra
    ''' "off" calls cannot leave it negative.
    ''' </summary>
    Private Sub BusyState(OnOrOff As Boolean)
        If OnOrOff Then
            Busyprocesses += 1
        Else
            Busyprocesses -= 1
        End If
        If Busyprocesses <= 0 Then
            Cursor = Cursors.Default
            Busyprocesses = 0
        Else
            Cursor = Cursors.AppStarting
        End If
    End Sub

    Private Sub DataGridViewTranslations_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridViewTranslations.CellValidating

    End Sub

    Private Sub DataGridViewSourceView_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridViewSourceView.CellValidating

    End Sub


    ''' <summary>
    ''' Clicking the status label opens the status window for this translation.
    ''' </summary>
    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)

    End Sub

    ''' <summary>
    ''' Runs before ShowDialog returns, so the filter text and any pending cell edits reach MyBL
    ''' before ShowMe serialises it for the change check. It also pairs with Load's UpdateControl by
    ''' removing the status strip.
    ''' </summary>
    Private Sub VS_FieldTranslation_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        FilterBinding.WriteValue()

        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.Commit)
        MyBL.DXstatus.RemoveControl(StatusStrip1)

    End Sub


    ''' <summary>
    ''' Starts editing as soon as a cell is entered and puts the caret under the mouse. BeginEdit
    ''' returns False for read-only cells, and an empty text needs no positioning. When the pointer
    ''' is right of the last character and not above its line, the caret goes after it. Example:
    ''' clicking past "ABC" maps to index 2, the nearest character, and +1 gives 3, the end.
    ''' </summary>
    Private Sub DataGridViewTranslations_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewTranslations.CellEnter
        If Not DataGridViewTranslations.BeginEdit(False) Then Return
        If TypeOf DataGridViewTranslations.EditingControl IsNot TextBox Then Return
        Dim TB = DirectCast(DataGridViewTranslations.EditingControl, TextBox)
        If TB.TextLength = 0 Then Return
        Dim CharIndex = TB.GetCharIndexFromPosition(TB.PointToClient(MousePosition))

        Dim GetRight = TB.GetPositionFromCharIndex(TB.TextLength - 1)
        If GetRight.X < TB.PointToClient(MousePosition).X And GetRight.Y <= TB.PointToClient(MousePosition).Y Then
            TB.SelectionStart = CharIndex + 1
        Else
            TB.SelectionStart = CharIndex
        End If

    End Sub

    ''' <summary>
    ''' Same immediate editing for the source view, placing the caret at the character nearest the
    ''' mouse without the end-of-text adjustment.
    ''' </summary>
    Private Sub DataGridViewSourceView_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewSourceView.CellEnter
        If Not DataGridViewSourceView.BeginEdit(False) Then Return
        If TypeOf DataGridViewSourceView.EditingControl IsNot TextBox Then Return
        Dim TB = DirectCast(DataGridViewSourceView.EditingControl, TextBox)
        If TB.TextLength = 0 Then Return
        Dim CharIndex = TB.GetCharIndexFromPosition(TB.PointToClient(MousePosition))
        TB.SelectionStart = CharIndex

    End Sub

    ''' <summary>
    ''' A value of only whitespace is stored as Nothing when editing ends, so blank cells count as
    ''' empty for the NZ-based checks.
    ''' </summary>
    Private Sub DataGridViewTranslations_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewTranslations.CellEndEdit
        Dim CVal = DataGridViewTranslations.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        If CVal IsNot Nothing Then
            If String.IsNullOrWhiteSpace(CVal.ToString) Then
                DataGridViewTranslations.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Nothing
            End If
        End If

    End Sub

    Private Sub DataGridViewSourceView_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewSourceView.CellEndEdit
        Dim CVal = DataGridViewSourceView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        If CVal IsNot Nothing Then
            If String.IsNullOrWhiteSpace(CVal.ToString) Then
                DataGridViewSourceView.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the current translation cell in the full editor, titled with the row's column 0 value.
    ''' LF is replaced with CRLF, which the multi-line Windows TextBox needs to show line breaks.
    ''' The cell is then validated. Any exception, such as having no current cell, is swallowed and
    ''' leaves the value as it was. Editing resumes afterwards.
    ''' </summary>
    Private Sub ZoomToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomToolStripMenuItem.Click
        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DataGridViewTranslations.EndEdit()
        Try
            DataGridViewTranslations.CurrentCell.Value = Replace(NiceTextEditorForm.ShowMe(NZ(CStr(DataGridViewTranslations.CurrentCell.Value), "").ToString, DataGridViewTranslations.Rows(DataGridViewTranslations.CurrentCell.RowIndex).Cells(0).Value.ToString, False, New DXLanguageSQLExpression, MyBL), vbLf, vbCrLf)
            DataGridViewRowCheck(DataGridViewTranslations.CurrentCell.RowIndex)
        Catch ex As Exception
        End Try

        UpdateScreen()

        DataGridViewTranslations.BeginEdit(False)


    End Sub

    ''' <summary>
    ''' Source view counterpart. Setting the value raises CellValueChanged, which does the
    ''' validation and colouring.
    ''' </summary>
    Private Sub ZoomToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ZoomToolStripMenuItem1.Click
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DataGridViewSourceView.EndEdit()
        DataGridViewSourceView.CurrentCell.Value = Replace(NiceTextEditorForm.ShowMe(NZ(CStr(DataGridViewSourceView.CurrentCell.Value), "").ToString, DataGridViewSourceView.Rows(DataGridViewSourceView.CurrentCell.RowIndex).Cells(0).Value.ToString, False, New DXLanguageSQLExpression, MyBL), vbLf, vbCrLf)

        UpdateScreen()

        DataGridViewSourceView.BeginEdit(False)


    End Sub

    ''' <summary>
    ''' Fires after each DataSource assignment, in Load and in UpdateDatafromGrids, and restyles
    ''' every row.
    ''' </summary>
    Private Sub DataGridViewSourceView_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles DataGridViewSourceView.DataBindingComplete
        For Each CC As DataGridViewRow In DataGridViewSourceView.Rows
            UpdateSourceViewDataRow(CC)

        Next
    End Sub

    ''' <summary>
    ''' Styles one source view row from its bound field. The join cell is styled only when it holds
    ''' a value, with the first match winning: first source table gives gray and read-only,
    ''' {AutoJoin} gives gray, read-only and an explanatory tooltip, {AutoField} gives light blue
    ''' and editable, and anything else takes the default look, editable. The filter cell is light
    ''' blue for {AutoField} and default otherwise.
    ''' </summary>
    Private Sub UpdateSourceViewDataRow(CC As DataGridViewRow)
        Dim Fld = CType(CC.DataBoundItem, BLF_Field)
        Dim CelJoin = CC.Cells(2)
        Dim CelFilter = CC.Cells(1)

        If Fld IsNot Nothing AndAlso CelJoin IsNot Nothing AndAlso CelJoin.Value IsNot Nothing Then
            Select Case True

                Case Fld.MyTable = MyBL.MyMigration.SourceTables.FirstOrDefault.ObjectName
                    CelJoin.Style.BackColor = Color.LightGray
                    CelJoin.ReadOnly = True
                Case NZ(Fld.JoinName, "").Contains("{AutoJoin}", StringComparison.InvariantCultureIgnoreCase)
                    CelJoin.ToolTipText = "Fields with AutoJoins: SmartData will try to create autojoins based on the table join names. Also, {AutoJoin} can be used to replace the name of the current sourceview field"
                    CelJoin.Style.BackColor = Color.LightGray
                    CelJoin.ReadOnly = True
                Case NZ(Fld.JoinName, "").Contains("{AutoField}", StringComparison.InvariantCultureIgnoreCase)
                    CelJoin.ToolTipText = "Fields are overwritten"
                    CelJoin.Style.BackColor = Color.LightBlue
                    CelJoin.ReadOnly = False

                Case Else
                    CelJoin.ToolTipText = Nothing
                    CelJoin.Style.BackColor = DataGridViewSourceView.RowsDefaultCellStyle.BackColor
                    CelJoin.ReadOnly = False
            End Select
        End If
        If Fld IsNot Nothing Then
            If NZ(Fld.Filter, "").Contains("{AutoField}", StringComparison.InvariantCultureIgnoreCase) Then
                CelFilter.Style.BackColor = Color.LightBlue
                CelFilter.ToolTipText = Nothing
            Else
                CelFilter.Style.BackColor = DataGridViewSourceView.RowsDefaultCellStyle.BackColor
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each keystroke is pushed to MyBL.Filter and the captions are refreshed, because the table
    ''' filter counts toward the filter total.
    ''' </summary>
    Private Sub TextBox_TableFilter_TextChanged(sender As Object, e As EventArgs) Handles TextBox_TableFilter.TextChanged
        FilterBinding.WriteValue()
        UpdateScreen()
    End Sub


    ''' <summary>
    ''' The documentation tab edits the migration's Documentation, the same property Load reads into
    ''' the box, and it is written back when the box loses focus.
    ''' </summary>
    Private Sub TextBox_TableSort_LostFocus(sender As Object, e As EventArgs) Handles TextBox_Documentation.LostFocus
        MyBL.MyMigration.Documentation = TextBox_Documentation.Text
    End Sub

    ''' <summary>
    ''' Each automatic-translation option stores its mode, then calls ProposeTranslations again and
    ''' refreshes the check marks and counts.
    ''' </summary>
    Private Sub SampleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutomaticSampleValueRecordToolStripMenuItem.Click
        MyBL.DynamicOption = BL_Translation.EnumDynamicTranslation.Sample
        MyBL.ProposeTranslations(False, Nothing)
        UpdateScreen()
    End Sub

    Private Sub AutomaticToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutomaticSimpleMatchupToolStripMenuItem.Click
        MyBL.DynamicOption = BL_Translation.EnumDynamicTranslation.Simple
        MyBL.ProposeTranslations(False, Nothing)
        UpdateScreen()
    End Sub

    Private Sub NoAutomaticTranslationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NoAutomaticTranslationToolStripMenuItem.Click
        MyBL.DynamicOption = BL_Translation.EnumDynamicTranslation.None
        MyBL.ProposeTranslations(False, Nothing)
        UpdateScreen()
    End Sub

    ''' <summary>
    ''' Only the Documentation button column responds. It edits the bound item's Documentation as
    ''' raw text. Blank results are stored as Nothing, which is the state RowPrePaint tests to show
    ''' the plain style. Errors are shown in a message box, and editing resumes afterwards.
    ''' </summary>
    Private Sub DataGridViewTranslations_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewTranslations.CellContentClick
        If DataGridViewTranslations.Columns(e.ColumnIndex).Name <> "Documentation" Then Return

        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.Commit)
        DataGridViewTranslations.EndEdit()
        Try
            CType(DataGridViewTranslations.CurrentRow.DataBoundItem, BL_FieldTranslation).Documentation =
                NiceTextEditorForm.ShowMe(NZ(CType(DataGridViewTranslations.CurrentRow.DataBoundItem, BL_FieldTranslation).Documentation, "").ToString, DataGridViewTranslations.Rows(DataGridViewTranslations.CurrentCell.RowIndex).Cells(0).Value.ToString, False, New DXLanguageRawText, MyBL)
            If String.IsNullOrWhiteSpace(CType(DataGridViewTranslations.CurrentRow.DataBoundItem, BL_FieldTranslation).Documentation) Then
                CType(DataGridViewTranslations.CurrentRow.DataBoundItem, BL_FieldTranslation).Documentation = Nothing
                DataGridViewTranslations.CurrentCell.Style.BackColor = Documentation.DefaultCellStyle.BackColor
            Else
                DataGridViewTranslations.CurrentCell.Style.BackColor = Color.Green
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message, "Documentation")
        End Try

        UpdateScreen()

        DataGridViewTranslations.BeginEdit(False)

    End Sub

    ''' <summary>
    ''' Check boxes are toggled by hand because the grid's edit mode is programmatic. A value that
    ''' is not Boolean counts as False. Three-state cells cycle Nothing → True → False → Nothing;
    ''' two-state cells flip. The value is then committed and the row restyled.
    ''' </summary>
    Private Sub DataGridViewSourceView_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewSourceView.CellContentClick
        If e.RowIndex < 0 Then Exit Sub
        If TypeOf DataGridViewSourceView.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
            'get the cell from the current row
            Dim DGCell = DirectCast(DataGridViewSourceView.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewCheckBoxCell)
            If Not DGCell.ReadOnly Then

                'figure out the current value of the cell
                DataGridViewSourceView.BeginEdit(True)

                Dim CurrentValue As Boolean = False
                If TypeOf DGCell.Value Is Boolean Then
                    CurrentValue = DGCell.Value

                End If
                'set the cell value so it toggles or goes to the next value as desired
                'and commit it.
                If DGCell.ThreeState Then
                    If DGCell.Value Is Nothing Then
                        DGCell.Value = True
                    Else
                        If CurrentValue Then
                            DGCell.Value = False
                        Else
                            DGCell.Value = Nothing
                        End If
                    End If
                Else
                    DGCell.Value = Not CurrentValue

                End If
                DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.Commit)
                DataGridViewSourceView.EndEdit()
                Dim BS = TryCast(DataGridViewSourceView.DataSource, BindingSource)
                If BS IsNot Nothing Then
                    BS.EndEdit()
                End If

                UpdateSourceViewDataRow(DGCell.OwningRow)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Restyles the documentation cell on every row paint. A documentation of Nothing gets the
    ''' column's default style; any other value, even an empty string, gets light green with the
    ''' bold font.
    ''' </summary>
    Private Sub DataGridViewTranslations_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) Handles DataGridViewTranslations.RowPrePaint

        If CType(DataGridViewTranslations.Rows(e.RowIndex).DataBoundItem, BL_FieldTranslation).Documentation Is Nothing Then
            DataGridViewTranslations.Rows(e.RowIndex).Cells("Documentation").Style.BackColor = Documentation.DefaultCellStyle.BackColor
            DataGridViewTranslations.Rows(e.RowIndex).Cells("Documentation").Style.ForeColor = Documentation.DefaultCellStyle.ForeColor
            DataGridViewTranslations.Rows(e.RowIndex).Cells("Documentation").Style.Font = Documentation.DefaultCellStyle.Font
        Else
            DataGridViewTranslations.Rows(e.RowIndex).Cells("Documentation").Style.BackColor = Color.LightGreen
            DataGridViewTranslations.Rows(e.RowIndex).Cells("Documentation").Style.ForeColor = Color.Black
            DataGridViewTranslations.Rows(e.RowIndex).Cells("Documentation").Style.Font = EnhancedFont
        End If
    End Sub

    ''' <summary>
    ''' The migration's current joins as the step holds them: each source view field that has a join,
    ''' under the join type. The migration's Display Joins shows them too.
    ''' </summary>
    Public Shared Sub ShowJoins(Translation As BL_Translation)
        MessageBox.Show(String.Join(vbLf, From x In Translation.SourceViewFields Where NZ(x.JoinName, "").Trim > "" Select $"{x.FieldName} {x.JoinName}"), $"{Translation.JoinType} Joins")
    End Sub

    ''' <summary>
    ''' Commits the current cell first so a join still being edited is included in the list.
    ''' </summary>
    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem2.Click
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.Commit)
        ShowJoins(MyBL)
    End Sub

    ''' <summary>
    ''' A check box change is committed as soon as the cell becomes dirty, so it reaches the bound
    ''' field without leaving the cell.
    ''' </summary>
    Private Sub DataGridViewSourceView_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridViewSourceView.CurrentCellDirtyStateChanged
        If DataGridViewSourceView.IsCurrentCellDirty And TypeOf DataGridViewSourceView.CurrentCell Is DataGridViewCheckBoxCell Then
            DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.Commit)
            DataGridViewSourceView.EndEdit()

        End If
    End Sub

    ''' <summary>
    ''' Awaits CheckTranslation. On True it reports no errors; otherwise it opens the status window,
    ''' where the findings are shown.
    ''' </summary>
    Private Async Sub MENUMAIN_CHECK_Click(sender As Object, e As EventArgs)
        If Await MyBL.CheckTranslation Then
            MessageBox.Show("No Errors found", "Checking Translations")
        Else
            V_STATUS.ShowMe(MyBL)
        End If


    End Sub

    ''' <summary>
    ''' Ends and commits edits in both grids, then awaits UpdateTranslations. Afterwards it rebuilds
    ''' BLSW from SourceViewFields and rebinds the source view, so the grid reflects the list as the
    ''' update left it; DataBindingComplete restyles the rows. It returns True whenever it
    ''' completes, and exceptions pass to the caller.
    ''' </summary>
    Private Async Function UpdateDatafromGrids() As Task(Of Boolean)
        If DataGridViewTranslations.IsCurrentCellInEditMode Then
            DataGridViewTranslations.EndEdit()
        End If
        DataGridViewTranslations.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)

        If DataGridViewSourceView.IsCurrentCellInEditMode Then
            DataGridViewSourceView.EndEdit()
        End If
        DataGridViewSourceView.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
        Await MyBL.UpdateTranslations(Nothing)
        BLSW.ResetBindings()
        BLSW = New BindingList(Of BLF_Field)(MyBL.SourceViewFields)
        BLSW.AllowNew = False

        DataGridViewSourceView.DataSource = BLSW
        Return True

    End Function
    ''' <summary>
    ''' Serves both preview menu items. The sender's name selects PreviewAll for
    ''' "MENU_Preview_all_data" and a sample Preview for the other item, and the window title
    ''' follows the same choice. Failures are logged to the status as technical errors with the full
    ''' exception text, and Finally keeps the busy counter balanced.
    ''' </summary>
    Private Async Sub MENU_TRANSLATIONS_Preview_Click(sender As Object, e As EventArgs) Handles MENU_Preview_all_data.Click, MENU_TRANSLATIONS_Preview.Click

        Try
            BusyState(True)
            Await UpdateDatafromGrids()
            Dim SampleOnly = CType(sender, ToolStripMenuItem).Name <> "MENU_Preview_all_data"
            Dim ImportMode = If(SampleOnly, _BLT_Table_BaseClass.EnumImportMode.Preview, _BLT_Table_BaseClass.EnumImportMode.PreviewAll)
            Dim MainTitle = If(SampleOnly, "Translation Sample", "All Translated Data for")

            Using DT = MyBL.Translate(If(CType(sender, ToolStripMenuItem).Name = "MENU_Preview_all_data", _BLT_Table_BaseClass.EnumImportMode.PreviewAll, _BLT_Table_BaseClass.EnumImportMode.Preview), Nothing)

                Await VD_TABLEDATA_DISPLAY.DisplayDataTable(Await DT, $"{MainTitle} {MyBL.DXParents(0).ObjectName}", SampleOnly)
            End Using

        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to add object: {ex.ToString}", C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally
            BusyState(False)
        End Try


    End Sub

    ''' <summary>
    ''' Syncs the grids, then shows the table AnalyzeData returns as duplicate records by target
    ''' table keys.
    ''' </summary>
    Private Async Sub FindDuplicatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FindDuplicatesToolStripMenuItem.Click
        Await UpdateDatafromGrids()
        Using DT As DataTable = Await MyBL.AnalyzeData(Nothing)
            Await VD_TABLEDATA_DISPLAY.DisplayDataTable(DT, "Duplicates records based on Target Table keys for " & MyBL.DXParents(0).ObjectName, False)
        End Using

    End Sub

    ''' <summary>
    ''' Syncs the grids, then shows the joined source view before translation using the
    ''' SourceViewPreview import mode.
    ''' </summary>
    Private Async Sub SourceDataJoinViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SourceDataJoinViewToolStripMenuItem.Click
        Await UpdateDatafromGrids()
        Using DT As DataTable = Await MyBL.Translate(_BLT_Table_BaseClass.EnumImportMode.SourceViewPreview, Nothing)
            Await VD_TABLEDATA_DISPLAY.DisplayDataTable(DT, "Pre-Translation SourceView for " & MyBL.MyMigration.ObjectName, False)
        End Using
    End Sub
End Class
