<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VT_Edit_Table
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BS = New System.Windows.Forms.BindingSource(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.TableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GetScriptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GetFieldsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateFieldsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResetFieldsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLockButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.MENU_SourceFilters = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MENU_SourceViewFilterFields = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_FilterConstants = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabPage_Filter = New System.Windows.Forms.TabPage()
        Me.TextBoxTableFilter = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.DataGridViewFields = New System.Windows.Forms.DataGridView()
        Me.Included = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FieldName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Key = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.JoinName = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.FieldType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.FieldLength = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Decimals = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Filter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Caption = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.PropertyGridDX = New System.Windows.Forms.PropertyGrid()
        Me.TabControlMain = New System.Windows.Forms.TabControl()
        Me.TabPage_Sort = New System.Windows.Forms.TabPage()
        Me.TextBoxTableSort = New System.Windows.Forms.TextBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem_MoveUp = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_MoveDown = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.IncludeAllFieldsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IncludeNoFieldsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.CreateDXTableFromArrayToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.WhereUsedForFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.BS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.MENU_SourceFilters.SuspendLayout()
        Me.TabPage_Filter.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.DataGridViewFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        Me.TabControlMain.SuspendLayout()
        Me.TabPage_Sort.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BS
        '
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TableToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(7, 2, 0, 2)
        Me.MenuStrip1.Size = New System.Drawing.Size(1182, 24)
        Me.MenuStrip1.TabIndex = 14
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TableToolStripMenuItem
        '
        Me.TableToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GetScriptToolStripMenuItem, Me.GetFieldsToolStripMenuItem, Me.CheckToolStripMenuItem, Me.ViewDataToolStripMenuItem})
        Me.TableToolStripMenuItem.Name = "TableToolStripMenuItem"
        Me.TableToolStripMenuItem.Size = New System.Drawing.Size(47, 20)
        Me.TableToolStripMenuItem.Text = "Table"
        '
        'GetScriptToolStripMenuItem
        '
        Me.GetScriptToolStripMenuItem.Name = "GetScriptToolStripMenuItem"
        Me.GetScriptToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.GetScriptToolStripMenuItem.Text = "Get Script"
        '
        'GetFieldsToolStripMenuItem
        '
        Me.GetFieldsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UpdateFieldsToolStripMenuItem, Me.ResetFieldsToolStripMenuItem})
        Me.GetFieldsToolStripMenuItem.Name = "GetFieldsToolStripMenuItem"
        Me.GetFieldsToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.GetFieldsToolStripMenuItem.Text = "Get Fields"
        '
        'UpdateFieldsToolStripMenuItem
        '
        Me.UpdateFieldsToolStripMenuItem.Name = "UpdateFieldsToolStripMenuItem"
        Me.UpdateFieldsToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.UpdateFieldsToolStripMenuItem.Text = "Update Fields"
        '
        'ResetFieldsToolStripMenuItem
        '
        Me.ResetFieldsToolStripMenuItem.Name = "ResetFieldsToolStripMenuItem"
        Me.ResetFieldsToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.ResetFieldsToolStripMenuItem.Text = "Reset Fields"
        '
        'CheckToolStripMenuItem
        '
        Me.CheckToolStripMenuItem.Name = "CheckToolStripMenuItem"
        Me.CheckToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.CheckToolStripMenuItem.Text = "Check"
        '
        'ViewDataToolStripMenuItem
        '
        Me.ViewDataToolStripMenuItem.Name = "ViewDataToolStripMenuItem"
        Me.ViewDataToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ViewDataToolStripMenuItem.Text = "View Data"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.StatusLockButton})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 668)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(2, 0, 23, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(1182, 30)
        Me.StatusStrip1.TabIndex = 15
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(39, 25)
        Me.StatusLabel.Text = "Ready"
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusLockButton
        '
        Me.StatusLockButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.StatusLockButton.Image = My.Resources.SDResources.Lock_32x
        Me.StatusLockButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusLockButton.Name = "StatusLockButton"
        Me.StatusLockButton.Size = New System.Drawing.Size(40, 28)
        Me.StatusLockButton.Text = "ToolStripSplitButton1"
        Me.StatusLockButton.ToolTipText = "Locked"
        '
        'MENU_SourceFilters
        '
        Me.MENU_SourceFilters.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MENU_SourceFilters.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_SourceViewFilterFields, Me.MENU_FilterConstants})
        Me.MENU_SourceFilters.Name = "MENU_SourceField_Expr"
        Me.MENU_SourceFilters.Size = New System.Drawing.Size(144, 48)
        Me.MENU_SourceFilters.Text = "SourceField Expressions"
        '
        'MENU_SourceViewFilterFields
        '
        Me.MENU_SourceViewFilterFields.Name = "MENU_SourceViewFilterFields"
        Me.MENU_SourceViewFilterFields.Size = New System.Drawing.Size(143, 22)
        Me.MENU_SourceViewFilterFields.Text = "Source Fields"
        '
        'MENU_FilterConstants
        '
        Me.MENU_FilterConstants.Name = "MENU_FilterConstants"
        Me.MENU_FilterConstants.Size = New System.Drawing.Size(143, 22)
        Me.MENU_FilterConstants.Text = "Constants"
        '
        'TabPage_Filter
        '
        Me.TabPage_Filter.Controls.Add(Me.TextBoxTableFilter)
        Me.TabPage_Filter.Location = New System.Drawing.Point(4, 25)
        Me.TabPage_Filter.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabPage_Filter.Name = "TabPage_Filter"
        Me.TabPage_Filter.Padding = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabPage_Filter.Size = New System.Drawing.Size(1174, 615)
        Me.TabPage_Filter.TabIndex = 2
        Me.TabPage_Filter.Text = "Table Filter"
        Me.TabPage_Filter.UseVisualStyleBackColor = True
        '
        'TextBoxTableFilter
        '
        Me.TextBoxTableFilter.ContextMenuStrip = Me.MENU_SourceFilters
        Me.TextBoxTableFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxTableFilter.Location = New System.Drawing.Point(4, 6)
        Me.TextBoxTableFilter.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TextBoxTableFilter.Multiline = True
        Me.TextBoxTableFilter.Name = "TextBoxTableFilter"
        Me.TextBoxTableFilter.Size = New System.Drawing.Size(1166, 603)
        Me.TextBoxTableFilter.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.DataGridViewFields)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabPage2.Size = New System.Drawing.Size(1174, 615)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Table Fields"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'DataGridViewFields
        '
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewFields.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewFields.AutoGenerateColumns = False
        Me.DataGridViewFields.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridViewFields.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DataGridViewFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Included, Me.FieldName, Me.Key, Me.JoinName, Me.FieldType, Me.FieldLength, Me.Decimals, Me.Filter, Me.Caption})
        Me.DataGridViewFields.DataSource = Me.BS
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewFields.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewFields.Location = New System.Drawing.Point(4, 6)
        Me.DataGridViewFields.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.DataGridViewFields.Name = "DataGridViewFields"
        Me.DataGridViewFields.RowHeadersWidth = 62
        Me.DataGridViewFields.Size = New System.Drawing.Size(1166, 603)
        Me.DataGridViewFields.TabIndex = 12
        '
        'Included
        '
        Me.Included.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Included.DataPropertyName = "Include"
        Me.Included.Frozen = True
        Me.Included.HeaderText = "Included"
        Me.Included.MinimumWidth = 8
        Me.Included.Name = "Included"
        Me.Included.Width = 64
        '
        'FieldName
        '
        Me.FieldName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.FieldName.DataPropertyName = "FieldName"
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FieldName.DefaultCellStyle = DataGridViewCellStyle3
        Me.FieldName.Frozen = True
        Me.FieldName.HeaderText = "Field Name"
        Me.FieldName.MinimumWidth = 8
        Me.FieldName.Name = "FieldName"
        Me.FieldName.Width = 102
        '
        'Key
        '
        Me.Key.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Key.DataPropertyName = "Key"
        Me.Key.HeaderText = "Key"
        Me.Key.MinimumWidth = 8
        Me.Key.Name = "Key"
        Me.Key.Width = 36
        '
        'JoinName
        '
        Me.JoinName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.JoinName.DataPropertyName = "JoinName"
        Me.JoinName.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.[Nothing]
        Me.JoinName.HeaderText = "Join Name"
        Me.JoinName.MinimumWidth = 8
        Me.JoinName.Name = "JoinName"
        Me.JoinName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.JoinName.Width = 78
        '
        'FieldType
        '
        Me.FieldType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.FieldType.DataPropertyName = "FieldType"
        Me.FieldType.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.[Nothing]
        Me.FieldType.HeaderText = "Field Type"
        Me.FieldType.Items.AddRange(New Object() {"Text", "Number", "Date", "Table", "TrueFalse"})
        Me.FieldType.MinimumWidth = 8
        Me.FieldType.Name = "FieldType"
        Me.FieldType.Width = 78
        '
        'FieldLength
        '
        Me.FieldLength.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.FieldLength.DataPropertyName = "FieldLength"
        DataGridViewCellStyle4.Format = "N0"
        DataGridViewCellStyle4.NullValue = Nothing
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FieldLength.DefaultCellStyle = DataGridViewCellStyle4
        Me.FieldLength.HeaderText = "Field Length"
        Me.FieldLength.MinimumWidth = 8
        Me.FieldLength.Name = "FieldLength"
        Me.FieldLength.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FieldLength.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.FieldLength.Width = 86
        '
        'Decimals
        '
        Me.Decimals.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Decimals.DataPropertyName = "Decimals"
        Me.Decimals.HeaderText = "Decimals"
        Me.Decimals.MinimumWidth = 8
        Me.Decimals.Name = "Decimals"
        Me.Decimals.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Decimals.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Decimals.Width = 70
        '
        'Filter
        '
        Me.Filter.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Filter.DataPropertyName = "Filter"
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Filter.DefaultCellStyle = DataGridViewCellStyle5
        Me.Filter.HeaderText = "Filter"
        Me.Filter.MinimumWidth = 8
        Me.Filter.Name = "Filter"
        Me.Filter.Width = 61
        '
        'Caption
        '
        Me.Caption.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Caption.DataPropertyName = "Caption"
        Me.Caption.HeaderText = "Caption"
        Me.Caption.MinimumWidth = 8
        Me.Caption.Name = "Caption"
        Me.Caption.Width = 78
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.PropertyGridDX)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabPage1.Size = New System.Drawing.Size(1174, 615)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Table Properties"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'PropertyGridDX
        '
        Me.PropertyGridDX.BackColor = System.Drawing.SystemColors.Control
        ' PropertyGrid.CommandsBorderColor is set at run time where it exists: Mono's Windows Forms has no such property.
        GetType(PropertyGrid).GetProperty("CommandsBorderColor")?.SetValue(Me.PropertyGridDX, System.Drawing.SystemColors.Control)
        Me.PropertyGridDX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyGridDX.LineColor = System.Drawing.SystemColors.Window
        Me.PropertyGridDX.Location = New System.Drawing.Point(4, 6)
        Me.PropertyGridDX.Margin = New System.Windows.Forms.Padding(7, 8, 7, 8)
        Me.PropertyGridDX.Name = "PropertyGridDX"
        Me.PropertyGridDX.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PropertyGridDX.SelectedObject = Me.PropertyGridDX
        Me.PropertyGridDX.Size = New System.Drawing.Size(1166, 603)
        Me.PropertyGridDX.TabIndex = 1
        Me.PropertyGridDX.ToolbarVisible = False
        '
        'TabControlMain
        '
        Me.TabControlMain.ContextMenuStrip = Me.MENU_SourceFilters
        Me.TabControlMain.Controls.Add(Me.TabPage1)
        Me.TabControlMain.Controls.Add(Me.TabPage2)
        Me.TabControlMain.Controls.Add(Me.TabPage_Filter)
        Me.TabControlMain.Controls.Add(Me.TabPage_Sort)
        Me.TabControlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControlMain.Location = New System.Drawing.Point(0, 24)
        Me.TabControlMain.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        Me.TabControlMain.Size = New System.Drawing.Size(1182, 644)
        Me.TabControlMain.TabIndex = 13
        '
        'TabPage_Sort
        '
        Me.TabPage_Sort.Controls.Add(Me.TextBoxTableSort)
        Me.TabPage_Sort.Location = New System.Drawing.Point(4, 25)
        Me.TabPage_Sort.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.TabPage_Sort.Name = "TabPage_Sort"
        Me.TabPage_Sort.Size = New System.Drawing.Size(1174, 604)
        Me.TabPage_Sort.TabIndex = 3
        Me.TabPage_Sort.Text = "Sort"
        Me.TabPage_Sort.UseVisualStyleBackColor = True
        '
        'TextBoxTableSort
        '
        Me.TextBoxTableSort.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxTableSort.Location = New System.Drawing.Point(0, 0)
        Me.TextBoxTableSort.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.TextBoxTableSort.Multiline = True
        Me.TextBoxTableSort.Name = "TextBoxTableSort"
        Me.TextBoxTableSort.Size = New System.Drawing.Size(1174, 604)
        Me.TextBoxTableSort.TabIndex = 2
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem_MoveUp, Me.ToolStripMenuItem_MoveDown, Me.ToolStripSeparator1, Me.IncludeAllFieldsToolStripMenuItem, Me.IncludeNoFieldsToolStripMenuItem, Me.ToolStripSeparator2, Me.CreateDXTableFromArrayToolStripMenuItem, Me.ToolStripMenuItem1, Me.WhereUsedForFieldToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "MENU_SourceField_Expr"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(216, 154)
        Me.ContextMenuStrip1.Text = "SourceField Expressions"
        '
        'ToolStripMenuItem_MoveUp
        '
        Me.ToolStripMenuItem_MoveUp.Name = "ToolStripMenuItem_MoveUp"
        Me.ToolStripMenuItem_MoveUp.Size = New System.Drawing.Size(215, 22)
        Me.ToolStripMenuItem_MoveUp.Text = "Move Field Up"
        '
        'ToolStripMenuItem_MoveDown
        '
        Me.ToolStripMenuItem_MoveDown.Name = "ToolStripMenuItem_MoveDown"
        Me.ToolStripMenuItem_MoveDown.Size = New System.Drawing.Size(215, 22)
        Me.ToolStripMenuItem_MoveDown.Text = "Move Field Down"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(212, 6)
        '
        'IncludeAllFieldsToolStripMenuItem
        '
        Me.IncludeAllFieldsToolStripMenuItem.Name = "IncludeAllFieldsToolStripMenuItem"
        Me.IncludeAllFieldsToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.IncludeAllFieldsToolStripMenuItem.Text = "Mark All Fields as Included"
        '
        'IncludeNoFieldsToolStripMenuItem
        '
        Me.IncludeNoFieldsToolStripMenuItem.Name = "IncludeNoFieldsToolStripMenuItem"
        Me.IncludeNoFieldsToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.IncludeNoFieldsToolStripMenuItem.Text = "Mark All Fields as Excluded"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(212, 6)
        '
        'CreateDXTableFromArrayToolStripMenuItem
        '
        Me.CreateDXTableFromArrayToolStripMenuItem.Name = "CreateDXTableFromArrayToolStripMenuItem"
        Me.CreateDXTableFromArrayToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.CreateDXTableFromArrayToolStripMenuItem.Text = "Create DXTable from Array"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(212, 6)
        '
        'WhereUsedForFieldToolStripMenuItem
        '
        Me.WhereUsedForFieldToolStripMenuItem.Name = "WhereUsedForFieldToolStripMenuItem"
        Me.WhereUsedForFieldToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.WhereUsedForFieldToolStripMenuItem.Text = "Where used for Field"
        '
        'VT_Edit_Table
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(1182, 698)
        Me.Controls.Add(Me.TabControlMain)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.MinimizeBox = False
        Me.Name = "VT_Edit_Table"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Field Translations"
        CType(Me.BS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MENU_SourceFilters.ResumeLayout(False)
        Me.TabPage_Filter.ResumeLayout(False)
        Me.TabPage_Filter.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.DataGridViewFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.TabControlMain.ResumeLayout(False)
        Me.TabPage_Sort.ResumeLayout(False)
        Me.TabPage_Sort.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BS As BindingSource
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents TableToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GetFieldsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CheckToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents MENU_SourceFilters As ContextMenuStrip
    Friend WithEvents MENU_SourceViewFilterFields As ToolStripMenuItem
    Friend WithEvents MENU_FilterConstants As ToolStripMenuItem
    Friend WithEvents TabPage_Filter As TabPage
    Friend WithEvents TextBoxTableFilter As TextBox
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents DataGridViewFields As DataGridView
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents PropertyGridDX As PropertyGrid
    Friend WithEvents TabControlMain As TabControl
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ToolStripMenuItem_MoveUp As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_MoveDown As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents IncludeAllFieldsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IncludeNoFieldsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Included As DataGridViewCheckBoxColumn
    Friend WithEvents FieldName As DataGridViewTextBoxColumn
    Friend WithEvents Key As DataGridViewCheckBoxColumn
    Friend WithEvents JoinName As DataGridViewComboBoxColumn
    Friend WithEvents FieldType As DataGridViewComboBoxColumn
    Friend WithEvents FieldLength As DataGridViewTextBoxColumn
    Friend WithEvents Decimals As DataGridViewTextBoxColumn
    Friend WithEvents Filter As DataGridViewTextBoxColumn
    Friend WithEvents Caption As DataGridViewTextBoxColumn
    Friend WithEvents UpdateFieldsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ResetFieldsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents CreateDXTableFromArrayToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents WhereUsedForFieldToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GetScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TabPage_Sort As TabPage
    Friend WithEvents TextBoxTableSort As TextBox
End Class
