' A form that shows a migration's source tables as large icons in a ListView and keeps its context
' menus in step with the current selection and the edit locks. Mouse-down and selection events
' fill SelectedSourceTable from the clicked item's Tag, and EnableSourceTableMenuOptions reads
' that field to set which menu items are enabled. The translation and target-table buttons set up
' their menus on mouse-down, so each menu shows the current state when it opens. After a table is
' edited, BuildDropDowns rebuilds the add-source submenus from the script's current tables.
Partial Public Class VS_Migration
    Inherits System.Windows.Forms.Form
    Implements _VS_ConfigForm_Interface

    Public Sub New()
        InitializeComponent()
        ' DoubleBuffered is protected on Control, so it is set through reflection; this cuts
        ' flicker when icons are moved or redrawn.
        GetType(Control).GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).SetValue(ListViewSourceTables, True, Nothing)
    End Sub

    Private Sub VS_Migration_Load(sender As Object, e As EventArgs) Handles MyBase.Load


    End Sub


    ''' <summary>
    ''' The columns are cleared first, so calling this again does not add a second set; the same
    ''' 32x32, 32-bit image list serves as the large, small and state image list.
    ''' </summary>
    Public Sub SetUp_listview()
        Me.ListViewSourceTables.Columns.Clear()
        Me.ListViewSourceTables.Columns.Add("Source Table")
        Me.ListViewSourceTables.Columns.Add("Join Type")
        Me.ListViewSourceTables.Columns.Add("Join To Source Table")
        Me.ListViewSourceTables.Columns(0).Width = 70
        Me.ListViewSourceTables.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
        Me.ListViewSourceTables.View = View.LargeIcon
        Me.ListViewSourceTables.Font = New Font(FontFamily.GenericSansSerif, 9)
        Me.ListViewSourceTables.BorderStyle = BorderStyle.Fixed3D
        Me.DXImageList.ImageSize = New Size(32, 32)
        Me.DXImageList.ColorDepth = ColorDepth.Depth32Bit
        Me.ListViewSourceTables.LargeImageList = Me.DXImageList
        Me.ListViewSourceTables.SmallImageList = Me.DXImageList
        Me.ListViewSourceTables.StateImageList = Me.DXImageList
    End Sub

    Private Sub RENAMESourceTableItem_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_RENAME.Click
        If Me.SelectedSourceTable Is Nothing Then
            Exit Sub
        End If
        ' BeginEdit throws unless LabelEdit is already true, so this must be set first.
        Me.ListViewSourceTables.LabelEdit = True
        ' The item is found through its Tag, which holds the table; added and cloned items have no
        ' Name.
        Me.ListViewSourceTables.Items.Cast(Of ListViewItem)().First(Function(x) x.Tag Is Me.SelectedSourceTable).BeginEdit()
    End Sub
    ''' <summary>
    ''' AutoArrange is turned off so icons placed by hand keep their positions. HeldDownPoint is the
    ''' cursor's offset inside the item: a press at (120, 80) on an item at (100, 60) stores (20,
    ''' 20).
    ''' </summary>
    Private Sub ListViewSourceTables_MouseDown(sender As Object, e As MouseEventArgs) Handles ListViewSourceTables.MouseDown

        Dim HitTest As ListViewHitTestInfo = ListViewSourceTables.HitTest(e.Location)
        ListViewSourceTables.AutoArrange = False
        HeldDownItem = Me.ListViewSourceTables.GetItemAt(e.X, e.Y)
        If HeldDownItem IsNot Nothing Then
            HeldDownPoint = New Point(e.X - HeldDownItem.Position.X, e.Y - HeldDownItem.Position.Y)
        End If


        ' A press on empty space clears the selection and disables the table-specific menu items.
        ' Any hit on an item goes through SelectedItem instead.
        If HitTest.Location = ListViewHitTestLocations.None Then
            Me.SelectedSourceTable = Nothing
            EnableSourceTableMenuOptions(False)
            Exit Sub
        End If

        SelectedItem()
        EnableSourceTableMenuOptions(True)

    End Sub
    Private Sub ListViewSourceTables_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles ListViewSourceTables.ItemSelectionChanged
        SelectedItem()
    End Sub
    ''' <summary>
    ''' Only the first selected item counts, and its Tag must hold a _BLT_Table_BaseClass or the
    ''' CType fails. With no selection, the field is cleared.
    ''' </summary>
    Private Sub SelectedItem()
        If Me.ListViewSourceTables.SelectedItems.Count = 0 Then
            Me.SelectedSourceTable = Nothing
            EnableSourceTableMenuOptions(False)
            Exit Sub
        End If
        Me.SelectedSourceTable = CType(Me.ListViewSourceTables.SelectedItems(0).Tag, _BLT_Table_BaseClass)
        EnableSourceTableMenuOptions(True)


    End Sub

    ''' <summary>
    ''' Import, rename and delete start out disabled, so with no table selected they stay off and
    ''' Edit reads "Display Table". Import, rename and Edit mode need the table to be lock-editable
    ''' and not a target. Delete needs only the lock. View is always enabled.
    ''' </summary>
    Private Sub EnableSourceTableMenuOptions(ClickOnSourcetable As Boolean)

        Dim st_editable As Boolean = False
        Dim source_editable As Boolean = False
        Me.MENU_ADDSOURCETABLE.Enabled = LockManagement.Editable(MyBL)
        If SelectedSourceTable IsNot Nothing And ClickOnSourcetable Then
            st_editable = LockManagement.Editable(SelectedSourceTable)
            source_editable = Not SelectedSourceTable.IsTarget
            Me.SourceViewStatusToolStripMenuItem.Enabled = True
        Else


            Me.SourceViewStatusToolStripMenuItem.Enabled = False
        End If
        Me.MENU_SOURCETABLE_IMPORT.Enabled = st_editable And source_editable

        Me.MENU_SourceTable_DELETE.Enabled = st_editable
        If st_editable And source_editable Then
            Me.MENU_SourceTable_Edit.Text = "Edit Table"
        Else
            Me.MENU_SourceTable_Edit.Text = "Display Table"

        End If
        Me.MENU_SourceTable_RENAME.Enabled = st_editable And source_editable
        Me.MENU_SourceTable_VIEW.Enabled = True


    End Sub

    Private Sub MENU_SourceTable_edit_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_Edit.Click
        If Me.SelectedSourceTable Is Nothing Then Exit Sub
        ' The second argument is the table's IsTarget flag. The drop-downs are rebuilt afterwards
        ' so the add-existing lists match the script's current tables.
        Call VT_Edit_Table.ShowMe(Me.SelectedSourceTable, Me.SelectedSourceTable.IsTarget)
        BuildDropDowns()

    End Sub
    Private Sub SourceViewStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SourceViewStatusToolStripMenuItem.Click
        Call V_STATUS.ShowMe(Me.SelectedSourceTable)

    End Sub
    ''' <summary>
    ''' When no join type is possible, the whole join submenu is disabled and its children are left
    ''' as they were. Otherwise, untagged children are always enabled. A tagged child is enabled
    ''' only if its EnumJoinLogic is in the possible list, and it is checked only if it equals the
    ''' translation's current JoinType.
    ''' </summary>
    Private Sub ButtonTranslate_MouseDown(sender As Object, e As MouseEventArgs) Handles ButtonTranslate.MouseDown
        Dim joins = MyBL.Translation.GetPossibleJoinTypesAndDefaultIfPossible()
        If joins.Count = 0 Then
            JoinSourcetablesToolStripMenuItem.Enabled = False
        Else
            JoinSourcetablesToolStripMenuItem.Enabled = True

            For Each c As ToolStripItem In JoinSourcetablesToolStripMenuItem.DropDownItems
                If c.Tag Is Nothing Then
                    c.Enabled = True
                Else
                    If joins.Contains(CType(c.Tag, BLF_JOIN.EnumJoinLogic)) Then
                        c.Enabled = True
                    Else
                        c.Enabled = False
                    End If
                    CType(c, ToolStripMenuItem).CheckState = IIf(MyBL.Translation.JoinType = CInt(c.Tag), CheckState.Checked, CheckState.Unchecked)

                End If
            Next

        End If
        Me.MENU_TRANSLATIONS_EDIT.Enabled = LockManagement.Editable(MyBL)
        Me.MENU_TRANSLATIONExecute.Enabled = LockManagement.Editable(MyBL)

        ShowExtraInfo()

    End Sub

    Private Sub MENU_Translations_ItemStatus_Click(sender As Object, e As EventArgs) Handles MENU_Translations_ItemStatus.Click
        V_STATUS.ShowMe(MyBL.Translation)
    End Sub

    Private Sub MENU_TRANLSATIONS_PROPOSE_Click(sender As Object, e As EventArgs) Handles MENU_TRANLSATIONS_PROPOSE.Click
        ' Cancel is the default button. Source view fields are refreshed before proposing so the
        ' proposals use current fields. The extra info is redrawn whether or not the user
        ' confirmed.
        If MessageBox.Show("Are you sure you want DX to refresh the Translations", "Proposing Translations", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.OK Then
            MyBL.Translation.RefreshSourceViewFields()
            MyBL.Translation.ProposeTranslations(True, Nothing)
        End If
        ShowExtraInfo()
    End Sub
    Private Sub ButtonTargetTable_MouseDown(sender As Object, e As MouseEventArgs) Handles ButtonTargetTable.MouseDown

        ' Edit is enabled even with no target table. In that case the early exit leaves adopt and
        ' export as they were and skips ShowExtraInfo.
        Me.MENU_Target_EDIT.Enabled = True
        If MyBL.TargetTable Is Nothing Then Exit Sub

        Me.MENU_TARGET_ADOPTSOURCEFIELDS.Enabled = LockManagement.Editable(MyBL) And LockManagement.Editable(MyBL.TargetTable)
        ' Export also needs both locks to be editable, and it is never offered for a
        ' BLTI_SQLLocalDB target.
        Me.MENU_TARGET_EXPORT.Enabled = LockManagement.Editable(MyBL) And LockManagement.Editable(MyBL.TargetTable) And TypeOf MyBL.TargetTable Is BLTI_SQLLocalDB = False
        ShowExtraInfo()
    End Sub


    Private Sub MENU_Toogle_append_Click(sender As Object, e As EventArgs) Handles MENU_TARGETTABLE_APPEND.Click
        ' The check mark means Append_Only. Clear_Table_First_Then_Append switches to Append_Only,
        ' and any other value switches to Clear_Table_First_Then_Append.
        If MyBL.Append = BLS_Migration.EnumAppendType.Clear_Table_First_Then_Append Then
            MyBL.Append = BLS_Migration.EnumAppendType.Append_Only
            MENU_TARGETTABLE_APPEND.Checked = True
        Else
            MyBL.Append = BLS_Migration.EnumAppendType.Clear_Table_First_Then_Append
            MENU_TARGETTABLE_APPEND.Checked = False
        End If
        ShowExtraInfo()
    End Sub
    Private Sub Menu_target_Edit_Click(sender As Object, e As EventArgs) Handles MENU_Target_EDIT.Click
        ' The target table is always opened with False as the second argument, unlike the
        ' source-table edit.
        Call VT_Edit_Table.ShowMe(MyBL.TargetTable, False)

        BuildDropDowns()

    End Sub
    Private Sub TargetTableStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TargetTableStatusToolStripMenuItem.Click
        Call V_STATUS.ShowMe(MyBL.TargetTable)

    End Sub

    ''' <summary>
    ''' All three submenus send their choice to Context_Add_Source. The two existing-table lists are
    ''' split by IsTarget, so each script table appears in exactly one of them.
    ''' </summary>
    Private Sub BuildDropDowns()
        BL_DXMenuBuilder.Add_ContextMenu(MENU_SourceView_ADDNEWSOURCE, DX.ScriptWorker.ListOfNewSourceTableTypes, AddressOf Context_Add_Source)
        BL_DXMenuBuilder.Add_ContextMenu(MENU_SourceView_ADDEXISTINGSOURCE, MyBL.MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).Where(Function(x) Not CType(x, _BLT_Table_BaseClass).IsTarget).ToList(), AddressOf Context_Add_Source)
        BL_DXMenuBuilder.Add_ContextMenu(MENU_SourceView_ADDEXISTINGTARGET, MyBL.MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).Where(Function(x) CType(x, _BLT_Table_BaseClass).IsTarget).ToList(), AddressOf Context_Add_Source)
    End Sub
End Class
