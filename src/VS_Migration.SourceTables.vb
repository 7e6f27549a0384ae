' Configures a migration in a form that lists its source tables in a ListView, summarises the
' target keys and source filters, and turns menu, mouse and keyboard actions into changes on MyBL.
' Source tables live in MyBL.SourceTables and are mirrored as ListViewItems whose Tag holds the
' table, with the table's DXstatus told to update that item. DXClose later unregisters these
' controls. Adding, cloning, deleting and renaming change MyBL first, then refresh the list and
' call BuildDropDowns. Drag reordering shares HeldDownItem, HeldDownPoint and ItemReordered
' between MouseMove and MouseUp, and ShowExtraInfo rebuilds the summary labels after edits.
Partial Public Class VS_Migration
    Inherits System.Windows.Forms.Form
    Implements _VS_ConfigForm_Interface

    ''' <summary>
    ''' Rebuilds three labels from MyBL: the append and generated flags, the target key field names,
    ''' and how many source view fields carry a filter.
    ''' </summary>
    Private Sub ShowExtraInfo()
        Dim ExtraInfo As New List(Of String)

        ' Only Append_Only adds the tag; any other append type leaves it out.
        If MyBL.Append = BLS_Migration.EnumAppendType.Append_Only Then
            ExtraInfo.Add("Appending")
        End If

        If MyBL.TargetTable IsNot Nothing AndAlso MyBL.TargetTable.Generated Then
            ExtraInfo.Add("Generated")
        End If

        ' LTemp is filled further down for the filter summary; the key list uses its own query.
        Dim LTemp As IEnumerable(Of BLF_Field)
        If MyBL.TargetTable IsNot Nothing Then
            Label_TargetKeys.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Dim TempFK = From x In MyBL.TargetTable.Fields Where x.Key Select x.FieldName
            ' "No keys defined" means a target table exists but none of its fields has Key set, as
            ' opposed to "No keys exist" when there is no target table. With key fields A and B
            ' the label reads "Keys:" and then A and B on separate lines.
            If TempFK Is Nothing OrElse TempFK.Count = 0 Then
                Label_TargetKeys.Text = "No keys defined"
            Else
                Label_TargetKeys.Text = $"Keys:{vbCrLf}" & String.Join(vbCrLf, TempFK)
            End If
        Else
            Label_TargetKeys.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Label_TargetKeys.Text = "No keys exist"
        End If


        ' With Append_Only and a generated target the label shows "Appending" over "Generated";
        ' with neither it is empty but still made visible.
        LabelAppending.Text = String.Join(vbCrLf, ExtraInfo)
        LabelAppending.Visible = True


        ' A field counts as filtered when its Filter, with Nothing treated as empty through NZ, is
        ' non-blank after trimming. The query is deferred, so each Count below runs it again.
        LTemp = From x In MyBL.Translation.SourceViewFields Where NZ(x.Filter, "").Trim > ""
        If LTemp.Count = 0 Then
            Label_translationsummary.Text = ""
        ElseIf LTemp.Count = 1 Then

            ' One filtered field shows its name; three filtered fields would show "Multiple
            ' Filters (3)".
            Label_translationsummary.Text = $"Filtered by{vbCrLf}{LTemp.First.FieldName}"
        Else

            Label_translationsummary.Text = $"Multiple Filters ({LTemp.Count})"
        End If

    End Sub
    ''' <summary>
    ''' Detaches this form's controls from the DXstatus objects that update them, after clearing the
    ''' three add-source drop-down menus.
    ''' </summary>
    Public Sub DXClose() Implements _VS_ConfigForm_Interface.DXClose

        MENU_SourceView_ADDNEWSOURCE.DropDownItems.Clear()
        MENU_SourceView_ADDEXISTINGSOURCE.DropDownItems.Clear()
        MENU_SourceView_ADDEXISTINGTARGET.DropDownItems.Clear()

        If MyBL IsNot Nothing Then
            Me.MyBL.DXstatus.RemoveControl(Me)
            If MyBL.Translation IsNot Nothing Then MyBL.Translation.DXstatus.RemoveControl(ButtonTranslate)
            If MyBL.TargetTable IsNot Nothing Then

                MyBL.TargetTable.DXstatus.RemoveControl(ButtonTargetTable)
                MyBL.TargetTable.DXstatus.RemoveControl(TextBoxTargetTable)
            End If

            MyBL.DXstatus.RemoveControl(StatusStrip1)
        End If

        ' Only list items whose Tag holds a table are unregistered from that table's status.
        For Each item As ListViewItem In ListViewSourceTables.Items
            Dim SourceTable As _BL_GENERICITem_BaseClass = item.Tag
            If SourceTable IsNot Nothing Then SourceTable.DXstatus.RemoveControl(item)
        Next

        Me.MyBL.DXstatus.RemoveControl(Me)

    End Sub

    Private Sub VS_Migration_Closed(sender As Object, e As EventArgs) Handles Me.Closed


    End Sub

    Private Sub ListViewSourceTables_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)

        Using Pen1 As New Pen(Color.Black)
            e.Graphics.DrawLine(Pen1, 0, 0, e.Item.Bounds.Right + 20, e.Item.Bounds.Bottom + 20)

        End Using

    End Sub
    Private Sub MENU_MigrationProperties_Click(sender As Object, e As System.EventArgs)

        VPropertyGrid.EditMe(MyBL.Translation)


    End Sub
    ''' <summary>
    ''' With no target table the tooltip is left as it was.
    ''' </summary>
    Private Sub ButtonTargetTable_MouseHover(sender As Object, e As EventArgs) Handles ButtonTargetTable.MouseHover
        If MyBL.TargetTable Is Nothing Then Exit Sub
        ToolTipStatus.SetToolTip(ButtonTargetTable, MyBL.TargetTable.DXstatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusWithShortMessage))
    End Sub
    Private Sub ButtonTranslate_MouseHover(sender As Object, e As EventArgs) Handles ButtonTranslate.MouseHover
        ToolTipStatus.SetToolTip(ButtonTranslate, MyBL.Translation.DXstatus.GetStatusMessageString(C_DXSTATUS_BaseClass.EnumMessageDetail.StatusWithShortMessage))
    End Sub

    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyBL)

    End Sub

    ''' <summary>
    ''' Shared by six join menu items. Each item's Tag must hold a BLF_JOIN.EnumJoinLogic value,
    ''' which becomes the translation's join type; a new join item needs its Tag set the same way.
    ''' </summary>
    Private Sub LeftJoinToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles LeftJoinToolStripMenuItem.Click, InnerJoinToolStripMenuItem.Click, CompareToolStripMenuItem.Click, AppendToolStripMenuItem.Click, OuterJoinToolStripMenuItem.Click, CrossJoinToolStripMenuItem.Click
        MyBL.Translation.JoinType = CType(CType(sender, ToolStripMenuItem).Tag, BLF_JOIN.EnumJoinLogic)
    End Sub

    Private Sub ListViewSourceTables_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ListViewSourceTables.MouseMove
        ' While an item is held, it follows the cursor offset by HeldDownPoint, so the grab point
        ' stays under the pointer. Grabbing at (10,5) and moving to (200,80) places the item at
        ' (190,75).
        If HeldDownItem IsNot Nothing Then

            ItemReordered = True
            HeldDownItem.Position = New Point(e.Location.X - HeldDownPoint.X, e.Location.Y - HeldDownPoint.Y)
        End If
    End Sub

    Private Sub ListViewSourceTables_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ListViewSourceTables.MouseUp
        ' Only a press that actually moved an item reorders the tables; a plain click just clears
        ' the drag state below.
        If ItemReordered Then

            ListViewSourceTables.AutoArrange = True
            ' The drop target is the item nearest to the left of the dragged item's new position;
            ' the dragged table goes right after it, or, at the start of a later row, after the
            ' last item of the row above; first only in the first row.
            Dim NearestItem As ListViewItem = ListViewSourceTables.Items(HeldDownItem.Index).FindNearestItem(SearchDirectionHint.Left)
            ' With no item to the left, the search goes one row up and then walks right to that
            ' row's last item, stopping before reaching the dragged item itself.
            If NearestItem Is Nothing Then
                NearestItem = HeldDownItem.FindNearestItem(SearchDirectionHint.Up)
                Do While NearestItem IsNot Nothing AndAlso NearestItem.FindNearestItem(SearchDirectionHint.Right) IsNot Nothing AndAlso NearestItem.FindNearestItem(SearchDirectionHint.Right) IsNot HeldDownItem
                    NearestItem = NearestItem.FindNearestItem(SearchDirectionHint.Right)
                Loop
            End If
            ' The table is removed before the insert index is read, so the index is taken from the
            ' list without it. Dragging A after C in A,B,C leaves B,C, where C has index 1, so A
            ' goes in at 2 and gives B,C,A.
            MyBL.SourceTables.Remove(HeldDownItem.Tag)
            If NearestItem Is Nothing Then
                MyBL.SourceTables.Insert(0, HeldDownItem.Tag)
            Else
                MyBL.SourceTables.Insert(MyBL.SourceTables.IndexOf(NearestItem.Tag) + 1, HeldDownItem.Tag)
            End If
            ListViewSourceTables.AutoArrange = True


        End If

        ' Drag state is cleared whether or not a reorder happened.
        ItemReordered = False
        HeldDownItem = Nothing
    End Sub

    Public Sub CheckLock() Implements _VS_ConfigForm_Interface.CheckLock
        MiscUIUtilities.CheckLock(Me, MyBL, _locked)
    End Sub

    ''' <summary>
    ''' Copies the selected table into the same script, adds the copy as a new source table and list
    ''' item, and leaves SelectedSourceTable pointing at the copy.
    ''' </summary>
    Private Sub MENU_CLONE_Click(sender As Object, e As EventArgs) Handles MENU_CLONE.Click

        If SelectedSourceTable Is Nothing Then Return

        SelectedSourceTable = SelectedSourceTable.DXItemClone(SelectedSourceTable.MyScript, SelectedSourceTable.GetType)
        MyBL.AddSourceTable(SelectedSourceTable, Nothing)
        SelectedSourceTable.DXstatus.UpdateControl(ListViewSourceTables.Items.Add(New ListViewItem With {.Text = SelectedSourceTable.ObjectName, .Tag = SelectedSourceTable}))
        BuildDropDowns()

    End Sub
    ''' <summary>
    ''' F2 starts a rename for the focused control: the target text box or button renames the
    ''' target, the list renames a source table, and anything else is ignored. The handlers receive
    ''' Nothing for sender and e.
    ''' </summary>
    Private Sub VS_Migration_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles ListViewSourceTables.PreviewKeyDown, ButtonTargetTable.PreviewKeyDown, Me.PreviewKeyDown
        If e.KeyCode <> Keys.F2 Then Exit Sub
        Select Case Me.ActiveControl.Name
            Case TextBoxTargetTable.Name, ButtonTargetTable.Name
                MENU_TARGET_RENAME_Click(Nothing, Nothing)
            Case ListViewSourceTables.Name
                RENAMESourceTableItem_Click(Nothing, Nothing)
            Case Else
        End Select

    End Sub
    Private Sub ListViewSourceTables_Paint(sender As Object, e As PaintEventArgs) Handles ListViewSourceTables.Paint
        e.Graphics.DrawLine(Pens.Blue, New Point(e.ClipRectangle.X, e.ClipRectangle.Y), New Point(e.ClipRectangle.X + 50, e.ClipRectangle.X + 50))
    End Sub
    Private Sub DisplayCurrentJoinsToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles DisplayCurrentJoinsToolStripMenuItem.Click
        VS_FieldTranslation.ShowJoins(MyBL.Translation)
    End Sub

    ''' <summary>
    ''' Editing the target table can change its name and key fields, so the drop-downs and key
    ''' labels are rebuilt afterwards.
    ''' </summary>
    Private Sub ButtonTargetTable_Click(sender As Object, e As EventArgs) Handles ButtonTargetTable.Click
        VT_Edit_Table.ShowMe(MyBL.TargetTable, False)
        BuildDropDowns()
        ShowExtraInfo()
    End Sub

    Private Sub CrossJoinToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CrossJoinToolStripMenuItem.Click

    End Sub

    Private Sub Label_Documentation_Click(sender As Object, e As EventArgs)
        MyBL.Documentation = NiceTextEditorForm.ShowMe(MyBL.Documentation, "Documentation", False, New DXLanguageRawText, MyBL)
        ' Blank or whitespace-only documentation is stored as Nothing.
        If String.IsNullOrWhiteSpace(MyBL.Documentation) Then MyBL.Documentation = Nothing
        ShowExtraInfo()

    End Sub

    ''' <summary>
    ''' The menu item's Tag holds either an existing table to reuse or a Type to create. A new table
    ''' is registered in the script registry and its add wizard is awaited before it is added.
    ''' </summary>
    Public Async Sub Context_Add_Source(sender As Object, e As System.EventArgs)

        Dim dumtable As _BLT_Table_BaseClass
        If Not TypeOf CType(sender, ToolStripMenuItem).Tag Is Type Then
            dumtable = CType(CType(sender, ToolStripMenuItem).Tag, _BLT_Table_BaseClass)
        Else
            dumtable = BL_Project.NewDXItem(CType(CType(sender, ToolStripMenuItem).Tag, Type))
            MyBL.MyScript.AddToRegistry(dumtable, BL_Project.EnumScenario.NewObject)
            Await dumtable.AddNewWizard(Nothing)

        End If
        If MyBL.SourceTables.Contains(dumtable) Then
            MessageBox.Show("The same Source Table may not be added twice. (Cloning the table is recommended))")
            ' Skips the add, acting as an early return.
            GoTo ExitSub

        End If
        MyBL.AddSourceTable(dumtable, Nothing)
        dumtable.DXstatus.UpdateControl(Me.ListViewSourceTables.Items.Add(New ListViewItem With {.Text = dumtable.ObjectName, .Tag = dumtable}))
