<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class V_STATUS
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
        components = New ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(V_STATUS))
        ToolTip1 = New ToolTip(components)
        ListBox_History = New ListBox()
        TableLayoutPanel3 = New TableLayoutPanel()
        StatusStrip1 = New StatusStrip()
        StatusLabelShort = New ToolStripStatusLabel()
        StatusLockButton = New ToolStripSplitButton()
        PropertyGrid1 = New PropertyGrid()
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
        ToolStripSeparator1 = New ToolStripSeparator()
        AllStatusFieldsToolStripMenuItem = New ToolStripMenuItem()
        ResetCompletelyToolStripMenuItem1 = New ToolStripMenuItem()
        RemoveFromDatabaseToolStripMenuItem = New ToolStripMenuItem()
        ListParentsToolStripMenuItem = New ToolStripMenuItem()
        LockingToolStripMenuItem = New ToolStripMenuItem()
        InfToolStripMenuItem = New ToolStripMenuItem()
        ReleaseAlllLocksToolStripMenuItem = New ToolStripMenuItem()
        miniToolStrip = New StatusStrip()
        TableLayoutPanel3.SuspendLayout()
        StatusStrip1.SuspendLayout()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' ListBox_History
        ' 
        ListBox_History.Dock = DockStyle.Fill
        ListBox_History.DrawMode = DrawMode.OwnerDrawVariable
        ListBox_History.FormattingEnabled = True
        ListBox_History.HorizontalScrollbar = True
        ListBox_History.ItemHeight = 22
        ListBox_History.Items.AddRange(New Object() {"qweqwrewqfeg fdg fdgerg dfgfdbvcbcvqweqweweqweqwrewrewrewrewweteqwtwtwetewtwetewtwetewt", "sdfsdfasgsdfgfadgsdfg"})
        ListBox_History.Location = New Point(3, 401)
        ListBox_History.Name = "ListBox_History"
        ListBox_History.Size = New Size(1421, 503)
        ListBox_History.TabIndex = 11
        ToolTip1.SetToolTip(ListBox_History, "Log Entries for this DX Objects")
        ' 
        ' TableLayoutPanel3
        ' 
        TableLayoutPanel3.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanel3.ColumnCount = 1
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 600F))
        TableLayoutPanel3.Controls.Add(ListBox_History, 0, 4)
        TableLayoutPanel3.Controls.Add(StatusStrip1, 0, 1)
        TableLayoutPanel3.Controls.Add(PropertyGrid1, 0, 2)
        TableLayoutPanel3.Dock = DockStyle.Fill
        TableLayoutPanel3.GrowStyle = TableLayoutPanelGrowStyle.FixedSize
        TableLayoutPanel3.Location = New Point(0, 24)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        TableLayoutPanel3.RowCount = 5
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 4F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 40F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 350F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 4F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle())
        TableLayoutPanel3.Size = New Size(1427, 807)
        TableLayoutPanel3.TabIndex = 37
        ToolTip1.SetToolTip(TableLayoutPanel3, "Locked")
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.Dock = DockStyle.Fill
        StatusStrip1.ImageScalingSize = New Size(24, 24)
        StatusStrip1.Items.AddRange(New ToolStripItem() {StatusLabelShort, StatusLockButton})
        StatusStrip1.Location = New Point(0, 4)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.RenderMode = ToolStripRenderMode.Professional
        StatusStrip1.Size = New Size(1427, 40)
        StatusStrip1.SizingGrip = False
        StatusStrip1.TabIndex = 19
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' StatusLabelShort
        ' 
        StatusLabelShort.BorderSides = ToolStripStatusLabelBorderSides.All
        StatusLabelShort.DisplayStyle = ToolStripItemDisplayStyle.Text
        StatusLabelShort.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        StatusLabelShort.Name = "StatusLabelShort"
        StatusLabelShort.Size = New Size(1372, 35)
        StatusLabelShort.Spring = True
        StatusLabelShort.Text = "StatusLabel"
        StatusLabelShort.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' StatusLockButton
        ' 
        StatusLockButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        StatusLockButton.Image = My.Resources.SDResources.Lock_32x
        StatusLockButton.ImageTransparentColor = Color.Magenta
        StatusLockButton.Name = "StatusLockButton"
        StatusLockButton.Size = New Size(40, 38)
        StatusLockButton.Text = "ToolStripSplitButton1"
        ' 
        ' PropertyGrid1
        ' 
        PropertyGrid1.BackColor = SystemColors.Window
        PropertyGrid1.Dock = DockStyle.Fill
        PropertyGrid1.Location = New Point(3, 47)
        PropertyGrid1.Name = "PropertyGrid1"
        PropertyGrid1.Size = New Size(1421, 344)
        PropertyGrid1.TabIndex = 20
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.ImageScalingSize = New Size(24, 24)
        MenuStrip1.Items.AddRange(New ToolStripItem() {ItemStatusToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(1427, 24)
        MenuStrip1.TabIndex = 38
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' ItemStatusToolStripMenuItem
        ' 
        ItemStatusToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {OverrideToolStripMenuItem, ClearToolStripMenuItem, ListParentsToolStripMenuItem, LockingToolStripMenuItem})
        ItemStatusToolStripMenuItem.Name = "ItemStatusToolStripMenuItem"
        ItemStatusToolStripMenuItem.Size = New Size(78, 20)
        ItemStatusToolStripMenuItem.Text = "Item Status"
        ' 
        ' OverrideToolStripMenuItem
        ' 
        OverrideToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {NoOverrideToolStripMenuItem, ReadyToolStripMenuItem, ExecutedOkToolStripMenuItem, ReconciledSuccessfullyToolStripMenuItem, ErrorsToolStripMenuItem})
        OverrideToolStripMenuItem.Name = "OverrideToolStripMenuItem"
        OverrideToolStripMenuItem.Size = New Size(180, 22)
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
        ClearToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {MessagesOnlyToolStripMenuItem, ToolStripSeparator1, AllStatusFieldsToolStripMenuItem, ResetCompletelyToolStripMenuItem1, RemoveFromDatabaseToolStripMenuItem})
        ClearToolStripMenuItem.Name = "ClearToolStripMenuItem"
        ClearToolStripMenuItem.Size = New Size(180, 22)
        ClearToolStripMenuItem.Text = "Reset"
        ' 
        ' MessagesOnlyToolStripMenuItem
        ' 
        MessagesOnlyToolStripMenuItem.Name = "MessagesOnlyToolStripMenuItem"
        MessagesOnlyToolStripMenuItem.Size = New Size(298, 22)
        MessagesOnlyToolStripMenuItem.Text = "Verify Status"
        MessagesOnlyToolStripMenuItem.ToolTipText = "Removing all messages  will return "
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(295, 6)
        ' 
        ' AllStatusFieldsToolStripMenuItem
        ' 
        AllStatusFieldsToolStripMenuItem.Name = "AllStatusFieldsToolStripMenuItem"
        AllStatusFieldsToolStripMenuItem.Size = New Size(298, 22)
        AllStatusFieldsToolStripMenuItem.Text = "Reset Execution Status Only"
        AllStatusFieldsToolStripMenuItem.ToolTipText = "Reset Execution Status (Objects that belong to this object will not be affected, therefore the resulting status will depend on them)"
        ' 
        ' ResetCompletelyToolStripMenuItem1
        ' 
        ResetCompletelyToolStripMenuItem1.Name = "ResetCompletelyToolStripMenuItem1"
        ResetCompletelyToolStripMenuItem1.Size = New Size(298, 22)
        ResetCompletelyToolStripMenuItem1.Text = "Reset Structure and Data"
        ResetCompletelyToolStripMenuItem1.ToolTipText = resources.GetString("ResetCompletelyToolStripMenuItem1.ToolTipText")
        ' 
        ' RemoveFromDatabaseToolStripMenuItem
        ' 
        RemoveFromDatabaseToolStripMenuItem.Name = "RemoveFromDatabaseToolStripMenuItem"
        RemoveFromDatabaseToolStripMenuItem.Size = New Size(298, 22)
        RemoveFromDatabaseToolStripMenuItem.Text = "Remove Structure and Data from Database"
        ' 
        ' ListParentsToolStripMenuItem
        ' 
        ListParentsToolStripMenuItem.Name = "ListParentsToolStripMenuItem"
        ListParentsToolStripMenuItem.Size = New Size(180, 22)
        ListParentsToolStripMenuItem.Text = "Where used"
        ' 
        ' LockingToolStripMenuItem
        ' 
        LockingToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {InfToolStripMenuItem, ReleaseAlllLocksToolStripMenuItem})
        LockingToolStripMenuItem.Name = "LockingToolStripMenuItem"
        LockingToolStripMenuItem.Size = New Size(180, 22)
        LockingToolStripMenuItem.Text = "Locking"
        ' 
        ' InfToolStripMenuItem
        ' 
        InfToolStripMenuItem.Name = "InfToolStripMenuItem"
        InfToolStripMenuItem.Size = New Size(166, 22)
        InfToolStripMenuItem.Text = "Information"
        ' 
        ' ReleaseAlllLocksToolStripMenuItem
        ' 
        ReleaseAlllLocksToolStripMenuItem.Name = "ReleaseAlllLocksToolStripMenuItem"
        ReleaseAlllLocksToolStripMenuItem.Size = New Size(166, 22)
        ReleaseAlllLocksToolStripMenuItem.Text = "Release Alll Locks"
        ' 
        ' miniToolStrip
        ' 
        miniToolStrip.AccessibleName = "New item selection"
        miniToolStrip.AccessibleRole = AccessibleRole.ButtonDropDown
        miniToolStrip.AutoSize = False
        miniToolStrip.Dock = DockStyle.None
        miniToolStrip.ImageScalingSize = New Size(24, 24)
        miniToolStrip.Location = New Point(1350, 51)
        miniToolStrip.Name = "miniToolStrip"
        miniToolStrip.RenderMode = ToolStripRenderMode.Professional
        miniToolStrip.Size = New Size(1348, 40)
        miniToolStrip.SizingGrip = False
        miniToolStrip.TabIndex = 19
        ' 
        ' V_STATUS
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        AutoSize = True
        BackColor = SystemColors.Window
        ClientSize = New Size(1427, 831)
        Controls.Add(TableLayoutPanel3)
        Controls.Add(MenuStrip1)
        Font = New Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ForeColor = SystemColors.ActiveCaptionText
        MainMenuStrip = MenuStrip1
        Name = "V_STATUS"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Details"
        TableLayoutPanel3.ResumeLayout(False)
        TableLayoutPanel3.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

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
    Friend WithEvents ResetCompletelyToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents miniToolStrip As StatusStrip
    Friend WithEvents StatusLabelShort As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents ListBox_History As System.Windows.Forms.ListBox
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents PropertyGrid1 As PropertyGrid
    Friend WithEvents LockingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InfToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReleaseAlllLocksToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoveFromDatabaseToolStripMenuItem As ToolStripMenuItem
End Class
