<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class V_APP_STATUS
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
        components = New ComponentModel.Container()
        TableLayoutPanel3 = New TableLayoutPanel()
        ListBoxJobRunning = New ListBox()
        ListBox1 = New ListBox()
        Button_Refresh = New Button()
        ToolTip1 = New ToolTip(components)
        MenuStrip1 = New MenuStrip()
        ItemStatusToolStripMenuItem = New ToolStripMenuItem()
        OverrideToolStripMenuItem = New ToolStripMenuItem()
        NoOverrideToolStripMenuItem = New ToolStripMenuItem()
        ReadyToolStripMenuItem = New ToolStripMenuItem()
        ExecutedOkToolStripMenuItem = New ToolStripMenuItem()
        ReconciledSuccessfullyToolStripMenuItem = New ToolStripMenuItem()
        ErrorsToolStripMenuItem = New ToolStripMenuItem()
        ClearToolStripMenuItem = New ToolStripMenuItem()
        MessagesOnlyToolStripMenuItem = New ToolStripMenuItem()
        AllStatusFieldsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        ListParentsToolStripMenuItem = New ToolStripMenuItem()
        TableLayoutPanel3.SuspendLayout()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel3
        ' 
        TableLayoutPanel3.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanel3.ColumnCount = 3
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 4.8638434F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 95.13615F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 66F))
        TableLayoutPanel3.Controls.Add(ListBoxJobRunning, 1, 1)
        TableLayoutPanel3.Controls.Add(ListBox1, 1, 2)
        TableLayoutPanel3.Controls.Add(Button_Refresh, 2, 1)
        TableLayoutPanel3.Dock = DockStyle.Fill
        TableLayoutPanel3.Location = New Point(0, 0)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        TableLayoutPanel3.RowCount = 4
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 6.641124F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 43.441467F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 49.929478F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Absolute, 73F))
        TableLayoutPanel3.Size = New Size(1932, 783)
        TableLayoutPanel3.TabIndex = 37
        ToolTip1.SetToolTip(TableLayoutPanel3, "Locked")
        ' 
        ' ListBoxJobRunning
        ' 
        ListBoxJobRunning.Dock = DockStyle.Fill
        ListBoxJobRunning.FormattingEnabled = True
        ListBoxJobRunning.Location = New Point(93, 50)
        ListBoxJobRunning.Name = "ListBoxJobRunning"
        ListBoxJobRunning.Size = New Size(1769, 302)
        ListBoxJobRunning.TabIndex = 20
        ' 
        ' ListBox1
        ' 
        ListBox1.Dock = DockStyle.Fill
        ListBox1.FormattingEnabled = True
        ListBox1.Location = New Point(93, 358)
        ListBox1.Name = "ListBox1"
        ListBox1.Size = New Size(1769, 348)
        ListBox1.TabIndex = 23
        ' 
        ' Button_Refresh
        ' 
        Button_Refresh.AutoSize = True
        Button_Refresh.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Button_Refresh.Dock = DockStyle.Fill
        Button_Refresh.Image = My.Resources.SDResources.Refresh_32x
        Button_Refresh.Location = New Point(1868, 50)
        Button_Refresh.Name = "Button_Refresh"
        Button_Refresh.Size = New Size(61, 302)
        Button_Refresh.TabIndex = 25
        Button_Refresh.TextImageRelation = TextImageRelation.ImageBeforeText
        Button_Refresh.UseVisualStyleBackColor = True
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.ImageScalingSize = New Size(24, 24)
        MenuStrip1.Items.AddRange(New ToolStripItem() {ItemStatusToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(533, 33)
        MenuStrip1.TabIndex = 38
        MenuStrip1.Text = "MenuStrip1"
        MenuStrip1.Visible = False
        ' 
        ' ItemStatusToolStripMenuItem
        ' 
        ItemStatusToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {OverrideToolStripMenuItem, ClearToolStripMenuItem, ListParentsToolStripMenuItem})
        ItemStatusToolStripMenuItem.Name = "ItemStatusToolStripMenuItem"
        ItemStatusToolStripMenuItem.Size = New Size(78, 29)
        ItemStatusToolStripMenuItem.Text = "Item Status"
        ItemStatusToolStripMenuItem.Visible = False
        ' 
        ' OverrideToolStripMenuItem
        ' 
        OverrideToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {NoOverrideToolStripMenuItem, ReadyToolStripMenuItem, ExecutedOkToolStripMenuItem, ReconciledSuccessfullyToolStripMenuItem, ErrorsToolStripMenuItem})
        OverrideToolStripMenuItem.Name = "OverrideToolStripMenuItem"
        OverrideToolStripMenuItem.Size = New Size(179, 22)
        OverrideToolStripMenuItem.Text = "Temporary Override"
        ' 
        ' NoOverrideToolStripMenuItem
        ' 
        NoOverrideToolStripMenuItem.Name = "NoOverrideToolStripMenuItem"
        NoOverrideToolStripMenuItem.Size = New Size(199, 22)
        NoOverrideToolStripMenuItem.Text = "No Override"
        ' 
        ' ReadyToolStripMenuItem
        ' 
        ReadyToolStripMenuItem.Name = "ReadyToolStripMenuItem"
        ReadyToolStripMenuItem.Size = New Size(199, 22)
        ReadyToolStripMenuItem.Text = "Ready"
        ' 
        ' ExecutedOkToolStripMenuItem
        ' 
        ExecutedOkToolStripMenuItem.Name = "ExecutedOkToolStripMenuItem"
        ExecutedOkToolStripMenuItem.Size = New Size(199, 22)
        ExecutedOkToolStripMenuItem.Text = "Executed Successfully"
        ' 
        ' ReconciledSuccessfullyToolStripMenuItem
        ' 
        ReconciledSuccessfullyToolStripMenuItem.Name = "ReconciledSuccessfullyToolStripMenuItem"
        ReconciledSuccessfullyToolStripMenuItem.Size = New Size(199, 22)
        ReconciledSuccessfullyToolStripMenuItem.Text = "Reconciled Successfully"
        ' 
        ' ErrorsToolStripMenuItem
        ' 
        ErrorsToolStripMenuItem.Name = "ErrorsToolStripMenuItem"
        ErrorsToolStripMenuItem.Size = New Size(199, 22)
        ErrorsToolStripMenuItem.Text = "Errors"
        ' 
        ' ClearToolStripMenuItem
        ' 
        ClearToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {MessagesOnlyToolStripMenuItem, AllStatusFieldsToolStripMenuItem, ToolStripSeparator1})
        ClearToolStripMenuItem.Name = "ClearToolStripMenuItem"
        ClearToolStripMenuItem.Size = New Size(179, 22)
        ClearToolStripMenuItem.Text = "Reset"
        ' 
        ' MessagesOnlyToolStripMenuItem
        ' 
        MessagesOnlyToolStripMenuItem.Name = "MessagesOnlyToolStripMenuItem"
        MessagesOnlyToolStripMenuItem.Size = New Size(269, 22)
        MessagesOnlyToolStripMenuItem.Text = "Ignore Error Messages"
        MessagesOnlyToolStripMenuItem.ToolTipText = "Removing all messages  will return "
        ' 
        ' AllStatusFieldsToolStripMenuItem
        ' 
        AllStatusFieldsToolStripMenuItem.Name = "AllStatusFieldsToolStripMenuItem"
        AllStatusFieldsToolStripMenuItem.Size = New Size(269, 22)
        AllStatusFieldsToolStripMenuItem.Text = "Reset Execution Status for this Object"
        AllStatusFieldsToolStripMenuItem.ToolTipText = "Reset Execution Status (Objects that belong to this object will not be affected, therefore the resulting status will depend on them)"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(266, 6)
        ' 
        ' ListParentsToolStripMenuItem
        ' 
        ListParentsToolStripMenuItem.Name = "ListParentsToolStripMenuItem"
        ListParentsToolStripMenuItem.Size = New Size(179, 22)
        ListParentsToolStripMenuItem.Text = "List Parents"
        ' 
        ' V_APP_STATUS
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = SystemColors.Window
        ClientSize = New Size(1932, 783)
        Controls.Add(TableLayoutPanel3)
        Controls.Add(MenuStrip1)
        Font = New Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ForeColor = SystemColors.ActiveCaptionText
        MainMenuStrip = MenuStrip1
        Name = "V_APP_STATUS"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Details"
        TableLayoutPanel3.ResumeLayout(False)
        TableLayoutPanel3.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ItemStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OverrideToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReadyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExecutedOkToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReconciledSuccessfullyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NoOverrideToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ErrorsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MessagesOnlyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllStatusFieldsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListParentsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ListBoxJobRunning As ListBox
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents Button_Refresh As Button
End Class