ExitSub:

    End Sub

    Private Async Sub DELETESourceTable_Click(sender As Object, e As System.EventArgs) Handles MENU_SourceTable_DELETE.Click

        If SelectedSourceTable IsNot Nothing Then
            ' A set SelectedSourceTable is taken to mean the list has a selected item.
            Dim LI As ListViewItem = ListViewSourceTables.SelectedItems(0)
            ' The list item is unregistered and removed only when RemoveSourceTable reports
            ' success.
            If Await MyBL.RemoveSourceTable(SelectedSourceTable, Nothing) Then

                SelectedSourceTable.DXstatus.RemoveControl(LI)

                ListViewSourceTables.Items.Remove(LI)
                ListViewSourceTables.AutoArrange = True
                BuildDropDowns()
                SelectedItem()
            End If


        End If

    End Sub

    Private Async Sub ListViewSourceTables_AfterLabelEdit(sender As Object, e As LabelEditEventArgs) Handles ListViewSourceTables.AfterLabelEdit
        Dim dumtable As _BLT_Table_BaseClass = SelectedSourceTable

        ' e.Label is Nothing when the edit ends without a change; a rejected rename cancels the
        ' edit, so the old label stays.
        If e.Label IsNot Nothing And dumtable IsNot Nothing Then

            If Not Await SelectedSourceTable.Rename(e.Label) Then
                MessageBox.Show("Objectname already exists or has invalid characters")
                e.CancelEdit = True
            Else
                ' On success the item's Name is set to the table's new object name.
                ListViewSourceTables.Items(e.Item).Name = SelectedSourceTable.ObjectName
            End If
            ' Label editing is switched off after each edit, so it must be switched on again
            ' before the next rename.
            ListViewSourceTables.LabelEdit = False
            BuildDropDowns()
        End If
    End Sub

    Private Async Sub MENU_SOURCETABLE_IMPORT_Click(sender As Object, e As EventArgs) Handles MENU_SOURCETABLE_IMPORT.Click
        ' Import runs only for a selected table that is not a target.
        If Not SelectedSourceTable Is Nothing AndAlso Not SelectedSourceTable.IsTarget Then
            ' ConfigureAwait(False) lets the continuation run off the UI thread; no UI work
            ' follows it here.
            Dim newid As Guid = Await CentralObjectDispatch.SyncUserExecuteDXTable(SelectedSourceTable, _BLT_Table_BaseClass.EnumImportMode.ImportAll).ConfigureAwait(False)
        End If

    End Sub

    Private Async Sub MENU_SourceTable_VIEW_Click(sender As Object, e As EventArgs) Handles MENU_SourceTable_VIEW.Click

        If SelectedSourceTable IsNot Nothing Then


            Await VD_TABLEDATA_DISPLAY.DisplayDataTable(SelectedSourceTable, "Source Table: " & SelectedSourceTable.ObjectName)
        End If

    End Sub


    Private Async Sub MENU_TRANSLATIONS_EDIT_Click(sender As Object, e As EventArgs) Handles MENU_TRANSLATIONS_EDIT.Click

        ' Translations are refreshed before the editor opens, and the filter summary is rebuilt
        ' afterwards.
        Await MyBL.Translation.UpdateTranslations(Nothing)
        VS_FieldTranslation.ShowMe(MyBL.Translation)
        ShowExtraInfo()
    End Sub
End Class
