<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VS_GenericStep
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VS_GenericStep))
        StatusStrip1 = New StatusStrip()
        StatusLabel = New ToolStripStatusLabel()
        StatusLockButton = New ToolStripSplitButton()
        miniToolStrip = New ToolStrip()
        ToolStrip1 = New ToolStrip()
        ToolStripButtonProject = New ToolStripLabel()
        TableLayoutPanel1 = New TableLayoutPanel()
        PropertyGrid1 = New PropertyGrid()
        StatusStrip1.SuspendLayout()
        ToolStrip1.SuspendLayout()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(20, 20)
        StatusStrip1.Items.AddRange(New ToolStripItem() {StatusLabel, StatusLockButton})
        StatusStrip1.Location = New Point(0, 390)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Padding = New Padding(0, 0, 2, 0)
        StatusStrip1.Size = New Size(472, 26)
        StatusStrip1.TabIndex = 43
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(67, 21)
        StatusLabel.Text = "StatusLabel"
        ' 
        ' StatusLockButton
        ' 
        StatusLockButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), Image)
        StatusLockButton.ImageTransparentColor = Color.Magenta
        StatusLockButton.Name = "StatusLockButton"
        StatusLockButton.Size = New Size(36, 24)
        StatusLockButton.Text = "ToolStripSplitButton1"
        ' 
        ' miniToolStrip
        ' 
        miniToolStrip.AccessibleName = "New item selection"
        miniToolStrip.AccessibleRole = AccessibleRole.ButtonDropDown
        miniToolStrip.AutoSize = False
        miniToolStrip.BackColor = Color.FromArgb(CByte(234), CByte(234), CByte(234))
        miniToolStrip.CanOverflow = False
        miniToolStrip.Dock = DockStyle.None
        miniToolStrip.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        miniToolStrip.GripStyle = ToolStripGripStyle.Hidden
        miniToolStrip.ImageScalingSize = New Size(24, 24)
        miniToolStrip.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
        miniToolStrip.Location = New Point(161, 13)
        miniToolStrip.Name = "miniToolStrip"
        miniToolStrip.Size = New Size(585, 54)
        miniToolStrip.Stretch = True
        miniToolStrip.TabIndex = 14
        ' 
        ' ToolStrip1
        ' 
        ToolStrip1.BackColor = Color.FromArgb(CByte(234), CByte(234), CByte(234))
        ToolStrip1.Dock = DockStyle.Fill
        ToolStrip1.Font = New Font("Segoe UI", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        ToolStrip1.ImageScalingSize = New Size(20, 20)
        ToolStrip1.Items.AddRange(New ToolStripItem() {ToolStripButtonProject})
        ToolStrip1.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
        ToolStrip1.Location = New Point(0, 0)
        ToolStrip1.Name = "ToolStrip1"
        ToolStrip1.Padding = New Padding(0, 0, 0, 0)
        ToolStrip1.Size = New Size(472, 8)
        ToolStrip1.Stretch = True
        ToolStrip1.TabIndex = 14
        ToolStrip1.Text = "ToolStrip1"
        ' 
        ' ToolStripButtonProject
        ' 
        ToolStripButtonProject.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        ToolStripButtonProject.Image = My.Resources.SDResources.Script
        ToolStripButtonProject.ImageTransparentColor = Color.Magenta
        ToolStripButtonProject.Name = "ToolStripButtonProject"
        ToolStripButtonProject.Size = New Size(115, 5)
        ToolStripButtonProject.Text = "Project File"
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanel1.ColumnCount = 1
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Controls.Add(PropertyGrid1, 0, 1)
        TableLayoutPanel1.Controls.Add(ToolStrip1, 0, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Margin = New Padding(0, 1, 0, 1)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 2
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 8F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 4.963504F))
        TableLayoutPanel1.Size = New Size(472, 390)
        TableLayoutPanel1.TabIndex = 3
        ' 
        ' PropertyGrid1
        ' 
        PropertyGrid1.BackColor = SystemColors.Control
        PropertyGrid1.Dock = DockStyle.Fill
        PropertyGrid1.Location = New Point(0, 8)
        PropertyGrid1.Margin = New Padding(0, 0, 0, 0)
        PropertyGrid1.Name = "PropertyGrid1"
        PropertyGrid1.Size = New Size(472, 382)
        PropertyGrid1.TabIndex = 20
        ' 
        ' VS_GenericStep
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(472, 416)
        Controls.Add(TableLayoutPanel1)
        Controls.Add(StatusStrip1)
        Margin = New Padding(0, 1, 0, 1)
        Name = "VS_GenericStep"
        Text = "BLC_GROUP_VIEW"
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents miniToolStrip As ToolStrip
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButtonProject As ToolStripLabel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents PropertyGrid1 As System.Windows.Forms.PropertyGrid
End Class
