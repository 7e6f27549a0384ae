<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class V_EditConstants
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ContextMenuConstants = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.DisplayCurrentValueOfParameterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReEnterParameterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.MoveParameterUpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoveParameterDownToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BS_Constants = New System.Windows.Forms.BindingSource(Me.components)
        Me.DXConstants = New System.Windows.Forms.TabPage()
        Me.DataGridViewDXConstants = New System.Windows.Forms.DataGridView()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.ConstantName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Constant_value = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.InputType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Required = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Caption = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ExtraProperties = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Visibility = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ContextMenuConstants.SuspendLayout()
        CType(Me.BS_Constants, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DXConstants.SuspendLayout()
        CType(Me.DataGridViewDXConstants, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuConstants
        '
        Me.ContextMenuConstants.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuConstants.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator2, Me.DisplayCurrentValueOfParameterToolStripMenuItem, Me.ReEnterParameterToolStripMenuItem, Me.ToolStripSeparator4, Me.MoveParameterUpToolStripMenuItem, Me.MoveParameterDownToolStripMenuItem, Me.ToolStripSeparator5, Me.DeleteToolStripMenuItem})
        Me.ContextMenuConstants.Name = "ContextMenuStrip1"
        Me.ContextMenuConstants.Size = New System.Drawing.Size(258, 132)
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(254, 6)
        '
        'DisplayCurrentValueOfParameterToolStripMenuItem
        '
        Me.DisplayCurrentValueOfParameterToolStripMenuItem.Name = "DisplayCurrentValueOfParameterToolStripMenuItem"
        Me.DisplayCurrentValueOfParameterToolStripMenuItem.Size = New System.Drawing.Size(257, 22)
        Me.DisplayCurrentValueOfParameterToolStripMenuItem.Text = "Display Current Value of Parameter"
        '
        'ReEnterParameterToolStripMenuItem
        '
        Me.ReEnterParameterToolStripMenuItem.Name = "ReEnterParameterToolStripMenuItem"
        Me.ReEnterParameterToolStripMenuItem.Size = New System.Drawing.Size(257, 22)
        Me.ReEnterParameterToolStripMenuItem.Text = "Reset and Enter Parameter"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(254, 6)
        '
        'MoveParameterUpToolStripMenuItem
        '
        Me.MoveParameterUpToolStripMenuItem.Name = "MoveParameterUpToolStripMenuItem"
        Me.MoveParameterUpToolStripMenuItem.Size = New System.Drawing.Size(257, 22)
        Me.MoveParameterUpToolStripMenuItem.Text = "Move Parameter Up"
        '
        'MoveParameterDownToolStripMenuItem
        '
        Me.MoveParameterDownToolStripMenuItem.Name = "MoveParameterDownToolStripMenuItem"
        Me.MoveParameterDownToolStripMenuItem.Size = New System.Drawing.Size(257, 22)
        Me.MoveParameterDownToolStripMenuItem.Text = "Move Parameter Down"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(254, 6)
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(257, 22)
        Me.DeleteToolStripMenuItem.Text = "Delete Parameter"
        '
        'DXConstants
        '
        Me.DXConstants.Controls.Add(Me.DataGridViewDXConstants)
        Me.DXConstants.Location = New System.Drawing.Point(4, 24)
        Me.DXConstants.Name = "DXConstants"
        Me.DXConstants.Padding = New System.Windows.Forms.Padding(3)
        Me.DXConstants.Size = New System.Drawing.Size(1756, 845)
        Me.DXConstants.TabIndex = 0
        Me.DXConstants.Text = "Script Parameters"
        Me.DXConstants.UseVisualStyleBackColor = True
        '
        'DataGridViewDXConstants
        '
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewDXConstants.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewDXConstants.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.DataGridViewDXConstants.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridViewDXConstants.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DataGridViewDXConstants.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        ' Under Mono the columns cannot be added while the grid has its new-row placeholder; V_Me_Load allows user rows again.
        Me.DataGridViewDXConstants.AllowUserToAddRows = False
        Me.DataGridViewDXConstants.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ConstantName, Me.Constant_value, Me.InputType, Me.Required, Me.Caption, Me.ExtraProperties, Me.Visibility})
        Me.DataGridViewDXConstants.ContextMenuStrip = Me.ContextMenuConstants
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewDXConstants.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewDXConstants.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewDXConstants.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DataGridViewDXConstants.Location = New System.Drawing.Point(3, 3)
        Me.DataGridViewDXConstants.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.DataGridViewDXConstants.Name = "DataGridViewDXConstants"
        Me.DataGridViewDXConstants.RowHeadersWidth = 62
        Me.DataGridViewDXConstants.Size = New System.Drawing.Size(1750, 839)
        Me.DataGridViewDXConstants.TabIndex = 12
        Me.DataGridViewDXConstants.VirtualMode = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.DXConstants)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(1764, 873)
        Me.TabControl1.TabIndex = 13
        '
        'ConstantName
        '
        Me.ConstantName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.ConstantName.DataPropertyName = "Key"
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConstantName.DefaultCellStyle = DataGridViewCellStyle3
        Me.ConstantName.DividerWidth = 2
        Me.ConstantName.Frozen = True
        Me.ConstantName.HeaderText = "Parameter Name"
        Me.ConstantName.MinimumWidth = 100
        Me.ConstantName.Name = "ConstantName"
        Me.ConstantName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.ConstantName.ToolTipText = "Name of User Parameter"
        '
        'Constant_value
        '
        Me.Constant_value.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Constant_value.DataPropertyName = "Value"
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Constant_value.DefaultCellStyle = DataGridViewCellStyle4
        Me.Constant_value.HeaderText = "Default Parameter Value "
        Me.Constant_value.MinimumWidth = 100
        Me.Constant_value.Name = "Constant_value"
        Me.Constant_value.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Constant_value.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Constant_value.ToolTipText = "Default Value of User Parameter"
        '
        'InputType
        '
        Me.InputType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.InputType.DataPropertyName = "InputType"
        Me.InputType.FillWeight = 20.0!
        Me.InputType.HeaderText = "Type of Constant"
        Me.InputType.MinimumWidth = 8
        Me.InputType.Name = "InputType"
        Me.InputType.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.InputType.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.InputType.Width = 112
        '
        'Required
        '
        Me.Required.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Required.DataPropertyName = "Required"
        Me.Required.HeaderText = "Required"
        Me.Required.MinimumWidth = 8
        Me.Required.Name = "Required"
        Me.Required.ToolTipText = "If required, the script will stop if this parameter is not specified"
        Me.Required.Width = 60
        '
        'Caption
        '
        Me.Caption.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Caption.DataPropertyName = "Caption"
        Me.Caption.HeaderText = "Caption"
        Me.Caption.MinimumWidth = 50
        Me.Caption.Name = "Caption"
        Me.Caption.ToolTipText = "Caption to show to the User"
        '
        'ExtraProperties
        '
        Me.ExtraProperties.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ExtraProperties.DataPropertyName = "ExtraProperties"
        Me.ExtraProperties.HeaderText = "Extra Properties"
        Me.ExtraProperties.MinimumWidth = 50
        Me.ExtraProperties.Name = "ExtraProperties"
        Me.ExtraProperties.ToolTipText = "For User SelectionInput, this field has the selection dropdown items listed sepa" &
    "rated by commas"
        '
        'Visibility
        '
        Me.Visibility.DataPropertyName = "Visibility"
        Me.Visibility.HeaderText = "Show on Web UI?"
        Me.Visibility.Name = "Visibility"
        Me.Visibility.Width = 80
        '
        'V_EditConstants
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(1764, 873)
        Me.Controls.Add(Me.TabControl1)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MinimizeBox = False
        Me.Name = "V_EditConstants"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit DX Parameters and Scriplets (Double-Click for zoom)"
        Me.ContextMenuConstants.ResumeLayout(False)
        CType(Me.BS_Constants, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DXConstants.ResumeLayout(False)
        CType(Me.DataGridViewDXConstants, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BS_Constants As BindingSource
    Friend WithEvents ContextMenuConstants As ContextMenuStrip
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents DisplayCurrentValueOfParameterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReEnterParameterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents MoveParameterUpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoveParameterDownToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents DeleteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DXConstants As TabPage
    Friend WithEvents DataGridViewDXConstants As DataGridView
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents ConstantName As DataGridViewTextBoxColumn
    Friend WithEvents Constant_value As DataGridViewTextBoxColumn
    Friend WithEvents InputType As DataGridViewComboBoxColumn
    Friend WithEvents Required As DataGridViewCheckBoxColumn
    Friend WithEvents Caption As DataGridViewTextBoxColumn
    Friend WithEvents ExtraProperties As DataGridViewTextBoxColumn
    Friend WithEvents Visibility As DataGridViewCheckBoxColumn
End Class
