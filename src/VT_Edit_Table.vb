' A modal dialog that edits a table object's properties, its field list, and its table-level
' filter and sort. ShowMe either locks the table for editing, serializing it before and after the
' dialog to detect changes and stamp ConfigLastChanged, or opens it read-only. The Load handler
' binds the field grid through BS to the table's Fields list and binds the filter and sort text
' boxes to the table's Filter and ExportSort properties. Grid events check names and types and
' colour rows by include state, while menu handlers reorder, bulk-include, check, refetch or reset
' fields. MyDXTable must be set before the form loads, because Load and almost every handler read
' it.
Imports System.ComponentModel

Public Class VT_Edit_Table
    ''' <summary>
    ''' The table being edited. ShowMe assigns it before ShowDialog, so it is in place when the Load
    ''' handler runs.
    ''' </summary>
    Dim MyDXTable As _BLT_Table_BaseClass

    ''' <summary>
    ''' The two bindings are kept as fields so that WriteValue can push the text box contents into
    ''' the table on demand, before closing and before any action that reads or refetches the table.
    ''' </summary>
    Dim B_Filter As Binding
    Dim B_Sort As Binding
    ''' <summary>
    ''' Each flag makes its script-consistency warning appear at most once per dialog session.
    ''' </summary>
    Dim ScriptIncludeWarning As Boolean = False
    Dim ScriptFieldNameChangeWarning As Boolean = False

    ''' <summary>
    ''' The edit path needs DisplayOnly False, LockManagement.Editable True and a lock granted for
    ''' the current task. Any other combination of the first two opens the read-only path. A refused
    ''' lock returns without showing the form.
    ''' </summary>
    Public Shared Sub ShowMe(DXTable As _BLT_Table_BaseClass, DisplayOnly As Boolean)
        ' DataHash stays Nothing unless the edit path gets as far as serializing. The check in
        ' Finally then skips the timestamp, for example when the first serialization throws.
        Dim DataHash As String = Nothing

        Using VT_Edit_Table As New VT_Edit_Table
            ' The form is built before this check, so the Using block still disposes it on this
            ' early exit.
            If DXTable Is Nothing Then Exit Sub

            VT_Edit_Table.Text = "DXTable " & DXTable.ObjectName

            Dim lock As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser = Nothing

           ' And does not short-circuit, so Editable is evaluated even when DisplayOnly is True.
           If Not (DisplayOnly) And LockManagement.Editable(DXTable) Then 'and is not in display mode
                Dim LOCKED As Boolean = LockManagement.LockObject(DXTable, lock, TaskContext.GetCurrentTaskId)

                ' This check comes before the Try whose Finally disposes the lock, so that Finally
                ' only runs once a lock is held.
                If Not LOCKED Then Exit Sub

                Try
                    Try

                        ' The JSON snapshot is taken before PrepareForMaintenance and editing. The
                        ' Finally block compares it with a fresh serialization, and any
                        ' difference, such as a changed filter, stamps the current UTC time.
                        DataHash = DXJSON.MSerialize(DXTable)

                        VT_Edit_Table.PropertyGridDX.SelectedObject = DXTable
                        VT_Edit_Table.MyDXTable = DXTable
                        ' PrepareForMaintenance is called only on the edit path, and only after
                        ' the snapshot.
                        DXTable.PrepareForMaintenance()
                        VT_Edit_Table.ShowDialog()

                    Catch ex As Exception
                        MessageBox.Show("Errors in Table Details")
                    End Try

                Finally

                    ' The lock is released even if the dialog throws. The comparison below runs
                    ' after the release.
                    lock.Dispose()
                    Dim currentdatahash As String = DXJSON.MSerialize(DXTable)

                    If DataHash IsNot Nothing AndAlso DataHash <> currentdatahash Then
                        ' The timestamp is set after both serializations, so it never affects the
                        ' comparison itself.
                        DXTable.ConfigLastChanged = Now.ToUniversalTime
                    End If

                End Try

            Else
                Try


                    ' The read-only path takes no lock and does no change detection. It only
                    ' disables the property grid and makes the grid and both text boxes read-only.
                    VT_Edit_Table.PropertyGridDX.Enabled = False
                    VT_Edit_Table.DataGridViewFields.ReadOnly = True

                    VT_Edit_Table.TextBoxTableFilter.ReadOnly = True
                    VT_Edit_Table.TextBoxTableSort.ReadOnly = True


                    VT_Edit_Table.Text &= " (Display Only)"
                    VT_Edit_Table.PropertyGridDX.SelectedObject = DXTable
                    VT_Edit_Table.MyDXTable = DXTable

                    VT_Edit_Table.ShowDialog()

                Catch ex As Exception
                    MessageBox.Show("Errors in Table Details")
                End Try

            End If

        End Using
    End Sub

    Private Sub V_Me_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Columns come from the designer, not from auto-generation. Handlers look them up by the
        ' names FieldName, FieldType, JoinName, Filter and Included.
        Me.DataGridViewFields.AutoGenerateColumns = False
        Me.DataGridViewFields.AllowUserToAddRows = True
        Me.DataGridViewFields.AllowUserToDeleteRows = True

        DoubleBuffer(DataGridViewFields)

        DataGridViewFields.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells


        ' These strings must match the literals compared in CellValidating and in the Closing
        ' handler ("Upload Status", "Array", "ExpandedArray").
        FieldType.Items.Clear()
        FieldType.Items.Add("Text")
        FieldType.Items.Add("Number")
        FieldType.Items.Add("Currency")
        FieldType.Items.Add("Date")
        FieldType.Items.Add("TrueFalse")
        FieldType.Items.Add("Binary")
        FieldType.Items.Add("Array")
        FieldType.Items.Add("ExpandedArray")
        FieldType.Items.Add("Upload Status")

        ' BS wraps MyDXTable.Fields directly, so grid edits and the Remove/Insert calls in MoveUp
        ' and MoveDown change the table's own list.
        Me.BS.DataSource = Me.MyDXTable.Fields


        ' Mono binds the columns to the fields only when the grid's DataSource is set, and the
        ' designer set it while BS was still empty.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then DataGridViewFields.DataSource = Nothing
        DataGridViewFields.DataSource = BS

        ' Text box changes reach the table's Filter and ExportSort properties through these
        ' bindings. The handlers also force them with WriteValue.
        B_Filter = New Binding("Text", MyDXTable, "Filter")
        TextBoxTableFilter.DataBindings.Add(B_Filter)

        B_Sort = New Binding("Text", MyDXTable, "ExportSort")
        Me.TextBoxTableSort.DataBindings.Add(B_Sort)

        ' The status strip is attached to the table's status here and detached again in the Closed
        ' handler.
        MyDXTable.DXstatus.UpdateControl(StatusStrip1)

        BLF_Field.AddMenu(MENU_SourceFilters, AddressOf CONTEXTMENU_FILTEREXPRESSION_CLICK)

        ' The blank first entry lets a field have no join. The remaining entries come from
        ' BLF_JOIN for this table, and CellValidating can append more at run time.
        JoinName.Items.Add("")
        Me.JoinName.Items.AddRange(BLF_JOIN.ListPossibleJoins(MyDXTable).ToArray)

        DataGridViewFields.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithAutoHeaderText

        ' Target tables lose the per-field Filter column and the Filter tab, and source tables
        ' lose the Sort tab. Tabs are looked up by their key names.
        If MyDXTable.IsTarget Then
            DataGridViewFields.Columns("Filter").Visible = False
            TabControlMain.TabPages.Remove(TabControlMain.TabPages("TabPage_Filter"))
        Else
            TabControlMain.TabPages.Remove(TabControlMain.TabPages("TabPage_Sort"))
        End If

        ' Double-clicks land on the property grid's child controls, not on the grid itself, so the
        ' handler is attached to each child as well.
        For Each ctrl As Control In PropertyGridDX.Controls
            AddHandler ctrl.MouseDoubleClick, AddressOf PropertyGridDX_MouseDoubleClick
        Next

        Me.DataGridViewFields.ContextMenuStrip = Me.ContextMenuStrip1

        ' NZ turns Nothing into "", and a trimmed string compares greater than "" only when it is
        ' non-empty. A filter of "  " therefore shows plain "Filter", while "A=1" shows "Filter
        ' (Exists)".
        Me.TabPage_Filter.Text = IIf(DXC.NZ(MyDXTable.Filter, "").Trim > "", "Filter (Exists)", "Filter").ToString
        Me.TabPage_Sort.Text = IIf(DXC.NZ(MyDXTable.ExportSort, "").Trim > "", "Sort (Exists)", "Sort").ToString

        ' Columns are first sized to their content, then left free for the user to resize.
        Me.DataGridViewFields.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCellsExceptHeader
        Me.DataGridViewFields.AutoResizeColumns()
        Me.DataGridViewFields.AllowUserToResizeColumns = True

        ' Sets the Get Script menu item for the initial derivation type. The property-changed
        ' handler re-runs this after each property edit.
        UpdateMenuOptions()

        CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)
    End Sub

    Private Sub CONTEXTMENU_FILTEREXPRESSION_CLICK(sender As Object, e As EventArgs)
        Dim menu As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)

        'getting the sender

        If menu Is Nothing Then Exit Sub

        Dim SenderMenuItem As String = menu.Tag

    End Sub

    Private Sub BS_AddingNew(sender As Object, e As AddingNewEventArgs) Handles BS.AddingNew

    End Sub

    Private Sub DataGridViewFields_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles DataGridViewFields.UserAddedRow
        ' Mono's grid leaves the field it adds for its new row pending, and cancels it (and fails)
        ' when the user moves on; kept at once, it stays, and an empty one is dropped on closing.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then BS.EndEdit()
    End Sub

    ''' <summary>
    ''' Handling the event suppresses the grid's default error dialog for failed conversions or
    ''' commits.
    ''' </summary>
    Private Sub DataGridViewConstants_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridViewFields.DataError
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Closing is refused while more than one field has type "Upload Status". Otherwise pending
    ''' filter and sort text is written into the table. On any exception the user chooses whether to
    ''' close anyway.
    ''' </summary>
    Private Sub V_EditBLFields_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            ' Mono's grid adds its empty new row to the fields whenever that row becomes current, and never takes it back.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then MyDXTable.Fields.RemoveAll(Function(x) x.FieldName = "")

            ' The query is lazy and is evaluated by Count. For example, two "Upload Status" fields
            ' show the message and keep the dialog open.
            Dim UploadStatusFields = From F In MyDXTable.Fields Where F.FieldType = "Upload Status"

            If UploadStatusFields.Count > 1 Then
                MessageBox.Show("Cannot add more than one Upload Status fields")
                e.Cancel = True
                Exit Sub
            End If

            'set up filter and sort in fields
            Me.TabPage2.Select()

            ' These writes make the table hold the final text before ShowMe serializes it again
            ' for change detection.
            B_Filter.WriteValue()
            B_Sort.WriteValue()

        Catch ex As Exception
            If MessageBox.Show("Unable to update Fields. Would you like to close anyway?", "Updating Fields", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If
            Exit Sub
        End Try
    End Sub

    Private Sub UpdateMenuOptions()
        ' Get Script is visible only while the field list is derived from a script.
        GetScriptToolStripMenuItem.Visible = MyDXTable.FieldListDerivation = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromScript

    End Sub

    Private Sub PropertyGridDX_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PropertyGridDX.PropertyValueChanged
        UpdateMenuOptions()
    End Sub

    Private Sub DataGridViewFields_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) Handles DataGridViewFields.RowPrePaint
        If e.RowIndex < 0 Then Exit Sub
        ' Rows are recoloured on every paint, so colours follow the current Include and Included
        ' values.
        RePaintRow(e.RowIndex)
    End Sub

    ''' <summary>
    ''' Colours rows by include state. On target tables Include True is black and False is gray. On
    ''' source tables Include and Included are joined into one key: for example Include True with
    ''' Included False gives "TrueFalse", which is blue, and "FalseTrue" is YellowGreen. Indexes
    ''' outside Fields, including the grid's new row at index Fields.Count, are ignored.
    ''' </summary>
    Public Sub RePaintRow(RowIndex As Integer)
        If RowIndex < 0 Or RowIndex >= MyDXTable.Fields.Count Then Exit Sub

        If MyDXTable.IsTarget Then
            Select Case MyDXTable.Fields.Item(RowIndex).Include
                Case True
                    DataGridViewFields.Rows.Item(RowIndex).DefaultCellStyle.ForeColor = Color.Black
                Case False
                    DataGridViewFields.Rows.Item(RowIndex).DefaultCellStyle.ForeColor = Color.Gray
            End Select

        Else
            Select Case MyDXTable.Fields.Item(RowIndex).Include.ToString & MyDXTable.Fields.Item(RowIndex).Included.ToString
                Case "TrueTrue"
                    DataGridViewFields.Rows.Item(RowIndex).DefaultCellStyle.ForeColor = Color.Black
                Case "TrueFalse"
                    DataGridViewFields.Rows.Item(RowIndex).DefaultCellStyle.ForeColor = Color.Blue
                Case "FalseFalse"
                    DataGridViewFields.Rows.Item(RowIndex).DefaultCellStyle.ForeColor = Color.Gray
                Case "FalseTrue"
                    DataGridViewFields.Rows.Item(RowIndex).DefaultCellStyle.ForeColor = Color.YellowGreen
            End Select
        End If

    End Sub

    Private Sub DataGridViewFields_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewFields.CellContentClick
        If e.ColumnIndex < 0 Then Exit Sub

        ' A checkbox cell keeps its new value in the editor until the cell is left. CommitEdit
        ' pushes it to the bound field at once, so RePaintRow reads the new Include value.
        If TypeOf DataGridViewFields.Columns.Item(e.ColumnIndex) Is DataGridViewCheckBoxColumn AndAlso Not e.RowIndex < 0 Then
            DataGridViewFields.CommitEdit(DataGridViewDataErrorContexts.CurrentCellChange)
            RePaintRow(e.RowIndex)
        End If

        ' Each clicked column is switched to AllCells sizing and resized to fit its content,
        ' whatever kind of column it is.
        DataGridViewFields.Columns.Item(e.ColumnIndex).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        DataGridViewFields.Columns.Item(e.ColumnIndex).Resizable = DataGridViewTriState.True
        DataGridViewFields.AutoResizeColumn(e.ColumnIndex)

    End Sub

    Private Sub DataGridViewFields_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DataGridViewFields.EditingControlShowing
        ' The JoinName editor becomes a typeable combo with autocomplete, so names outside the
        ' list can be entered; CellValidating adds them. The Filter editor gets the source-filter
        ' context menu.
        Select Case DataGridViewFields.Columns(DataGridViewFields.CurrentCell.ColumnIndex).Name
            Case "JoinName"
                Dim combo As ComboBox = CType(e.Control, ComboBox)
                combo.DropDownStyle = ComboBoxStyle.DropDown
                combo.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                combo.AutoCompleteSource = AutoCompleteSource.ListItems

            Case "Filter"

                e.Control.ContextMenuStrip = MENU_SourceFilters

        End Select
    End Sub

    Private Sub DataGridViewFields_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridViewFields.CellValidating
        If DataGridViewFields.CurrentCell.ColumnIndex < 0 Then Exit Sub

        ' The column is taken from CurrentCell rather than e.ColumnIndex. Each case cancels by
        ' setting e.Cancel, which keeps the user in the cell.
        Select Case DataGridViewFields.Columns(DataGridViewFields.CurrentCell.ColumnIndex).Name
            Case "Included"
                ' The warning is raised only when a field is unchecked on a script-derived table,
                ' and only once per session.
                If Not CBool(e.FormattedValue) And MyDXTable.FieldListDerivation = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromScript And Not ScriptIncludeWarning Then
                    MyDXTable.DXstatus.Add(C_Message.Level.xWarning, "Excluding a field will make the Field list inconsistent with the Script", C_Message.InteractionLevel.TechnicalForceInteraction)
                    ScriptIncludeWarning = True
                End If
            Case "FieldName"

                'prevent blank fields
                If e.FormattedValue Is Nothing Then
                    e.Cancel = True
                    Exit Sub
                End If

                Dim newvalue As String = e.FormattedValue.ToString
                Dim oldvalue As String = Convert.ToString(DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).Value)
                ' An unchanged name returns before the duplicate check, because that check would
                ' otherwise find the field itself.
                If oldvalue = newvalue Then Exit Sub 'no changes

                'prevent duplicate names
                If MyDXTable.Fields.Any(Function(x) x.FieldName = e.FormattedValue.ToString.Trim) Then
                    MessageBox.Show("Unable to add as another field exists with the same name")
                    e.Cancel = True
                    Exit Sub
                End If


                If MyDXTable.FieldListDerivation = _BLT_Table_BaseClass.EnumFieldCatalogDerivationType.FromScript And Not ScriptFieldNameChangeWarning Then
                    MyDXTable.DXstatus.Add(C_Message.Level.xWarning, "Changing the name of the field may make field catalog inconsistent with the script. Change the Script and derive the field name with the Get Field option", C_Message.InteractionLevel.TechnicalForceInteraction)
                    ScriptFieldNameChangeWarning = True
                End If

                ' References are updated while the cell is still being validated, before the new
                ' name is committed to the field.
                UpdateTargetFieldReferences(oldvalue, newvalue)

            Case "FieldType"

                If e.FormattedValue Is Nothing Then
                    e.Cancel = True
                    Exit Sub
                End If

                'SST types can only be used in Target tables
                If Not MyDXTable.IsTarget And e.FormattedValue.ToString = "Upload Status" Then
                    MessageBox.Show($"Field Type {e.FormattedValue} can only be used within Target Tables")
                    e.Cancel = True
                    Exit Sub
                End If

                'Array Types can only be used in source tables
                If MyDXTable.IsTarget And (e.FormattedValue.ToString = "Array" Or e.FormattedValue.ToString = "ExpandedArray") Then
                    MessageBox.Show($"Field Type {e.FormattedValue} can only be used within Source Tables")
                    e.Cancel = True
                    Exit Sub
                End If
            Case "JoinName"
                If e Is Nothing Then Exit Sub

                ' A combo cell only accepts values in its column's Items. A new non-empty name is
                ' therefore added to the column list first and then written to the cell.
                If JoinName.Items.Contains(e.FormattedValue) Then
                Else
                    If e.FormattedValue.ToString > "" Then
                        JoinName.Items.Add(e.FormattedValue)
                        DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).Value = e.FormattedValue
                    End If


                End If


            Case "Filter"
                Try
                    Dim filter As String = e.FormattedValue.ToString
                    ' The filter is checked against the value of the cell at index 4 and the
                    ' table. A Nothing result means no error and gives a white cell; any message
                    ' turns the cell pink and becomes its tooltip. An exception, such as a null
                    ' cell value, is shown the same way.
                    Dim filterErrorStatus As String = BLF_Field.FormatFilter(filter, DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(4).Value.ToString, MyDXTable)
                    DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).Value = filter
                    DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).ToolTipText = filterErrorStatus
                    If filterErrorStatus Is Nothing Then
                        DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).Style.BackColor = System.Drawing.Color.White
                    Else
                        DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).Style.BackColor = System.Drawing.Color.Pink
                    End If

                Catch ex As Exception
                    DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).ToolTipText = "Invalid filter: " & ex.Message
                    DataGridViewFields.Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex).Style.BackColor = System.Drawing.Color.Pink

                End Try
        End Select

    End Sub
    ''' <summary>
    ''' A rename with no old name, such as naming a new field, skips the reference update. Answering
    ''' Yes calls UpdateOrCheckReferences with True and logs a notice. Answering No calls it with
    ''' False, the same form the Where Used action uses.
    ''' </summary>
    Public Sub UpdateTargetFieldReferences(oldfieldname As String, newfieldname As String)
        If MyDXTable Is Nothing Then Exit Sub
        If oldfieldname Is Nothing OrElse oldfieldname.Trim = "" Then Exit Sub
        If MessageBox.Show("Would you like DX to update all the references? (You may find all the references in the log and update them manually if you choose ""No"")", "Update all references?", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            MyDXTable.UpdateOrCheckReferences(MyDXTable.ObjectName, oldfieldname, newfieldname, True)
            MyDXTable.DXstatus.Add(C_Message.Level.xInformation, "References have all been updated", C_Message.InteractionLevel.TechnicalSilent)
        Else
            MyDXTable.UpdateOrCheckReferences(MyDXTable.ObjectName, oldfieldname, newfieldname, False)
        End If
    End Sub

    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MyDXTable)
    End Sub

    Private Sub DataGridViewFields_MouseClick(sender As Object, e As MouseEventArgs) Handles DataGridViewFields.MouseClick
        ' Only right-clicks on a data row in the column at index 7 act. They make that cell
        ' current and open the source-filter menu at the pointer.
        Dim hti As DataGridView.HitTestInfo = DataGridViewFields.HitTest(e.X, e.Y)

        If hti.RowIndex < 0 Then Exit Sub

        If e.Button = MouseButtons.Right Then
            Select Case hti.ColumnIndex
                Case 7
                    DataGridViewFields.CurrentCell = DataGridViewFields.Rows.Item(hti.RowIndex).Cells(hti.ColumnIndex)
                    DirectCast(Me.MENU_SourceFilters, ToolStripDropDown).Show(DataGridViewFields, New Point(e.X, e.Y))


            End Select
        End If
    End Sub

    Private Sub DataGridViewFields_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridViewFields.KeyDown
        ' Shift+Insert or Ctrl+V pastes clipboard content into the grid. Ctrl+F opens a find, and
        ' the key is marked handled so the grid does not process it as well.
        If (e.Shift = True And e.KeyCode = Keys.Insert) Or (e.Control = True And e.KeyCode = Keys.V) Then
            PasteToDataGridFromClipboard(DataGridViewFields)
        End If

        If e.KeyCode = Keys.F And e.Control = True Then
            FindValueinDVG(DataGridViewFields, True)
            e.Handled = True
        End If

    End Sub

    Private Sub DataGridViewFields_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DataGridViewFields.RowValidating

    End Sub

    Private Sub PropertyGridDX_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PropertyGridDX.MouseDoubleClick
        ' Double-clicking a property whose value is a connection opens that connection in its own
        ' property editor.
        If TypeOf PropertyGridDX.SelectedGridItem.Value Is _BLC_Connection_BaseClass Then
            VPropertyGrid.EditMe(PropertyGridDX.SelectedGridItem.Value)
        End If
    End Sub

    Private Sub VT_Edit_Table_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        MyDXTable.DXstatus.RemoveControl(StatusStrip1)
    End Sub

    Private Sub MoveUp_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_MoveUp.Click
        ' The guard rejects the first row and an empty list (position -1). For example, the item
        ' at position 3 is removed, reinserted at 2, and made current again so it stays selected.
        If BS.Position > 0 Then
            Dim current = BS.Current
            Dim newposition As Integer = BS.Position - 1
            BS.Remove(current)
            BS.Insert(newposition, current)
            BS.Position = newposition
        End If
    End Sub

    Private Sub MoveDown_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_MoveDown.Click
        ' Removing the item first shifts later items left, so inserting at position+1 places it
        ' after its former successor. For example, with a count of 5, position 3 moves to 4, while
        ' position 4 is skipped.
        If BS.Position < BS.Count - 1 Then
            Dim current = BS.Current
            Dim newposition As Integer = BS.Position + 1
            BS.Remove(current)
            BS.Insert(newposition, current)
            BS.Position = newposition
        End If
    End Sub


    Private Sub IncludeAllFieldsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IncludeAllFieldsToolStripMenuItem.Click
        ' The fields are changed directly, bypassing BS notifications, so ResetBindings is needed
        ' to redraw the grid. False means the schema is unchanged.
        For Each f In MyDXTable.Fields
            f.Include = True
        Next
        BS.ResetBindings(False) 'displays changes
    End Sub

    Private Sub IncludeNoFieldsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IncludeNoFieldsToolStripMenuItem.Click
        For Each f In MyDXTable.Fields
            f.Include = False
        Next
        BS.ResetBindings(False) 'displays changes
    End Sub

    Private Sub DataGridViewFields_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewFields.CellValueChanged

    End Sub

    Private Sub WhereUsedForFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WhereUsedForFieldToolStripMenuItem.Click
        ' Exactly one whole row must be selected. The name comes from the cell at index 1 and is
        ' passed as both old and new name with False.
        Dim rows As DataGridViewSelectedRowCollection = Me.DataGridViewFields.SelectedRows

        If rows.Count <> 1 Then
            MyDXTable.DXstatus.Add(C_Message.Level.xError, "Select one row for this action", C_Message.InteractionLevel.TechnicalForceInteraction)
            Exit Sub
        End If

        Dim lookfor As String = rows.Item(0).Cells.Item(1).Value.ToString

        MyDXTable.UpdateOrCheckReferences(MyDXTable.ObjectName, lookfor, lookfor, False)

    End Sub


    Private Async Sub ViewDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ViewDataToolStripMenuItem.Click
        ' Pending filter and sort text is written first, so the data view uses what is currently
        ' typed.
        Me.B_Filter.WriteValue()
        Me.B_Sort.WriteValue()
        Await VD_TABLEDATA_DISPLAY.DisplayDataTable(Me.MyDXTable, "View Data in table " & Me.MyDXTable.ObjectName)
    End Sub

    Private Async Sub CheckToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckToolStripMenuItem.Click
        Me.B_Filter.WriteValue()
        Me.B_Sort.WriteValue()

        Try
            ' A False result posts the table's most important message as a warning on the script
            ' worker's status. An exception is recorded there silently as an abort with its
            ' details.
            Dim res = Await MyDXTable.Check(True)
            If Not res Then DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, $"DX Table has the following mesage '{Me.MyDXTable.DXstatus.MyMostImportantMessage}' ", C_Message.InteractionLevel.TechnicalForceInteraction)

        Catch ex As Exception
            Dim mycancel As Exception = ex
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Canceled", mycancel.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
    End Sub

    Private Async Sub UpdateFieldsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateFieldsToolStripMenuItem.Click
        Try
            ' Pending filter and sort text is written before refetching. A GetFields failure is
            ' logged with its details, and the grid and property grid refresh either way. The
            ' outer Finally clears the wait cursor even if a refresh throws.
            Me.TabPage2.Select()

            Me.B_Filter.WriteValue()
            Me.B_Sort.WriteValue()
            Me.UseWaitCursor = True

            Try
                Dim res = Await Me.MyDXTable.GetFields(Nothing)
            Catch ex As Exception
                Dim myerr As Exception = ex
                Me.MyDXTable.DXstatus.Add(C_Message.Level.xError, "Unable to update fields", myerr.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Finally
            End Try

            Me.BS.ResetBindings(False)
            Me.PropertyGridDX.Refresh()
        Finally
            Me.UseWaitCursor = False

        End Try
    End Sub



    Private Async Sub ResetFieldsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetFieldsToolStripMenuItem.Click
        ' No is the default button. The fields are cleared before GetFields, so the list is
        ' rebuilt from scratch rather than merged.
        If MessageBox.Show("Are you sure you want to completely reset the fields of this table?", "Reset Fields", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then

            Me.TabPage2.Select()

            Me.B_Filter.WriteValue()
            Me.B_Sort.WriteValue()
            Me.UseWaitCursor = True

            ' After this clear the grid shows only what GetFields puts back; if it throws, the
            ' error is logged with its details.
            Me.MyDXTable.Fields.Clear()
            Try
                Dim res = Await Me.MyDXTable.GetFields(Nothing)
            Catch ex As Exception
                Dim myerr As Exception = ex
                Me.MyDXTable.DXstatus.Add(C_Message.Level.xError, "Unable to reset fields", myerr.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Finally
            End Try

            Me.BS.ResetBindings(False)
            Me.PropertyGridDX.Refresh()
            Me.UseWaitCursor = False
        End If
    End Sub

    Private Async Sub GetScriptToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles GetScriptToolStripMenuItem.Click
        ' The script is fetched after the fields are cleared, and the first ResetBindings shows
        ' the emptied grid before GetFields runs. A GetFields failure is logged silently, without
        ' the exception text.
        If MessageBox.Show("Are you sure you want to completely reset the Script and the Fields of this table?", "Reset Script and Fields", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then

            Me.TabPage2.Select()

            Me.B_Filter.WriteValue()
            Me.B_Sort.WriteValue()
            Me.UseWaitCursor = True

            Me.MyDXTable.Fields.Clear()
            Await Me.MyDXTable.GetScript()
            Me.BS.ResetBindings(False)


            Try
                Dim res = Await Me.MyDXTable.GetFields(Nothing)
            Catch ex As Exception
                Dim myerr As Exception = ex
                Me.MyDXTable.DXstatus.Add(C_Message.Level.xError, "Unable to get fields", C_Message.InteractionLevel.TechnicalSilent)
            Finally
            End Try

            Me.BS.ResetBindings(False)
            Me.PropertyGridDX.Refresh()
            Me.UseWaitCursor = False
        End If
    End Sub
End Class
