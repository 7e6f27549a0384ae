<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VS_Import
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VS_Import))
        Me.ToolTipStatus = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelSourceView = New System.Windows.Forms.Label()
        Me.ListViewSourceTables = New System.Windows.Forms.ListView()
        Me.MENU_SourceTable = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MENU_ADDSOURCETABLE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceView_ADDNEWSOURCE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceView_ADDEXISTING = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_CLEAR_EXISTING_TARGET = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.AddAllSourceTablesFromThisScriptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_SourceTable_Edit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceTable_DELETE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_CLONE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceTable_RENAME = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_SOURCETABLE_IMPORT = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceTable_VIEW = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteTableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SOURCETABLERESETALL = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SOURCETABLERESETSTATUS = New System.Windows.Forms.ToolStripMenuItem()
        Me.SourceViewStatusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButtonProject = New System.Windows.Forms.ToolStripLabel()
        Me.DXImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLockButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.MENU_SourceTable.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolTipStatus
        '
        Me.ToolTipStatus.IsBalloon = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.BackColor = System.Drawing.Color.Azure
        Me.TableLayoutPanel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.TableLayoutPanel3.ColumnCount = 3
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 37.32058!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23.92344!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 38.99522!))
        Me.TableLayoutPanel3.Controls.Add(Me.LabelSourceView, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.ListViewSourceTables, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.ToolStrip1, 0, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 5
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.889976!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 95.11002!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 19.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(418, 474)
        Me.TableLayoutPanel3.TabIndex = 37
        '
        'LabelSourceView
        '
        Me.LabelSourceView.AutoSize = True
        Me.LabelSourceView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelSourceView.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Italic)
        Me.LabelSourceView.Location = New System.Drawing.Point(3, 35)
        Me.LabelSourceView.Name = "LabelSourceView"
        Me.LabelSourceView.Size = New System.Drawing.Size(149, 19)
        Me.LabelSourceView.TabIndex = 41
        Me.LabelSourceView.Text = "Source Tables"
        Me.LabelSourceView.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'ListViewSourceTables
        '
        Me.ListViewSourceTables.Alignment = System.Windows.Forms.ListViewAlignment.SnapToGrid
        Me.ListViewSourceTables.AutoArrange = False
        Me.TableLayoutPanel3.SetColumnSpan(Me.ListViewSourceTables, 3)
        Me.ListViewSourceTables.ContextMenuStrip = Me.MENU_SourceTable
        Me.ListViewSourceTables.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewSourceTables.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ListViewSourceTables.GridLines = True
        Me.ListViewSourceTables.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ListViewSourceTables.Location = New System.Drawing.Point(3, 57)
        Me.ListViewSourceTables.MultiSelect = False
        Me.ListViewSourceTables.Name = "ListViewSourceTables"
        Me.ListViewSourceTables.ShowGroups = False
        Me.ListViewSourceTables.ShowItemToolTips = True
        Me.ListViewSourceTables.Size = New System.Drawing.Size(412, 374)
        Me.ListViewSourceTables.TabIndex = 29
        Me.ListViewSourceTables.UseCompatibleStateImageBehavior = False
        '
        'MENU_SourceTable
        '
        Me.MENU_SourceTable.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MENU_SourceTable.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_ADDSOURCETABLE, Me.ToolStripSeparator2, Me.MENU_SourceTable_Edit, Me.MENU_SourceTable_DELETE, Me.MENU_CLONE, Me.MENU_SourceTable_RENAME, Me.ToolStripSeparator3, Me.MENU_SOURCETABLE_IMPORT, Me.MENU_SourceTable_VIEW, Me.ToolStripSeparator1, Me.ToolStripMenuItem1, Me.SourceViewStatusToolStripMenuItem})
        Me.MENU_SourceTable.Name = "ContextMenuStrip1"
        Me.MENU_SourceTable.Size = New System.Drawing.Size(185, 278)
        '
        'MENU_ADDSOURCETABLE
        '
        Me.MENU_ADDSOURCETABLE.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_SourceView_ADDNEWSOURCE, Me.MENU_SourceView_ADDEXISTING, Me.MENU_CLEAR_EXISTING_TARGET, Me.ToolStripSeparator4, Me.AddAllSourceTablesFromThisScriptToolStripMenuItem})
        Me.MENU_ADDSOURCETABLE.Name = "MENU_ADDSOURCETABLE"
        Me.MENU_ADDSOURCETABLE.Size = New System.Drawing.Size(184, 26)
        Me.MENU_ADDSOURCETABLE.Text = "Add"
        '
        'MENU_SourceView_ADDNEWSOURCE
        '
        Me.MENU_SourceView_ADDNEWSOURCE.Name = "MENU_SourceView_ADDNEWSOURCE"
        Me.MENU_SourceView_ADDNEWSOURCE.Size = New System.Drawing.Size(268, 22)
        Me.MENU_SourceView_ADDNEWSOURCE.Text = "New Source Table"
        '
        'MENU_SourceView_ADDEXISTING
        '
        Me.MENU_SourceView_ADDEXISTING.Name = "MENU_SourceView_ADDEXISTING"
        Me.MENU_SourceView_ADDEXISTING.Size = New System.Drawing.Size(268, 22)
        Me.MENU_SourceView_ADDEXISTING.Text = "Existing Source Table"
        '
        'MENU_CLEAR_EXISTING_TARGET
        '
        Me.MENU_CLEAR_EXISTING_TARGET.Name = "MENU_CLEAR_EXISTING_TARGET"
        Me.MENU_CLEAR_EXISTING_TARGET.Size = New System.Drawing.Size(268, 22)
        Me.MENU_CLEAR_EXISTING_TARGET.Text = "Clear Existing Target Table"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(265, 6)
        '
        'AddAllSourceTablesFromThisScriptToolStripMenuItem
        '
        Me.AddAllSourceTablesFromThisScriptToolStripMenuItem.Name = "AddAllSourceTablesFromThisScriptToolStripMenuItem"
        Me.AddAllSourceTablesFromThisScriptToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.AddAllSourceTablesFromThisScriptToolStripMenuItem.Text = "Add All SourceTables from this script"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(181, 6)
        '
        'MENU_SourceTable_Edit
        '
        Me.MENU_SourceTable_Edit.MergeAction = System.Windows.Forms.MergeAction.Remove
        Me.MENU_SourceTable_Edit.Name = "MENU_SourceTable_Edit"
        Me.MENU_SourceTable_Edit.Size = New System.Drawing.Size(184, 26)
        Me.MENU_SourceTable_Edit.Text = "Edit Table"
        '
        'MENU_SourceTable_DELETE
        '
        Me.MENU_SourceTable_DELETE.Name = "MENU_SourceTable_DELETE"
        Me.MENU_SourceTable_DELETE.Size = New System.Drawing.Size(184, 26)
        Me.MENU_SourceTable_DELETE.Text = "Remove Table"
        '
        'MENU_CLONE
        '
        Me.MENU_CLONE.Name = "MENU_CLONE"
        Me.MENU_CLONE.Size = New System.Drawing.Size(184, 26)
        Me.MENU_CLONE.Text = "Clone"
        '
        'MENU_SourceTable_RENAME
        '
        Me.MENU_SourceTable_RENAME.Name = "MENU_SourceTable_RENAME"
        Me.MENU_SourceTable_RENAME.Size = New System.Drawing.Size(184, 26)
        Me.MENU_SourceTable_RENAME.Text = "Rename Table"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(181, 6)
        '
        'MENU_SOURCETABLE_IMPORT
        '
        Me.MENU_SOURCETABLE_IMPORT.Name = "MENU_SOURCETABLE_IMPORT"
        Me.MENU_SOURCETABLE_IMPORT.Size = New System.Drawing.Size(184, 26)
        Me.MENU_SOURCETABLE_IMPORT.Text = "Import"
        '
        'MENU_SourceTable_VIEW
        '
        Me.MENU_SourceTable_VIEW.Name = "MENU_SourceTable_VIEW"
        Me.MENU_SourceTable_VIEW.Size = New System.Drawing.Size(184, 26)
        Me.MENU_SourceTable_VIEW.Text = "View Data"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(181, 6)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteTableToolStripMenuItem, Me.MENU_SOURCETABLERESETALL, Me.MENU_SOURCETABLERESETSTATUS})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(184, 26)
        Me.ToolStripMenuItem1.Text = "Reset Table"
        '
        'DeleteTableToolStripMenuItem
        '
        Me.DeleteTableToolStripMenuItem.Name = "DeleteTableToolStripMenuItem"
        Me.DeleteTableToolStripMenuItem.Size = New System.Drawing.Size(282, 22)
        Me.DeleteTableToolStripMenuItem.Text = "Inialize"
        '
        'MENU_SOURCETABLERESETALL
        '
        Me.MENU_SOURCETABLERESETALL.Name = "MENU_SOURCETABLERESETALL"
        Me.MENU_SOURCETABLERESETALL.Size = New System.Drawing.Size(282, 22)
        Me.MENU_SOURCETABLERESETALL.Text = "ReCreate Table with No Data"
        '
        'MENU_SOURCETABLERESETSTATUS
        '
        Me.MENU_SOURCETABLERESETSTATUS.Name = "MENU_SOURCETABLERESETSTATUS"
        Me.MENU_SOURCETABLERESETSTATUS.Size = New System.Drawing.Size(282, 22)
        Me.MENU_SOURCETABLERESETSTATUS.Text = "Only Reset Execution Status (Keep data)"
        '
        'SourceViewStatusToolStripMenuItem
        '
        Me.SourceViewStatusToolStripMenuItem.Image = My.Resources.SDResources.StatusInformation_cyan_32x
        Me.SourceViewStatusToolStripMenuItem.Name = "SourceViewStatusToolStripMenuItem"
        Me.SourceViewStatusToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.SourceViewStatusToolStripMenuItem.Text = "Item Status"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer))
        Me.ToolStrip1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.TableLayoutPanel3.SetColumnSpan(Me.ToolStrip1, 3)
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStrip1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonProject})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(418, 35)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 42
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButtonProject
        '
        Me.ToolStripButtonProject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripButtonProject.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonProject.Name = "ToolStripButtonProject"
        Me.ToolStripButtonProject.Size = New System.Drawing.Size(82, 32)
        Me.ToolStripButtonProject.Text = "Import"
        '
        'DXImageList
        '
        Me.DXImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.DXImageList.ImageSize = New System.Drawing.Size(32, 32)
        Me.DXImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.StatusLockButton})
        Me.StatusStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 474)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(418, 26)
        Me.StatusStrip1.TabIndex = 43
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusLabel
        '
        Me.StatusLabel.BackColor = System.Drawing.Color.White
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(67, 15)
        Me.StatusLabel.Text = "StatusLabel"
        '
        'StatusLockButton
        '
        Me.StatusLockButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), System.Drawing.Image)
        Me.StatusLockButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusLockButton.Name = "StatusLockButton"
        Me.StatusLockButton.Size = New System.Drawing.Size(36, 24)
        Me.StatusLockButton.Text = "ToolStripSplitButton1"
        Me.StatusLockButton.ToolTipText = "StatusLockButton"
        '
        'VS_Import
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(418, 500)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.KeyPreview = True
        Me.Name = "VS_Import"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Details"
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.MENU_SourceTable.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ToolTipStatus As ToolTip
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents MENU_SourceTable As ContextMenuStrip
    Friend WithEvents MENU_ADDSOURCETABLE As ToolStripMenuItem
    Friend WithEvents MENU_SourceView_ADDNEWSOURCE As ToolStripMenuItem
    Friend WithEvents MENU_SourceView_ADDEXISTING As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents MENU_SourceTable_Edit As ToolStripMenuItem
    Friend WithEvents MENU_SourceTable_RENAME As ToolStripMenuItem
    Friend WithEvents MENU_SourceTable_DELETE As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents MENU_SOURCETABLE_IMPORT As ToolStripMenuItem
    Friend WithEvents MENU_SourceTable_VIEW As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents DXImageList As ImageList
    Friend WithEvents ListViewSourceTables As ListView
    Friend WithEvents LabelSourceView As Label
    Friend WithEvents SourceViewStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButtonProject As ToolStripLabel
    Friend WithEvents MENU_CLONE As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents MENU_SOURCETABLERESETALL As ToolStripMenuItem
    Friend WithEvents MENU_SOURCETABLERESETSTATUS As ToolStripMenuItem
    Friend WithEvents MENU_CLEAR_EXISTING_TARGET As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents AddAllSourceTablesFromThisScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteTableToolStripMenuItem As ToolStripMenuItem
End Class
