<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VD_TABLEDATA_DISPLAY
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VD_TABLEDATA_DISPLAY))
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.MenuStripDataGridView = New System.Windows.Forms.MenuStrip()
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AnalyzeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FindToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FreeformFilterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AllRecordsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColumnWidthBasedOnToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BothHeaderAndDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HeaderOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStripDataGridView = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLockButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.DataRecordStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.DataGridViewDXTable = New System.Windows.Forms.DataGridView()
        Me.MenuStripDataGridView.SuspendLayout()
        Me.StatusStripDataGridView.SuspendLayout()
        CType(Me.DataGridViewDXTable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStripDataGridView
        '
        Me.MenuStripDataGridView.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStripDataGridView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportToolStripMenuItem, Me.AnalyzeToolStripMenuItem, Me.ShowToolStripMenuItem})
        Me.MenuStripDataGridView.Location = New System.Drawing.Point(0, 0)
        Me.MenuStripDataGridView.Name = "MenuStripDataGridView"
        Me.MenuStripDataGridView.Padding = New System.Windows.Forms.Padding(5, 2, 0, 2)
        Me.MenuStripDataGridView.Size = New System.Drawing.Size(1289, 24)
        Me.MenuStripDataGridView.TabIndex = 1
        Me.MenuStripDataGridView.Text = "MenuStripDataGrid"
        '
        'ExportToolStripMenuItem
        '
        Me.ExportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportToolStripMenuItem1})
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Size = New System.Drawing.Size(47, 20)
        Me.ExportToolStripMenuItem.Text = "Table"
        '
        'ExportToolStripMenuItem1
        '
        Me.ExportToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExcelToolStripMenuItem})
        Me.ExportToolStripMenuItem1.Name = "ExportToolStripMenuItem1"
        Me.ExportToolStripMenuItem1.Size = New System.Drawing.Size(107, 22)
        Me.ExportToolStripMenuItem1.Text = "Export"
        '
        'ExcelToolStripMenuItem
        '
        Me.ExcelToolStripMenuItem.Name = "ExcelToolStripMenuItem"
        Me.ExcelToolStripMenuItem.Size = New System.Drawing.Size(100, 22)
        Me.ExcelToolStripMenuItem.Text = "Excel"
        '
        'AnalyzeToolStripMenuItem
        '
        Me.AnalyzeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FindToolStripMenuItem, Me.FreeformFilterToolStripMenuItem})
        Me.AnalyzeToolStripMenuItem.Name = "AnalyzeToolStripMenuItem"
        Me.AnalyzeToolStripMenuItem.Size = New System.Drawing.Size(60, 20)
        Me.AnalyzeToolStripMenuItem.Text = "Analyze"
        '
        'FindToolStripMenuItem
        '
        Me.FindToolStripMenuItem.Name = "FindToolStripMenuItem"
        Me.FindToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.FindToolStripMenuItem.Text = "Find"
        '
        'FreeformFilterToolStripMenuItem
        '
        Me.FreeformFilterToolStripMenuItem.Name = "FreeformFilterToolStripMenuItem"
        Me.FreeformFilterToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.FreeformFilterToolStripMenuItem.Text = "Freeform Row Filter"
        Me.FreeformFilterToolStripMenuItem.Visible = False
        '
        'ShowToolStripMenuItem
        '
        Me.ShowToolStripMenuItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ShowToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AllRecordsToolStripMenuItem, Me.ColumnWidthBasedOnToolStripMenuItem})
        Me.ShowToolStripMenuItem.Name = "ShowToolStripMenuItem"
        Me.ShowToolStripMenuItem.Size = New System.Drawing.Size(48, 20)
        Me.ShowToolStripMenuItem.Text = "Show"
        '
        'AllRecordsToolStripMenuItem
        '
        Me.AllRecordsToolStripMenuItem.Name = "AllRecordsToolStripMenuItem"
        Me.AllRecordsToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.AllRecordsToolStripMenuItem.Text = "All Records (Remove all filters)"
        '
        'ColumnWidthBasedOnToolStripMenuItem
        '
        Me.ColumnWidthBasedOnToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BothHeaderAndDataToolStripMenuItem, Me.DataOnlyToolStripMenuItem, Me.HeaderOnlyToolStripMenuItem})
        Me.ColumnWidthBasedOnToolStripMenuItem.Name = "ColumnWidthBasedOnToolStripMenuItem"
        Me.ColumnWidthBasedOnToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.ColumnWidthBasedOnToolStripMenuItem.Text = "Column Width based on"
        '
        'BothHeaderAndDataToolStripMenuItem
        '
        Me.BothHeaderAndDataToolStripMenuItem.Name = "BothHeaderAndDataToolStripMenuItem"
        Me.BothHeaderAndDataToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.BothHeaderAndDataToolStripMenuItem.Text = "Both Header and Data"
        '
        'DataOnlyToolStripMenuItem
        '
        Me.DataOnlyToolStripMenuItem.Name = "DataOnlyToolStripMenuItem"
        Me.DataOnlyToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.DataOnlyToolStripMenuItem.Text = "Data Only"
        '
        'HeaderOnlyToolStripMenuItem
        '
        Me.HeaderOnlyToolStripMenuItem.Name = "HeaderOnlyToolStripMenuItem"
        Me.HeaderOnlyToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.HeaderOnlyToolStripMenuItem.Text = "Header Only"
        '
        'StatusStripDataGridView
        '
        Me.StatusStripDataGridView.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStripDataGridView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.StatusLockButton, Me.DataRecordStatus})
        Me.StatusStripDataGridView.Location = New System.Drawing.Point(0, 712)
        Me.StatusStripDataGridView.Name = "StatusStripDataGridView"
        Me.StatusStripDataGridView.Padding = New System.Windows.Forms.Padding(2, 0, 16, 0)
        Me.StatusStripDataGridView.Size = New System.Drawing.Size(1289, 26)
        Me.StatusStripDataGridView.TabIndex = 2
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(67, 21)
        Me.StatusLabel.Text = "LabelStatus"
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusLockButton
        '
        Me.StatusLockButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), System.Drawing.Image)
        Me.StatusLockButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusLockButton.Name = "StatusLockButton"
        Me.StatusLockButton.Size = New System.Drawing.Size(36, 24)
        Me.StatusLockButton.Text = "ToolStripSplitButton1"
        '
        'DataRecordStatus
        '
        Me.DataRecordStatus.Name = "DataRecordStatus"
        Me.DataRecordStatus.Size = New System.Drawing.Size(0, 21)
        '
        'DataGridViewDXTable
        '
        Me.DataGridViewDXTable.AllowUserToAddRows = False
        Me.DataGridViewDXTable.AllowUserToDeleteRows = False
        Me.DataGridViewDXTable.AllowUserToOrderColumns = True
        Me.DataGridViewDXTable.AllowUserToResizeRows = False
        Me.DataGridViewDXTable.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.DataGridViewDXTable.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewDXTable.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewDXTable.ColumnHeadersHeight = 34
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewDXTable.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewDXTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewDXTable.Location = New System.Drawing.Point(0, 24)
        Me.DataGridViewDXTable.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.DataGridViewDXTable.Name = "DataGridViewDXTable"
        Me.DataGridViewDXTable.RowHeadersWidth = 62
        Me.DataGridViewDXTable.Size = New System.Drawing.Size(1289, 688)
        Me.DataGridViewDXTable.TabIndex = 3
        '
        'VD_TABLEDATA_DISPLAY
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1289, 738)
        Me.Controls.Add(Me.DataGridViewDXTable)
        Me.Controls.Add(Me.StatusStripDataGridView)
        Me.Controls.Add(Me.MenuStripDataGridView)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStripDataGridView
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimizeBox = False
        Me.Name = "VD_TABLEDATA_DISPLAY"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Display Table"
        Me.MenuStripDataGridView.ResumeLayout(False)
        Me.MenuStripDataGridView.PerformLayout()
        Me.StatusStripDataGridView.ResumeLayout(False)
        Me.StatusStripDataGridView.PerformLayout()
        CType(Me.DataGridViewDXTable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStripDataGridView As MenuStrip
    Friend WithEvents ExportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StatusStripDataGridView As StatusStrip
    Friend WithEvents ExportToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ExcelToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DataGridViewDXTable As DataGridView
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents AnalyzeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FindToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FreeformFilterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DataRecordStatus As ToolStripStatusLabel
    Friend WithEvents ShowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllRecordsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ColumnWidthBasedOnToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BothHeaderAndDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DataOnlyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HeaderOnlyToolStripMenuItem As ToolStripMenuItem
End Class
