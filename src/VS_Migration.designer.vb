Partial Class VS_Migration
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VS_Migration))
        Me.ToolTipStatus = New ToolTip(Me.components)
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonTargetTable = New System.Windows.Forms.Button()
        Me.MENU_TargetTable = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_TARGETTABLE_APPEND = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_TARGET_ADOPTSOURCEFIELDS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_Target_EDIT = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_TARGET_RENAME = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_TARGET_VIEW = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_TARGET_EXPORT = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ResetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AllObjectsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OnlyStatusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OnlyMessagesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TargetTableStatusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ButtonTranslate = New System.Windows.Forms.Button()
        Me.MENU_Translations = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.JoinSourcetablesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LeftJoinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InnerJoinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OuterJoinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AppendToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CompareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CrossJoinToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.DisplayCurrentJoinsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_TRANLSATIONS_PROPOSE = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_TRANSLATIONS_EDIT = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_TRANSLATIONExecute = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.MENU_Translations_ItemStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.LabelSourceView = New System.Windows.Forms.Label()
        Me.ListViewSourceTables = New System.Windows.Forms.ListView()
        Me.MENU_SourceTable = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MENU_ADDSOURCETABLE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceView_ADDNEWSOURCE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceView_ADDEXISTING = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceView_ADDEXISTINGSOURCE = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SourceView_ADDEXISTINGTARGET = New System.Windows.Forms.ToolStripMenuItem()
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
        Me.MENU_SOURCETABLERESETALL = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateTableWithNoDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_SOURCETABLERESETSTATUS = New System.Windows.Forms.ToolStripMenuItem()
        Me.SourceViewStatusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButtonProject = New System.Windows.Forms.ToolStripLabel()
        Me.TextBoxTargetTable = New System.Windows.Forms.TextBox()
        Me.LabelAppending = New System.Windows.Forms.Label()
        Me.Label_translationsummary = New System.Windows.Forms.Label()
        Me.Label_TargetKeys = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DXImageList = New ImageList(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLockButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.MENU_TargetTable.SuspendLayout()
        Me.MENU_Translations.SuspendLayout()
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
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 24.256292!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 38.672768!))
        Me.TableLayoutPanel3.Controls.Add(Me.Label1, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.ButtonTargetTable, 1, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.ButtonTranslate, 1, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelSourceView, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.ListViewSourceTables, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.ToolStrip1, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.TextBoxTargetTable, 1, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelAppending, 0, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.Label_translationsummary, 2, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.Label_TargetKeys, 2, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.Label2, 0, 5)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 8
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 8.053691!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 36.465324!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 45.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.73137!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.357943!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.317674!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(437, 539)
        Me.TableLayoutPanel3.TabIndex = 37
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label1, 3)
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 222)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(431, 45)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Translations"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'ButtonTargetTable
        '
        Me.ButtonTargetTable.AutoSize = True
        Me.ButtonTargetTable.BackColor = System.Drawing.Color.Transparent
        Me.ButtonTargetTable.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ButtonTargetTable.ContextMenuStrip = Me.MENU_TargetTable
        Me.ButtonTargetTable.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonTargetTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonTargetTable.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonTargetTable.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonTargetTable.Location = New System.Drawing.Point(165, 394)
        Me.ButtonTargetTable.Name = "ButtonTargetTable"
        Me.ButtonTargetTable.Size = New System.Drawing.Size(99, 79)
        Me.ButtonTargetTable.TabIndex = 39
        Me.ButtonTargetTable.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ButtonTargetTable.UseVisualStyleBackColor = False
        '
        'MENU_TargetTable
        '
        Me.MENU_TargetTable.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MENU_TargetTable.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator12, Me.MENU_TARGETTABLE_APPEND, Me.ToolStripSeparator7, Me.MENU_TARGET_ADOPTSOURCEFIELDS, Me.ToolStripSeparator9, Me.MENU_Target_EDIT, Me.MENU_TARGET_RENAME, Me.ToolStripSeparator8, Me.MENU_TARGET_VIEW, Me.MENU_TARGET_EXPORT, Me.ToolStripSeparator4, Me.ResetToolStripMenuItem, Me.TargetTableStatusToolStripMenuItem})
        Me.MENU_TargetTable.Name = "ContextMenuStrip1"
        Me.MENU_TargetTable.Size = New System.Drawing.Size(262, 290)
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(258, 6)
        '
        'MENU_TARGETTABLE_APPEND
        '
        Me.MENU_TARGETTABLE_APPEND.CheckOnClick = True
        Me.MENU_TARGETTABLE_APPEND.Name = "MENU_TARGETTABLE_APPEND"
        Me.MENU_TARGETTABLE_APPEND.Size = New System.Drawing.Size(261, 32)
        Me.MENU_TARGETTABLE_APPEND.Text = "Append Only"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(258, 6)
        '
        'MENU_TARGET_ADOPTSOURCEFIELDS
        '
        Me.MENU_TARGET_ADOPTSOURCEFIELDS.Image = Global.BririNia.My.Resources.SDResources.Refresh_32x
        Me.MENU_TARGET_ADOPTSOURCEFIELDS.Name = "MENU_TARGET_ADOPTSOURCEFIELDS"
        Me.MENU_TARGET_ADOPTSOURCEFIELDS.Size = New System.Drawing.Size(261, 32)
        Me.MENU_TARGET_ADOPTSOURCEFIELDS.Text = "Propose Target Fields"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(258, 6)
        '
        'MENU_Target_EDIT
        '
        Me.MENU_Target_EDIT.Name = "MENU_Target_EDIT"
        Me.MENU_Target_EDIT.Size = New System.Drawing.Size(261, 32)
        Me.MENU_Target_EDIT.Text = "Edit"
        '
        'MENU_TARGET_RENAME
        '
        Me.MENU_TARGET_RENAME.Image = Global.BririNia.My.Resources.SDResources.Rename_32x
        Me.MENU_TARGET_RENAME.Name = "MENU_TARGET_RENAME"
        Me.MENU_TARGET_RENAME.Size = New System.Drawing.Size(261, 32)
        Me.MENU_TARGET_RENAME.Text = "Rename"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(258, 6)
        '
        'MENU_TARGET_VIEW
        '
        Me.MENU_TARGET_VIEW.Name = "MENU_TARGET_VIEW"
        Me.MENU_TARGET_VIEW.Size = New System.Drawing.Size(261, 32)
        Me.MENU_TARGET_VIEW.Text = "View Data"
        '
        'MENU_TARGET_EXPORT
        '
        Me.MENU_TARGET_EXPORT.Name = "MENU_TARGET_EXPORT"
        Me.MENU_TARGET_EXPORT.Size = New System.Drawing.Size(261, 32)
        Me.MENU_TARGET_EXPORT.Text = "Export Data"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(258, 6)
        '
        'ResetToolStripMenuItem
        '
        Me.ResetToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AllObjectsToolStripMenuItem, Me.OnlyStatusToolStripMenuItem, Me.OnlyMessagesToolStripMenuItem})
        Me.ResetToolStripMenuItem.Name = "ResetToolStripMenuItem"
        Me.ResetToolStripMenuItem.Size = New System.Drawing.Size(261, 32)
        Me.ResetToolStripMenuItem.Text = "Reset Table"
        '
        'AllObjectsToolStripMenuItem
        '
        Me.AllObjectsToolStripMenuItem.Name = "AllObjectsToolStripMenuItem"
        Me.AllObjectsToolStripMenuItem.Size = New System.Drawing.Size(385, 34)
        Me.AllObjectsToolStripMenuItem.Text = "Initialize"
        '
        'OnlyStatusToolStripMenuItem
        '
        Me.OnlyStatusToolStripMenuItem.Name = "OnlyStatusToolStripMenuItem"
        Me.OnlyStatusToolStripMenuItem.Size = New System.Drawing.Size(385, 34)
        Me.OnlyStatusToolStripMenuItem.Text = "Create Table with no data"
        '
        'OnlyMessagesToolStripMenuItem
        '
        Me.OnlyMessagesToolStripMenuItem.Name = "OnlyMessagesToolStripMenuItem"
        Me.OnlyMessagesToolStripMenuItem.Size = New System.Drawing.Size(385, 34)
        Me.OnlyMessagesToolStripMenuItem.Text = "Reset Execution Status (Keep Data)"
        '
        'TargetTableStatusToolStripMenuItem
        '
        Me.TargetTableStatusToolStripMenuItem.Image = Global.BririNia.My.Resources.SDResources.StatusInformation_cyan_32x
        Me.TargetTableStatusToolStripMenuItem.Name = "TargetTableStatusToolStripMenuItem"
        Me.TargetTableStatusToolStripMenuItem.Size = New System.Drawing.Size(261, 32)
        Me.TargetTableStatusToolStripMenuItem.Text = "Item Status"
        '
        'ButtonTranslate
        '
        Me.ButtonTranslate.AutoSize = True
        Me.ButtonTranslate.BackColor = System.Drawing.Color.Transparent
        Me.ButtonTranslate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtonTranslate.ContextMenuStrip = Me.MENU_Translations
        Me.ButtonTranslate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonTranslate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonTranslate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonTranslate.Font = New System.Drawing.Font("Arial Narrow", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonTranslate.Image = Global.BririNia.My.Resources.SDResources.Translation
        Me.ButtonTranslate.Location = New System.Drawing.Point(165, 270)
        Me.ButtonTranslate.Name = "ButtonTranslate"
        Me.ButtonTranslate.Size = New System.Drawing.Size(99, 81)
        Me.ButtonTranslate.TabIndex = 40
        Me.ButtonTranslate.Text = "Translation"
        Me.ButtonTranslate.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonTranslate.UseVisualStyleBackColor = False
        '
        'MENU_Translations
        '
        Me.MENU_Translations.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MENU_Translations.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.JoinSourcetablesToolStripMenuItem, Me.ToolStripSeparator6, Me.MENU_TRANLSATIONS_PROPOSE, Me.ToolStripSeparator10, Me.MENU_TRANSLATIONS_EDIT, Me.MENU_TRANSLATIONExecute, Me.ToolStripSeparator5, Me.MENU_Translations_ItemStatus})
        Me.MENU_Translations.Name = "MENU_Translations"
        Me.MENU_Translations.Size = New System.Drawing.Size(256, 182)
        '
        'JoinSourcetablesToolStripMenuItem
        '
        Me.JoinSourcetablesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LeftJoinToolStripMenuItem, Me.InnerJoinToolStripMenuItem, Me.OuterJoinToolStripMenuItem, Me.AppendToolStripMenuItem, Me.CompareToolStripMenuItem, Me.CrossJoinToolStripMenuItem, Me.ToolStripSeparator11, Me.DisplayCurrentJoinsToolStripMenuItem})
        Me.JoinSourcetablesToolStripMenuItem.Image = Global.BririNia.My.Resources.SDResources.Join_32x
        Me.JoinSourcetablesToolStripMenuItem.Name = "JoinSourcetablesToolStripMenuItem"
        Me.JoinSourcetablesToolStripMenuItem.Size = New System.Drawing.Size(255, 32)
        Me.JoinSourcetablesToolStripMenuItem.Text = "Join Source tables"
        '
        'LeftJoinToolStripMenuItem
        '
        Me.LeftJoinToolStripMenuItem.Name = "LeftJoinToolStripMenuItem"
        Me.LeftJoinToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.LeftJoinToolStripMenuItem.Tag = "2"
        Me.LeftJoinToolStripMenuItem.Text = "Left Join"
        Me.LeftJoinToolStripMenuItem.ToolTipText = "Take all rows from the first table, but only those from the second table where th" &
    "e keys match. Third table would follow the second table the same way."
        '
        'InnerJoinToolStripMenuItem
        '
        Me.InnerJoinToolStripMenuItem.Name = "InnerJoinToolStripMenuItem"
        Me.InnerJoinToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.InnerJoinToolStripMenuItem.Tag = "3"
        Me.InnerJoinToolStripMenuItem.Text = "Inner Join"
        Me.InnerJoinToolStripMenuItem.ToolTipText = "Only take rows where the keys in both table match"
        '
        'OuterJoinToolStripMenuItem
        '
        Me.OuterJoinToolStripMenuItem.Name = "OuterJoinToolStripMenuItem"
        Me.OuterJoinToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.OuterJoinToolStripMenuItem.Tag = "4"
        Me.OuterJoinToolStripMenuItem.Text = "Outer Join"
        Me.OuterJoinToolStripMenuItem.ToolTipText = "Take rows from both tables regardless if they exist in the the other table"
        '
        'AppendToolStripMenuItem
        '
        Me.AppendToolStripMenuItem.Name = "AppendToolStripMenuItem"
        Me.AppendToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.AppendToolStripMenuItem.Tag = "5"
        Me.AppendToolStripMenuItem.Text = "Append"
        Me.AppendToolStripMenuItem.ToolTipText = "Take the rows of the first table and append the second table"
        '
        'CompareToolStripMenuItem
        '
        Me.CompareToolStripMenuItem.Name = "CompareToolStripMenuItem"
        Me.CompareToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.CompareToolStripMenuItem.Tag = "6"
        Me.CompareToolStripMenuItem.Text = "Compare"
        Me.CompareToolStripMenuItem.ToolTipText = "Compare the two tables and include the rows where they are different"
        '
        'CrossJoinToolStripMenuItem
        '
        Me.CrossJoinToolStripMenuItem.Name = "CrossJoinToolStripMenuItem"
        Me.CrossJoinToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.CrossJoinToolStripMenuItem.Tag = "7"
        Me.CrossJoinToolStripMenuItem.Text = "Cross Join"
        Me.CrossJoinToolStripMenuItem.ToolTipText = "Carthesian join that takes each table entry and matches it up with each joined ta" &
    "ble entry. Use carefully as it can produce too many records!"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(213, 6)
        '
        'DisplayCurrentJoinsToolStripMenuItem
        '
        Me.DisplayCurrentJoinsToolStripMenuItem.Name = "DisplayCurrentJoinsToolStripMenuItem"
        Me.DisplayCurrentJoinsToolStripMenuItem.Size = New System.Drawing.Size(216, 34)
        Me.DisplayCurrentJoinsToolStripMenuItem.Text = "Display Joins"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(252, 6)
        '
        'MENU_TRANLSATIONS_PROPOSE
        '
        Me.MENU_TRANLSATIONS_PROPOSE.Image = Global.BririNia.My.Resources.SDResources.Refresh_32x
        Me.MENU_TRANLSATIONS_PROPOSE.Name = "MENU_TRANLSATIONS_PROPOSE"
        Me.MENU_TRANLSATIONS_PROPOSE.Size = New System.Drawing.Size(255, 32)
        Me.MENU_TRANLSATIONS_PROPOSE.Text = "Propose Translations"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(252, 6)
        '
        'MENU_TRANSLATIONS_EDIT
        '
        Me.MENU_TRANSLATIONS_EDIT.Name = "MENU_TRANSLATIONS_EDIT"
        Me.MENU_TRANSLATIONS_EDIT.Size = New System.Drawing.Size(255, 32)
        Me.MENU_TRANSLATIONS_EDIT.Text = "Edit Translation"
        '
        'MENU_TRANSLATIONExecute
        '
        Me.MENU_TRANSLATIONExecute.Name = "MENU_TRANSLATIONExecute"
        Me.MENU_TRANSLATIONExecute.Size = New System.Drawing.Size(255, 32)
        Me.MENU_TRANSLATIONExecute.Text = "Execute Translation"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(252, 6)
        '
        'MENU_Translations_ItemStatus
        '
        Me.MENU_Translations_ItemStatus.Image = Global.BririNia.My.Resources.SDResources.StatusInformation_cyan_32x
        Me.MENU_Translations_ItemStatus.Name = "MENU_Translations_ItemStatus"
        Me.MENU_Translations_ItemStatus.Size = New System.Drawing.Size(255, 32)
        Me.MENU_Translations_ItemStatus.Text = "Item Status"
        '
        'LabelSourceView
        '
        Me.LabelSourceView.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.LabelSourceView, 3)
        Me.LabelSourceView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelSourceView.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSourceView.Location = New System.Drawing.Point(3, 35)
        Me.LabelSourceView.Name = "LabelSourceView"
        Me.LabelSourceView.Size = New System.Drawing.Size(431, 34)
        Me.LabelSourceView.TabIndex = 41
        Me.LabelSourceView.Text = "Source Tables"
        Me.LabelSourceView.TextAlign = System.Drawing.ContentAlignment.BottomCenter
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
        Me.ListViewSourceTables.Location = New System.Drawing.Point(23, 72)
        Me.ListViewSourceTables.Margin = New System.Windows.Forms.Padding(23, 3, 23, 3)
        Me.ListViewSourceTables.MultiSelect = False
        Me.ListViewSourceTables.Name = "ListViewSourceTables"
        Me.ListViewSourceTables.ShowGroups = False
        Me.ListViewSourceTables.ShowItemToolTips = True
        Me.ListViewSourceTables.Size = New System.Drawing.Size(391, 147)
        Me.ListViewSourceTables.TabIndex = 29
        Me.ListViewSourceTables.UseCompatibleStateImageBehavior = False
        '
        'MENU_SourceTable
        '
        Me.MENU_SourceTable.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MENU_SourceTable.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_ADDSOURCETABLE, Me.ToolStripSeparator2, Me.MENU_SourceTable_Edit, Me.MENU_SourceTable_DELETE, Me.MENU_CLONE, Me.MENU_SourceTable_RENAME, Me.ToolStripSeparator3, Me.MENU_SOURCETABLE_IMPORT, Me.MENU_SourceTable_VIEW, Me.ToolStripSeparator1, Me.ToolStripMenuItem1, Me.SourceViewStatusToolStripMenuItem})
        Me.MENU_SourceTable.Name = "ContextMenuStrip1"
        Me.MENU_SourceTable.Size = New System.Drawing.Size(202, 310)
        '
        'MENU_ADDSOURCETABLE
        '
        Me.MENU_ADDSOURCETABLE.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_SourceView_ADDNEWSOURCE, Me.MENU_SourceView_ADDEXISTING})
        Me.MENU_ADDSOURCETABLE.Name = "MENU_ADDSOURCETABLE"
        Me.MENU_ADDSOURCETABLE.Size = New System.Drawing.Size(201, 32)
        Me.MENU_ADDSOURCETABLE.Text = "Add"
        '
        'MENU_SourceView_ADDNEWSOURCE
        '
        Me.MENU_SourceView_ADDNEWSOURCE.Name = "MENU_SourceView_ADDNEWSOURCE"
        Me.MENU_SourceView_ADDNEWSOURCE.Size = New System.Drawing.Size(253, 34)
        Me.MENU_SourceView_ADDNEWSOURCE.Text = "New Source Table"
        '
        'MENU_SourceView_ADDEXISTING
        '
        Me.MENU_SourceView_ADDEXISTING.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_SourceView_ADDEXISTINGSOURCE, Me.MENU_SourceView_ADDEXISTINGTARGET})
        Me.MENU_SourceView_ADDEXISTING.Name = "MENU_SourceView_ADDEXISTING"
        Me.MENU_SourceView_ADDEXISTING.Size = New System.Drawing.Size(253, 34)
        Me.MENU_SourceView_ADDEXISTING.Text = "Existing DX Table"
        '
        'MENU_SourceView_ADDEXISTINGSOURCE
        '
        Me.MENU_SourceView_ADDEXISTINGSOURCE.Name = "MENU_SourceView_ADDEXISTINGSOURCE"
        Me.MENU_SourceView_ADDEXISTINGSOURCE.Size = New System.Drawing.Size(216, 34)
        Me.MENU_SourceView_ADDEXISTINGSOURCE.Text = "SourceTables"
        '
        'MENU_SourceView_ADDEXISTINGTARGET
        '
        Me.MENU_SourceView_ADDEXISTINGTARGET.Name = "MENU_SourceView_ADDEXISTINGTARGET"
        Me.MENU_SourceView_ADDEXISTINGTARGET.Size = New System.Drawing.Size(216, 34)
        Me.MENU_SourceView_ADDEXISTINGTARGET.Text = "TargetTables"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(198, 6)
        '
        'MENU_SourceTable_Edit
        '
        Me.MENU_SourceTable_Edit.MergeAction = System.Windows.Forms.MergeAction.Remove
        Me.MENU_SourceTable_Edit.Name = "MENU_SourceTable_Edit"
        Me.MENU_SourceTable_Edit.Size = New System.Drawing.Size(201, 32)
        Me.MENU_SourceTable_Edit.Text = "Edit Table"
        '
        'MENU_SourceTable_DELETE
        '
        Me.MENU_SourceTable_DELETE.Name = "MENU_SourceTable_DELETE"
        Me.MENU_SourceTable_DELETE.Size = New System.Drawing.Size(201, 32)
        Me.MENU_SourceTable_DELETE.Text = "Remove Table"
        '
        'MENU_CLONE
        '
        Me.MENU_CLONE.Name = "MENU_CLONE"
        Me.MENU_CLONE.Size = New System.Drawing.Size(201, 32)
        Me.MENU_CLONE.Text = "Clone"
        '
        'MENU_SourceTable_RENAME
        '
        Me.MENU_SourceTable_RENAME.Name = "MENU_SourceTable_RENAME"
        Me.MENU_SourceTable_RENAME.Size = New System.Drawing.Size(201, 32)
        Me.MENU_SourceTable_RENAME.Text = "Rename Table"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(198, 6)
        '
        'MENU_SOURCETABLE_IMPORT
        '
        Me.MENU_SOURCETABLE_IMPORT.Name = "MENU_SOURCETABLE_IMPORT"
        Me.MENU_SOURCETABLE_IMPORT.Size = New System.Drawing.Size(201, 32)
        Me.MENU_SOURCETABLE_IMPORT.Text = "Import"
        '
        'MENU_SourceTable_VIEW
        '
        Me.MENU_SourceTable_VIEW.Name = "MENU_SourceTable_VIEW"
        Me.MENU_SourceTable_VIEW.Size = New System.Drawing.Size(201, 32)
        Me.MENU_SourceTable_VIEW.Text = "View Data"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(198, 6)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_SOURCETABLERESETALL, Me.CreateTableWithNoDataToolStripMenuItem, Me.MENU_SOURCETABLERESETSTATUS})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(201, 32)
        Me.ToolStripMenuItem1.Text = "Reset Table"
        '
        'MENU_SOURCETABLERESETALL
        '
        Me.MENU_SOURCETABLERESETALL.Name = "MENU_SOURCETABLERESETALL"
        Me.MENU_SOURCETABLERESETALL.Size = New System.Drawing.Size(393, 34)
        Me.MENU_SOURCETABLERESETALL.Text = "Initialize"
        '
        'CreateTableWithNoDataToolStripMenuItem
        '
        Me.CreateTableWithNoDataToolStripMenuItem.Name = "CreateTableWithNoDataToolStripMenuItem"
        Me.CreateTableWithNoDataToolStripMenuItem.Size = New System.Drawing.Size(393, 34)
        Me.CreateTableWithNoDataToolStripMenuItem.Text = "Create Table with No Data"
        '
        'MENU_SOURCETABLERESETSTATUS
        '
        Me.MENU_SOURCETABLERESETSTATUS.Name = "MENU_SOURCETABLERESETSTATUS"
        Me.MENU_SOURCETABLERESETSTATUS.Size = New System.Drawing.Size(393, 34)
        Me.MENU_SOURCETABLERESETSTATUS.Text = "Reset Executions Status (Keep Data)"
        '
        'SourceViewStatusToolStripMenuItem
        '
        Me.SourceViewStatusToolStripMenuItem.Image = Global.BririNia.My.Resources.SDResources.StatusInformation_cyan_32x
        Me.SourceViewStatusToolStripMenuItem.Name = "SourceViewStatusToolStripMenuItem"
        Me.SourceViewStatusToolStripMenuItem.Size = New System.Drawing.Size(201, 32)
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
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonProject})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(437, 35)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 42
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButtonProject
        '
        Me.ToolStripButtonProject.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripButtonProject.Image = Global.BririNia.My.Resources.SDResources.Folder
        Me.ToolStripButtonProject.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonProject.Name = "ToolStripButtonProject"
        Me.ToolStripButtonProject.Size = New System.Drawing.Size(150, 30)
        Me.ToolStripButtonProject.Text = "DX Folder"
        '
        'TextBoxTargetTable
        '
        Me.TextBoxTargetTable.BackColor = System.Drawing.Color.Azure
        Me.TextBoxTargetTable.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxTargetTable.ContextMenuStrip = Me.MENU_TargetTable
        Me.TextBoxTargetTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxTargetTable.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxTargetTable.Location = New System.Drawing.Point(165, 479)
        Me.TextBoxTargetTable.Multiline = True
        Me.TextBoxTargetTable.Name = "TextBoxTargetTable"
        Me.TextBoxTargetTable.Size = New System.Drawing.Size(99, 57)
        Me.TextBoxTargetTable.TabIndex = 43
        Me.TextBoxTargetTable.Text = "Target Table"
        Me.TextBoxTargetTable.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'LabelAppending
        '
        Me.LabelAppending.AutoSize = True
        Me.LabelAppending.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelAppending.Location = New System.Drawing.Point(3, 391)
        Me.LabelAppending.Name = "LabelAppending"
        Me.LabelAppending.Size = New System.Drawing.Size(156, 85)
        Me.LabelAppending.TabIndex = 44
        Me.LabelAppending.Text = "Appending" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Generated"
        Me.LabelAppending.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label_translationsummary
        '
        Me.Label_translationsummary.AutoSize = True
        Me.Label_translationsummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_translationsummary.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_translationsummary.ForeColor = System.Drawing.Color.Orange
        Me.Label_translationsummary.Location = New System.Drawing.Point(270, 267)
        Me.Label_translationsummary.Name = "Label_translationsummary"
        Me.Label_translationsummary.Size = New System.Drawing.Size(164, 87)
        Me.Label_translationsummary.TabIndex = 45
        Me.Label_translationsummary.Text = "Label1"
        Me.Label_translationsummary.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label_TargetKeys
        '
        Me.Label_TargetKeys.AutoSize = True
        Me.Label_TargetKeys.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label_TargetKeys.Location = New System.Drawing.Point(270, 391)
        Me.Label_TargetKeys.Name = "Label_TargetKeys"
        Me.Label_TargetKeys.Size = New System.Drawing.Size(164, 85)
        Me.Label_TargetKeys.TabIndex = 46
        Me.Label_TargetKeys.Text = "Label1"
        Me.Label_TargetKeys.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label2, 3)
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 354)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(431, 37)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "Target Table"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'DXImageList
        '
        Me.DXImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.DXImageList.ImageSize = New System.Drawing.Size(32, 32)
        Me.DXImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel, Me.StatusLockButton})
        Me.StatusStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 539)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(437, 32)
        Me.StatusStrip1.TabIndex = 43
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusLabel
        '
        Me.StatusLabel.BackColor = System.Drawing.Color.White
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(101, 25)
        Me.StatusLabel.Text = "StatusLabel"
        '
        'StatusLockButton
        '
        Me.StatusLockButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.StatusLockButton.Image = CType(resources.GetObject("StatusLockButton.Image"), System.Drawing.Image)
        Me.StatusLockButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusLockButton.Name = "StatusLockButton"
        Me.StatusLockButton.Size = New System.Drawing.Size(45, 28)
        Me.StatusLockButton.Text = "ToolStripSplitButton1"
        Me.StatusLockButton.ToolTipText = "StatusLockButton"
        '
        'VS_Migration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(144.0!, 144.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(437, 571)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.KeyPreview = True
        Me.Name = "VS_Migration"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Details"
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.MENU_TargetTable.ResumeLayout(False)
        Me.MENU_Translations.ResumeLayout(False)
        Me.MENU_SourceTable.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
