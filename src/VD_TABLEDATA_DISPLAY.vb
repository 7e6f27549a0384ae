Public Class VD_TABLEDATA_DISPLAY
    Private MYBL As _BLT_Table_BaseClass
    Private Property MainLabel As String
    Private Property TotalRowCount As Long?
    Private SearchValue As String
    Private BS As BindingSource
    Private Property Editable As Boolean = False
    Private PreviewFlag As Boolean
    Private SaveRunning As Boolean
    Private SaveDone As Boolean

    ''' <summary>
    ''' Binds the grid to BS, configures it for editable or read-only use, and then blocks in
    ''' ShowDialog. Every public entry point sets BS.DataSource to a DataTable before calling this,
    ''' and the cast at the header loop relies on that. Errors go to the script status, not to the
    ''' caller.
    ''' </summary>
    Private Shared Sub Init(TableDisplay As VD_TABLEDATA_DISPLAY, BS As BindingSource)
        Try
            TableDisplay.BS = BS

            ' Auto-sizing is switched off while binding. Columns are sized once on Load and
            ' afterwards only from the Show menu.
            TableDisplay.DataGridViewDXTable.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            TableDisplay.DataGridViewDXTable.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

            MiscUIUtilities.DoubleBuffer(TableDisplay.DataGridViewDXTable)

            'add rows has to be false because the not in the form
            TableDisplay.DataGridViewDXTable.AllowUserToAddRows = False
            TableDisplay.DataGridViewDXTable.AllowUserToDeleteRows = False
            '20-apr-2023 - no idea what mechanism is triggering update but this update is sometimes now exceedingly slow when updates are done
            'the fix is to set the datasource=nothing first. then update. we have only seen this now with a table containing fields of type float
            'the problem appears to be due to dependent cascading events the sequence of which is hard to resolve. setting to nothing fixes this.
            TableDisplay.DataGridViewDXTable.DataSource = Nothing
            TableDisplay.DataGridViewDXTable.DataSource = BS
            'The next line will make null value show up as blank rather than nothing
            TableDisplay.DataGridViewDXTable.DefaultCellStyle.NullValue = ""

            TableDisplay.DataGridViewDXTable.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithAutoHeaderText

            TableDisplay.DataGridViewDXTable.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect


            For Each Col As DataColumn In CType(BS.DataSource, DataTable).Columns
                TableDisplay.DataGridViewDXTable.Columns(Col.ColumnName).HeaderText = IIf(DXC.NZ(Col.Caption, "") <> "", Col.Caption, Col.ColumnName).ToString
                TableDisplay.DataGridViewDXTable.Columns(Col.ColumnName).ToolTipText = Col.ColumnName
            Next
            ' Editable is only ever set by the overload that takes a table object. LastExecuted is
            ' stamped here so FormClosing can work out ExecutedDurationSeconds.
            If TableDisplay.Editable Then
                TableDisplay.MYBL.DXstatus.LastExecuted = Now.ToUniversalTime
                BS.AllowNew = True

                TableDisplay.DataGridViewDXTable.ReadOnly = False
                TableDisplay.DataGridViewDXTable.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
                TableDisplay.DataGridViewDXTable.AllowUserToAddRows = True
                TableDisplay.DataGridViewDXTable.AllowUserToDeleteRows = True
            Else
                TableDisplay.DataGridViewDXTable.ReadOnly = True
                TableDisplay.DataGridViewDXTable.AllowUserToAddRows = False
                BS.AllowNew = False
            End If

            ' This blocks until the dialog closes. The callers' Using blocks dispose BS and the
            ' form only after this returns.
            TableDisplay.ShowDialog()
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to display data", ex.Message, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub

    ''' <summary>
    ''' MYBL is Nothing for the plain DataTable overloads, so the status items that depend on it are
    ''' hidden.
    ''' </summary>
    Private Sub VD_TABLE_DISPLAY_Load(sender As Object, e As EventArgs) Handles Me.Load
        If MYBL IsNot Nothing Then
            MYBL.DXstatus.UpdateControl(StatusStripDataGridView)
        Else
            Me.StatusStripDataGridView.Items("StatusLabel").Visible = False
            Me.StatusStripDataGridView.Items("StatusLockButton").Visible = False
        End If

        UpdateMainLabel()
        AddHandler DataGridViewDXTable.ColumnHeaderMouseClick, AddressOf ColumnHeaderClick

        DataGridViewDXTable.EnableHeadersVisualStyles = False ' WE NEED THIS FOR COLOR CODING COLUMN HEADERS
        ' The form is sized before AutoResizeColumns, because DisplayedCells measures only the
        ' cells visible at the final size.
        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)

        DataGridViewDXTable.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
    End Sub
    ''' <summary>
    ''' A column's filter lives in its Tag as a FilterObject, and Nothing means the column is
    ''' unfiltered. The bound filter is always rebuilt from every Tag, so a StartFilter passed to
    ''' DisplayDataTable is replaced on the first right-click filter.
    ''' </summary>
    Private Sub ColumnHeaderClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        'if a right -click on column header, get a form with list of values to filter
        'when value is selected bind to selection
        If e Is Nothing Then Exit Sub
        'FORM AT DESIGN AND RUNTIME
        If e.Button = MouseButtons.Right And e.RowIndex = -1 Then 'rowindex is -1 for column header

            Try
                Dim column As DataGridViewColumn = DataGridViewDXTable.Columns(e.ColumnIndex)
                Dim CurrentFilter As FilterObject = column.Tag
                Dim ColumnFilter As FilterObject = FilterForm.ShowFilterForm(column, CurrentFilter)
                ' Choosing the same filter again leaves the shading and the bound filter
                ' untouched.
                If ColumnFilter IsNot Nothing AndAlso ColumnFilter.Equals(CurrentFilter) Then Exit Sub
                If ColumnFilter IsNot Nothing Then
                    'Shading the header of filtered columns will make it a little more user friendly
                    Dim Style As DataGridViewCellStyle = column.HeaderCell.Style
                    Style.BackColor = Color.LightBlue
                    column.HeaderCell.Style.ApplyStyle(Style)
                Else
                    'Get the default back color
                    Dim Style As DataGridViewCellStyle = column.HeaderCell.Style
                    Style.BackColor = Control.DefaultBackColor
                    column.HeaderCell.Style = Style

                End If
                column.Tag = ColumnFilter
            Catch ex As Exception
                MYBL.DXstatus.Add(C_Message.Level.xError, "Error with Field Definitions", C_Message.InteractionLevel.TechnicalForceInteraction)
            End Try

            Dim Filters As New List(Of String)
            'put it all together if multiple filters are going in.
            Try
                For Each c As DataGridViewColumn In DataGridViewDXTable.Columns
                    If c.Tag Is Nothing Then Continue For
                    Filters.Add(CType(c.Tag, FilterObject).GetSQLFilter)
                Next
                ' Column filters are joined with AND; for example, two filtered columns give "A
                ' and B". With no Tags the result is an empty string, which clears BS.Filter. An
                ' invalid expression throws when assigned and is reported as "Incorrect Filter".
                Dim Filter As String = String.Join(" and ", Filters)
                BS.Filter = Filter
                UpdateMainLabel()
            Catch ex As Exception
                MessageBox.Show("Incorrect Filter")
            End Try
        End If
    End Sub
    Private Sub StatusLabel_Click(sender As Object, e As EventArgs) Handles StatusLabel.Click
        V_STATUS.ShowMe(MYBL)
    End Sub
    Private Sub ExcelToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExcelToolStripMenuItem.Click
        Try
            Dim MyBL As New BLT_Excel
            ' The default file name gets " (filtered)" when the visible count differs from
            ' TotalRowCount, or when this is a preview.
            Dim FileName As String = V_File_Utility.SaveFileName("Path to Excel file of Full table download", "Excel Files|*.xlsx", MainLabel & IIf((BS.Count <> TotalRowCount) Or PreviewFlag, " (filtered)", "").ToString)

            If FileName Is Nothing OrElse FileName < " " Then Exit Sub

            ' Rows are selected again from the DataTable using the current BS.Filter and the
            ' grid's sort, so the file matches what is on screen. The sort string is the bracketed
            ' sorted column name plus " Desc" or " Asc". CopyToDataTable throws when no rows
            ' match, and the Catch then reports the error without writing or opening a file.
            Using DataTable As DataTable = CType(BS.DataSource, DataTable).Select(BS.Filter, If(DataGridViewDXTable.SortOrder <> SortOrder.None, BLCI_SQLLocalDB.BracketF(DataGridViewDXTable.SortedColumn?.Name) &
                                                                              IIf(DataGridViewDXTable.SortOrder = SortOrder.Descending, " Desc", " Asc").ToString, "").ToString).CopyToDataTable
                MyBL.DataTableToExcel(DataTable, FileName, "Data")
            End Using

            If FileName Is Nothing OrElse FileName < " " Then Exit Sub
            Dim psi = New System.Diagnostics.Process
            psi.StartInfo.FileName = FileName
            ' UseShellExecute must be True so the file opens in the application associated with
            ' .xlsx.
            psi.StartInfo.UseShellExecute = True
            psi.Start()
        Catch ex As Exception
            MessageBox.Show("Unable to export to Excel: " & ex.Message)
        End Try
    End Sub
    Private Sub ShowAllRecordsMenu(sender As Object, e As EventArgs) Handles AllRecordsToolStripMenuItem.Click
        ShowAll()
    End Sub
    ''' <summary>
    ''' Clears the bound filter and every column Tag and header colour, and keeps the current sort.
    ''' </summary>
    Private Sub ShowAll()
        Me.UseWaitCursor = True
        Dim Sort As String = Me.BS.Sort
        Me.BS.Filter = "" ' wipe out filters
        For Each c As DataGridViewColumn In Me.DataGridViewDXTable.Columns
            c.Tag = Nothing
            Dim Style As DataGridViewCellStyle = c.HeaderCell.Style
            Style.BackColor = Control.DefaultBackColor
            c.HeaderCell.Style.ApplyStyle(Style)
        Next
        Me.UseWaitCursor = False
        UpdateMainLabel()
        Me.BS.Sort = Sort
    End Sub
    ''' <summary>
    ''' For example, 40 visible rows out of 100 gives "Name - Showing 40 records out of 100 ". Equal
    ''' counts give "Name - 100 Records". Preview adds "Preview of " at the front.
    ''' </summary>
    Public Sub UpdateMainLabel()
        Try
            Dim CurrentCount As Integer = BS.Count
            Dim PreviewText As String = IIf(PreviewFlag, "Preview of ", "").ToString
            If CurrentCount <> TotalRowCount Then
                Me.Text = PreviewText & MainLabel & " - Showing " & CurrentCount & " records out of " & TotalRowCount & " "
            Else
                Me.Text = PreviewText & MainLabel & " - " & TotalRowCount & " Records"
            End If
        Catch ex As Exception
            MYBL.DXstatus.Add(C_Message.Level.xError, "Unable to update Main Label", C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub
    Private Sub FindToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FindToolStripMenuItem.Click
        ' Show the Find dialog when the menu item is clicked
        MiscUIUtilities.FindValueinDVG(DataGridViewDXTable, AllRecordsToolStripMenuItem.Visible)
    End Sub
    Private Sub FreeformFilterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FreeformFilterToolStripMenuItem.Click
        TableFilter()
    End Sub
    Private Sub TableFilter()

    End Sub
    Private Sub DataGridViewDXTable_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridViewDXTable.SelectionChanged
        Dim SelectedCells As DataGridViewSelectedCellCollection = DataGridViewDXTable.SelectedCells

        'Otherwise I get very intermittent nulls.  Code is fully executed ok but SelectedCells always loses scope
        If DataGridViewDXTable Is Nothing OrElse SelectedCells Is Nothing Then Exit Sub ' Only one
        UpdateMainLabel()
        Select Case SelectedCells.Count
            Case = 1
                ' ColumnIndex is the position in the Columns collection, not the on-screen order
                ' after the user drags columns. A cell with RowIndex 0 and ColumnIndex 2 shows as
                ' "Row 1, Column 3".
                DataRecordStatus.Text = "    Selected Cell: Row " & CStr(SelectedCells(0).RowIndex + 1) & ", Column " & CStr(SelectedCells(0).ColumnIndex + 1)
            Case Else
                DataRecordStatus.Text = ""
        End Select
    End Sub
    ''' <summary>
    ''' This handles both the grid and the form. PreviewKeyDown runs before the grid acts on Ctrl+C,
    ''' so a changed ClipboardCopyMode already applies to that copy. With no cells selected the mode
    ''' stays as it is.
    ''' </summary>
    Private Sub VD_TABLEDATA_DISPLAY_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles DataGridViewDXTable.PreviewKeyDown, Me.PreviewKeyDown
        If Editable Then
            If e.KeyCode = Keys.V AndAlso e.Control Then
                MiscUIUtilities.PasteToDataGridFromClipboard(Me.DataGridViewDXTable)
                UpdateMainLabel()
            End If
        End If

        'if more than one cell is selected then copy with header
        'if 1 then copy without header
        If (Me.DataGridViewDXTable.SelectedCells.Count > 1) And (Me.DataGridViewDXTable.ClipboardCopyMode <> DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText) Then
            Me.DataGridViewDXTable.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        ElseIf (Me.DataGridViewDXTable.SelectedCells.Count = 1) And (Me.DataGridViewDXTable.ClipboardCopyMode <> DataGridViewClipboardCopyMode.EnableWithoutHeaderText) Then
            Me.DataGridViewDXTable.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        End If

    End Sub
    Private Sub DataGridViewDXTable_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridViewDXTable.CellFormatting
        If DataGridViewDXTable Is Nothing Then Exit Sub 'The control is holding reference to event after form is closed
        ' Nulls display as blank because of NullValue, so the pink background is what tells them
        ' apart from empty strings, which are not coloured.
        If e.Value Is Nothing OrElse e.Value.Equals(DBNull.Value) Then
            e.CellStyle.BackColor = Color.FromArgb(255, 230, 230)  ' set light pink background color for null values
        End If
    End Sub

    Private Sub Button_Manual_Click(sender As Object, e As EventArgs) Handles DataOnlyToolStripMenuItem.Click
        ' AutoSizeColumnsMode is reset to None so this resize is a one-off and the user can still
        ' drag column widths afterwards.
        DataGridViewDXTable.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        DataGridViewDXTable.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCellsExceptHeader)
    End Sub

    Private Sub Button_displayed_Click(sender As Object, e As EventArgs) Handles BothHeaderAndDataToolStripMenuItem.Click
        DataGridViewDXTable.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        DataGridViewDXTable.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
    End Sub

    Private Sub Button_Header_Click(sender As Object, e As EventArgs) Handles HeaderOnlyToolStripMenuItem.Click
        DataGridViewDXTable.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        DataGridViewDXTable.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.ColumnHeader)
    End Sub

    Private Sub DataGridViewDXTable_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridViewDXTable.KeyDown
        ' Open the Find form when the user presses Ctrl+F
        If e.KeyCode = Keys.F And e.Control Then
            MiscUIUtilities.FindValueinDVG(DataGridViewDXTable, True)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Saving only happens for an editable table object. The plain DataTable overloads skip
    ''' everything here.
    ''' </summary>
    Private Async Sub VD_TABLEDATA_DISPLAY_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If MYBL Is Nothing Then Exit Sub
        If Editable AndAlso Not SaveDone Then
            e.Cancel = True
            If SaveRunning Then Exit Sub
            SaveRunning = True
            ' The pending cell edit and the BindingSource edit are committed first, so the last
            ' typed value reaches the DataTable before it is saved.
            If DataGridViewDXTable.IsCurrentRowDirty Then
                DataGridViewDXTable.CommitEdit(DataGridViewDataErrorContexts.Commit)
                BS.EndEdit()
            End If
            Try
                Await MYBL.MyScript.MyIntDataConn.SaveIntTable(MYBL, CType(BS.DataSource, DataTable), Nothing)
                MYBL.DXstatus.ExecutedDurationSeconds = CLng((Now.ToUniversalTime - MYBL.DXstatus.LastExecuted).TotalSeconds)
            Catch ex As Exception
                MYBL.DXstatus.Add(C_Message.Level.xError, "Unable to save data", C_Message.InteractionLevel.TechnicalForceInteraction)
            End Try
            SaveDone = True
            Me.Close()
            Exit Sub
        End If
        DataGridViewDXTable.DataSource = Nothing
        BS.DataSource = Nothing
        MYBL.DXstatus.RemoveControl(StatusStripDataGridView)
    End Sub

    'How to make a dataset work.  It creates temp datatables and one binding sources the core, the others are children
    'assign both binding source and table. there is a bug. there is a known problem about the inability to add coluimns when datatable is assigned
    'The solution is to copy the datatable and asign to the binding source

    Public Shared Async Function DisplayDataTable(ByVal GenericDataTable As DataTable, ByVal p_caption As String, ByVal Preview As Boolean) As Task(Of Boolean)
        ' A Nothing table shows a message and returns False. Otherwise this returns True after the
        ' dialog closes. The function contains no Await, so it runs synchronously.
        Using TableDisplay As New VD_TABLEDATA_DISPLAY
            If GenericDataTable Is Nothing Then
                MessageBox.Show("No data exists") ' nothing found so nothing to do.
                Return False
            End If
            TableDisplay.TotalRowCount = GenericDataTable.Rows.Count
            TableDisplay.MainLabel = p_caption
            TableDisplay.PreviewFlag = Preview
            TableDisplay.AllRecordsToolStripMenuItem.Visible = False ' Don't allow reset in this method of table used
            Using BS As New BindingSource
                BS.DataSource = GenericDataTable
                VD_TABLEDATA_DISPLAY.Init(TableDisplay, BS)
            End Using
        End Using
        Return True

    End Function
    Public Shared Async Function DisplayDataTable(ByVal GenericDataTable As DataTable, ByVal p_caption As String, StartFilter As String) As Task(Of Boolean)
        'use the Bind to filter on the datatable for filtering to start up
        Using TableDisplay As New VD_TABLEDATA_DISPLAY
            ' This overload also rejects a table that has no columns.
            If GenericDataTable Is Nothing OrElse GenericDataTable.Columns.Count = 0 Then
                MessageBox.Show("No data exists") ' nothing found so nothing to do.
                Return False
            End If
            TableDisplay.TotalRowCount = GenericDataTable.Rows.Count
            TableDisplay.MainLabel = p_caption
            TableDisplay.AllRecordsToolStripMenuItem.Visible = False ' Don't allow reset in this method of table used
            Using BS As New BindingSource
                BS.DataSource = GenericDataTable
                Try
                    ' An invalid StartFilter is ignored, and all rows are shown.
                    BS.Filter = StartFilter
                Catch ex As Exception
                    'Leave all records
                End Try

                VD_TABLEDATA_DISPLAY.Init(TableDisplay, BS)
            End Using
        End Using
        Return True
    End Function
    Public Shared Async Function DisplayDataTable(ByVal MYDXTable As _BLT_Table_BaseClass, ByVal p_caption As String) As Task(Of Boolean)
        Try
            Using TableDisplay As New VD_TABLEDATA_DISPLAY
                TableDisplay.MYBL = MYDXTable
                ' TotalRowCount comes from the status row count, not from the fetched table. When
                ' the two differ, the title shows "Showing X records out of Y".
                TableDisplay.TotalRowCount = MYDXTable.DXstatus.DataRows
                ' Editing is allowed only for a local database table that is not a target and has
                ' no SQLInstructions.
                TableDisplay.Editable = TypeOf (MYDXTable) Is BLTI_SQLLocalDB AndAlso Not MYDXTable.IsTarget AndAlso String.IsNullOrEmpty(CType(MYDXTable, BLTI_SQLLocalDB).SQLInstructions)

                Using GenericDataTable As DataTable = Await MYDXTable.GetData(_BLT_Table_BaseClass.EnumImportMode.Preview)
                    If GenericDataTable Is Nothing Then
                        MessageBox.Show("DX Table has no data")
                        Return False
                    End If
                    TableDisplay.MainLabel = p_caption
                    TableDisplay.PreviewFlag = False
                    Using BS As New BindingSource
                        BS.DataSource = GenericDataTable
                        VD_TABLEDATA_DISPLAY.Init(TableDisplay, BS)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including one from GetData, returns False without a message.
            Return False
        End Try

        Return True
    End Function


End Class
