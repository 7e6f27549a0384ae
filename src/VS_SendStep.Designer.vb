<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VS_SendStep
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VS_SendStep))
        TableLayoutPanel1 = New TableLayoutPanel()
        Label2 = New Label()
        ToolStrip1 = New ToolStrip()
        ToolStripButtonProject = New ToolStripLabel()
        SendCategory = New ComboBox()
        Label1 = New Label()
        LinkLabel1 = New LinkLabel()
        StatusStrip1 = New StatusStrip()
        StatusLabel = New ToolStripStatusLabel()
        StatusLockButton = New ToolStripSplitButton()
        TableLayoutPanel1.SuspendLayout()
        ToolStrip1.SuspendLayout()
        StatusStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanel1.ColumnCount = 1
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Controls.Add(Label2, 0, 3)
        TableLayoutPanel1.Controls.Add(ToolStrip1, 0, 0)
        TableLayoutPanel1.Controls.Add(SendCategory, 0, 2)
        TableLayoutPanel1.Controls.Add(Label1, 0, 1)
        TableLayoutPanel1.Controls.Add(LinkLabel1, 0, 4)
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Margin = New Padding(4, 5, 4, 5)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 7
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 54F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 10.92896F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 6.557377F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 10.74681F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 20.03643F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 51.73042F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 15F))
        TableLayoutPanel1.Size = New Size(585, 756)
        TableLayoutPanel1.TabIndex = 3
        ' 
        ' Label2
        ' 
        Label2.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label2.AutoSize = True
        Label2.Font = New Font("Microsoft Sans Serif", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label2.Location = New Point(3, 215)
        Label2.Name = "Label2"
        Label2.Size = New Size(144, 32)
        Label2.TabIndex = 17
        Label2.Text = "Properties"
        Label2.TextAlign = ContentAlignment.BottomLeft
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
        ToolStrip1.Size = New Size(585, 54)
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
        ToolStripButtonProject.Size = New Size(161, 49)
        ToolStripButtonProject.Text = "Project File"
        ' 
        ' SendCategory
        ' 
        SendCategory.Dock = DockStyle.Fill
        SendCategory.DropDownStyle = ComboBoxStyle.DropDownList
        SendCategory.FormattingEnabled = True
        SendCategory.Location = New Point(4, 134)
        SendCategory.Margin = New Padding(4, 5, 4, 5)
        SendCategory.Name = "SendCategory"
        SendCategory.Size = New Size(577, 28)
        SendCategory.TabIndex = 15
        ' 
        ' Label1
        ' 
        Label1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label1.AutoSize = True
        Label1.Font = New Font("Microsoft Sans Serif", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label1.Location = New Point(3, 97)
        Label1.Name = "Label1"
        Label1.Size = New Size(151, 32)
        Label1.TabIndex = 16
        Label1.Text = "Send Type"
        Label1.TextAlign = ContentAlignment.BottomLeft
        ' 
        ' LinkLabel1
        ' 
        LinkLabel1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        LinkLabel1.AutoSize = True
        LinkLabel1.Font = New Font("Microsoft Sans Serif", 13.8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LinkLabel1.Location = New Point(3, 247)
        LinkLabel1.Name = "LinkLabel1"
        LinkLabel1.Size = New Size(579, 137)
        LinkLabel1.TabIndex = 18
        LinkLabel1.TabStop = True
        LinkLabel1.Text = "Properties"
        LinkLabel1.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(20, 20)
        StatusStrip1.Items.AddRange(New ToolStripItem() {StatusLabel, StatusLockButton})
        StatusStrip1.Location = New Point(0, 757)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Padding = New Padding(1, 0, 21, 0)
        StatusStrip1.Size = New Size(585, 32)
        StatusStrip1.TabIndex = 43
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(101, 25)
        StatusLabel.Text = "StatusLabel"
        ' 
        ' StatusLockButton
        ' 
        StatusLockButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), Image)
        StatusLockButton.ImageTransparentColor = Color.Magenta
        StatusLockButton.Name = "StatusLockButton"
        StatusLockButton.Size = New Size(41, 29)
        StatusLockButton.Text = "ToolStripSplitButton1"
        ' 
        ' VS_SendStep
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(585, 789)
        Controls.Add(TableLayoutPanel1)
        Controls.Add(StatusStrip1)
        Margin = New Padding(4, 5, 4, 5)
        Name = "VS_SendStep"
        Text = "BLC_GROUP_VIEW"
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButtonProject As ToolStripLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents SendCategory As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents LinkLabel1 As LinkLabel
End Class
