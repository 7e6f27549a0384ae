Partial Class VScriptWorker
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(VScriptWorker))
        Dim TreeNode30 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Loading Script ...")
        ContextMenuStripCentralTree = New ContextMenuStrip(components)
        MENU_ADDNEW = New ToolStripMenuItem()
        MENU_AddNewGroup = New ToolStripMenuItem()
        ToolStripSeparator17 = New ToolStripSeparator()
        MENU_ADDNEW_IMPORT = New ToolStripMenuItem()
        MENU_ADDNEWSEPARATOR = New ToolStripSeparator()
        MENU_AddNewMigration = New ToolStripMenuItem()
        MENU_AddMigrationIntoExisting = New ToolStripMenuItem()
        ToolStripSeparator15 = New ToolStripSeparator()
        MENU_AddNewManualStep = New ToolStripMenuItem()
        ToolStripSeparator11 = New ToolStripSeparator()
        ToolStripMenuItem_COnvertFile = New ToolStripMenuItem()
        ToolStripSeparator19 = New ToolStripSeparator()
        MENU_AddNewSendGraphStep = New ToolStripMenuItem()
        MENU_AddNewSendSFTPStep = New ToolStripMenuItem()
        AddFromClipboardToolStripMenuItem = New ToolStripMenuItem()
        DisplayObjectInClipBardToolStripMenuItem = New ToolStripMenuItem()
        CompareWithThisObjectToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator8 = New ToolStripSeparator()
        CopyToClipBoardToolStripMenuItem = New ToolStripMenuItem()
        InsertFromClipBoardToolStripMenuItem = New ToolStripMenuItem()
        MENU_MAINSEPARATOR1 = New ToolStripSeparator()
        MENU_Rename = New ToolStripMenuItem()
        MENU_CLONE = New ToolStripMenuItem()
        MENU_ConvertTo = New ToolStripMenuItem()
        MENU_Delete = New ToolStripMenuItem()
        CompareDXObjectToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem_Documentation = New ToolStripMenuItem()
        MENU_MAINSEPARATOR2 = New ToolStripSeparator()
        MENU_ExecuteGroupwithLoop = New ToolStripMenuItem()
        AllRecordsToolStripMenuItem = New ToolStripMenuItem()
        Menu_RangeOnly = New ToolStripMenuItem()
        MENU_Run = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        ItemStatusToolStripMenuItem = New ToolStripMenuItem()
        MENU_VIEWSOURCE = New ToolStripMenuItem()
        MENU_VIEWTARGET = New ToolStripMenuItem()
        ToolStripSeparator14 = New ToolStripSeparator()
        ResetToolStripMenuItem = New ToolStripMenuItem()
        AllObjectsToolStripMenuItem = New ToolStripMenuItem()
        OnlyStatusToolStripMenuItem = New ToolStripMenuItem()
        DXProjectTreeView = New TreeView()
        SplitContainer1 = New SplitContainer()
        CentralStatus = New StatusStrip()
        StatusLabel = New ToolStripStatusLabel()
        CentralImageList = New ImageList(components)
        TaskRefreshTimer = New Timer(components)
        ToolStripContainer1 = New ToolStripContainer()
        ToolStrip_ParametersQuick = New ToolStrip()
        ToolStripDropDownButtonScript = New ToolStripDropDownButton()
        MainFolderSaveToolStripMenuItem = New ToolStripMenuItem()
        SavetoCloudToolStripMenuItem = New ToolStripMenuItem()
        SaveLocallyAsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator16 = New ToolStripSeparator()
        CreateNewMainScriptToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator6 = New ToolStripSeparator()
        MainFolderCompareToolStripMenuItem = New ToolStripMenuItem()
        ShowChangesSinceLastSaveToolStripMenuItem = New ToolStripMenuItem()
        ToAssignedVersionToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator20 = New ToolStripSeparator()
        CompareToLocalScriptToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator18 = New ToolStripSeparator()
        MainFolderRestoreToolStripMenuItem = New ToolStripMenuItem()
        FromCloudBackupToolStripMenuItem = New ToolStripMenuItem()
        FromLocalScriptToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator7 = New ToolStripSeparator()
        InformationToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripDropDownButtonObjects = New ToolStripDropDownButton()
        ConnectionsToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator4 = New ToolStripSeparator()
        SourceTablesToolStripMenuItem1 = New ToolStripMenuItem()
        TargetTablesToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator5 = New ToolStripSeparator()
        StepsToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripDropDownButtonParameters = New ToolStripDropDownButton()
        DesignParametersToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator3 = New ToolStripSeparator()
        DisplayParametersToolStripMenuItem = New ToolStripMenuItem()
        EnterParametersToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        ToolStripMenuItemResetFromExecutionObject = New ToolStripMenuItem()
        ResetParametersToolStripMenuItem = New ToolStripMenuItem()
        ToolStripDropDownButtonProcess = New ToolStripDropDownButton()
        NewToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator9 = New ToolStripSeparator()
        RunToolStripMenuItem = New ToolStripMenuItem()
        StopToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator10 = New ToolStripSeparator()
        MainFolderDatabaseToolStripMenuItem = New ToolStripMenuItem()
        CheckToolStripMenuItem = New ToolStripMenuItem()
        ExportToolStripMenuItem = New ToolStripMenuItem()
        ReAttachToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator12 = New ToolStripSeparator()
        ReportsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripDropDownButtonMonitoring = New ToolStripDropDownButton()
        MainFolderMessagesToolStripMenuItem = New ToolStripMenuItem()
        UserMessagesToolStripMenuItem = New ToolStripMenuItem()
        ErrorsToolStripMenuItem = New ToolStripMenuItem()
        AllToolStripMenuItem = New ToolStripMenuItem()
        OpenCurrentLogFolderToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator13 = New ToolStripSeparator()
        MainFolderCloudWatchDashboardToolStripMenuItem = New ToolStripMenuItem()
        CloudToolStripMenuItem = New ToolStripMenuItem()
        LocalToolStripMenuItem = New ToolStripMenuItem()
        AdvancedToolStripMenuItem = New ToolStripMenuItem()
        ToolStripDropDownButtonSettings = New ToolStripDropDownButton()
        ApplicationSettingsToolStripMenuItem = New ToolStripMenuItem()
        PasswordMaintenanceToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem_EnterParameters = New ToolStripMenuItem()
        ToolStripButton_changedirectory = New ToolStripButton()
        ToolStripLabelDrectory = New ToolStripLabel()
        ToolStripButtonSignIn = New ToolStripButton()
        ToolStripButtonSaveToCloudQuick = New ToolStripButton()
        ToolStripButtonBackUpLocallyQuick = New ToolStripButton()
        ToolStripButtonAI = New ToolStripButton()
        ContextMenuStrip1 = New ContextMenuStrip(components)
        ToolStripMenuItem1 = New ToolStripMenuItem()
        ContextMenuStripCentralTree.SuspendLayout()
        CType(SplitContainer1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainer1.Panel1.SuspendLayout()
        SplitContainer1.SuspendLayout()
        CentralStatus.SuspendLayout()
        ToolStripContainer1.ContentPanel.SuspendLayout()
        ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        ToolStripContainer1.SuspendLayout()
        ToolStrip_ParametersQuick.SuspendLayout()
        SuspendLayout()
        ' 
        ' ContextMenuStripCentralTree
        ' 
        ContextMenuStripCentralTree.ImageScalingSize = New Size(24, 24)
        ContextMenuStripCentralTree.Items.AddRange(New ToolStripItem() {MENU_ADDNEW, AddFromClipboardToolStripMenuItem, MENU_MAINSEPARATOR1, MENU_Rename, MENU_CLONE, MENU_ConvertTo, MENU_Delete, CompareDXObjectToolStripMenuItem, ToolStripMenuItem_Documentation, MENU_MAINSEPARATOR2, MENU_ExecuteGroupwithLoop, MENU_Run, ToolStripSeparator1, ItemStatusToolStripMenuItem, MENU_VIEWSOURCE, MENU_VIEWTARGET, ToolStripSeparator14, ResetToolStripMenuItem})
        ContextMenuStripCentralTree.Name = "ContextMenuStrip1"
        ContextMenuStripCentralTree.Size = New Size(215, 470)
        ' 
        ' MENU_ADDNEW
        ' 
        MENU_ADDNEW.DropDownItems.AddRange(New ToolStripItem() {MENU_AddNewGroup, ToolStripSeparator17, MENU_ADDNEW_IMPORT, MENU_ADDNEWSEPARATOR, MENU_AddNewMigration, MENU_AddMigrationIntoExisting, ToolStripSeparator15, MENU_AddNewManualStep, ToolStripSeparator11, ToolStripMenuItem_COnvertFile, ToolStripSeparator19, MENU_AddNewSendGraphStep, MENU_AddNewSendSFTPStep})
        MENU_ADDNEW.Name = "MENU_ADDNEW"
        MENU_ADDNEW.Size = New Size(214, 30)
        MENU_ADDNEW.Text = "Add New Step"
        ' 
        ' MENU_AddNewGroup
        ' 
        MENU_AddNewGroup.Image = My.Resources.SDResources.Folder
        MENU_AddNewGroup.Name = "MENU_AddNewGroup"
        MENU_AddNewGroup.Size = New Size(317, 22)
        MENU_AddNewGroup.Text = "Group"
        ' 
        ' ToolStripSeparator17
        ' 
        ToolStripSeparator17.Name = "ToolStripSeparator17"
        ToolStripSeparator17.Size = New Size(314, 6)
        ' 
        ' MENU_ADDNEW_IMPORT
        ' 
        MENU_ADDNEW_IMPORT.Name = "MENU_ADDNEW_IMPORT"
        MENU_ADDNEW_IMPORT.Size = New Size(317, 22)
        MENU_ADDNEW_IMPORT.Text = "Import Source Tables"
        ' 
        ' MENU_ADDNEWSEPARATOR
        ' 
        MENU_ADDNEWSEPARATOR.Name = "MENU_ADDNEWSEPARATOR"
        MENU_ADDNEWSEPARATOR.Size = New Size(314, 6)
        ' 
        ' MENU_AddNewMigration
        ' 
        MENU_AddNewMigration.Image = CType(resources.GetObject("MENU_AddNewMigration.Image"), Image)
        MENU_AddNewMigration.Name = "MENU_AddNewMigration"
        MENU_AddNewMigration.Size = New Size(317, 22)
        MENU_AddNewMigration.Text = "Conversion to Target Table"
        ' 
        ' MENU_AddMigrationIntoExisting
        ' 
        MENU_AddMigrationIntoExisting.Name = "MENU_AddMigrationIntoExisting"
        MENU_AddMigrationIntoExisting.Size = New Size(317, 22)
        MENU_AddMigrationIntoExisting.Text = "Conversion to Local Target Table with Append"
        ' 
        ' ToolStripSeparator15
        ' 
        ToolStripSeparator15.Name = "ToolStripSeparator15"
        ToolStripSeparator15.Size = New Size(314, 6)
        ' 
        ' MENU_AddNewManualStep
        ' 
        MENU_AddNewManualStep.Image = CType(resources.GetObject("MENU_AddNewManualStep.Image"), Image)
        MENU_AddNewManualStep.Name = "MENU_AddNewManualStep"
        MENU_AddNewManualStep.Size = New Size(317, 22)
        MENU_AddNewManualStep.Text = "Send Message or Email"
        ' 
        ' ToolStripSeparator11
        ' 
        ToolStripSeparator11.Name = "ToolStripSeparator11"
        ToolStripSeparator11.Size = New Size(314, 6)
        ' 
        ' ToolStripMenuItem_COnvertFile
        ' 
        ToolStripMenuItem_COnvertFile.Image = CType(resources.GetObject("ToolStripMenuItem_COnvertFile.Image"), Image)
        ToolStripMenuItem_COnvertFile.Name = "ToolStripMenuItem_COnvertFile"
        ToolStripMenuItem_COnvertFile.Size = New Size(317, 22)
        ToolStripMenuItem_COnvertFile.Text = "Compress or Encode File"
        ' 
        ' ToolStripSeparator19
        ' 
        ToolStripSeparator19.Name = "ToolStripSeparator19"
        ToolStripSeparator19.Size = New Size(314, 6)
        ' 
        ' MENU_AddNewSendGraphStep
        ' 
        MENU_AddNewSendGraphStep.Image = CType(resources.GetObject("MENU_AddNewSendGraphStep.Image"), Image)
        MENU_AddNewSendGraphStep.Name = "MENU_AddNewSendGraphStep"
        MENU_AddNewSendGraphStep.Size = New Size(317, 22)
        MENU_AddNewSendGraphStep.Text = "Transfer Sharepoint file"
        ' 
        ' MENU_AddNewSendSFTPStep
        ' 
        MENU_AddNewSendSFTPStep.Name = "MENU_AddNewSendSFTPStep"
        MENU_AddNewSendSFTPStep.Size = New Size(317, 22)
        MENU_AddNewSendSFTPStep.Text = "Transfer SFTP file"
        ' 
        ' AddFromClipboardToolStripMenuItem
        ' 
        AddFromClipboardToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {DisplayObjectInClipBardToolStripMenuItem, CompareWithThisObjectToolStripMenuItem, ToolStripSeparator8, CopyToClipBoardToolStripMenuItem, InsertFromClipBoardToolStripMenuItem, ToolStripMenuItem1})
        AddFromClipboardToolStripMenuItem.Name = "AddFromClipboardToolStripMenuItem"
        AddFromClipboardToolStripMenuItem.Size = New Size(214, 30)
        AddFromClipboardToolStripMenuItem.Text = "ClipBoard"
        ' 
        ' DisplayObjectInClipBardToolStripMenuItem
        ' 
        DisplayObjectInClipBardToolStripMenuItem.Name = "DisplayObjectInClipBardToolStripMenuItem"
        DisplayObjectInClipBardToolStripMenuItem.Size = New Size(304, 22)
        DisplayObjectInClipBardToolStripMenuItem.Text = "Display Object in ClipBoard"
        ' 
        ' CompareWithThisObjectToolStripMenuItem
        ' 
        CompareWithThisObjectToolStripMenuItem.Name = "CompareWithThisObjectToolStripMenuItem"
        CompareWithThisObjectToolStripMenuItem.Size = New Size(304, 22)
        CompareWithThisObjectToolStripMenuItem.Text = "Compare ClipBoard to  this Object"
        ' 
        ' ToolStripSeparator8
        ' 
        ToolStripSeparator8.Name = "ToolStripSeparator8"
        ToolStripSeparator8.Size = New Size(301, 6)
        ' 
        ' CopyToClipBoardToolStripMenuItem
        ' 
        CopyToClipBoardToolStripMenuItem.Name = "CopyToClipBoardToolStripMenuItem"
        CopyToClipBoardToolStripMenuItem.Size = New Size(304, 22)
        CopyToClipBoardToolStripMenuItem.Text = "Copy this Object to ClipBoard"
        ' 
        ' InsertFromClipBoardToolStripMenuItem
        ' 
        InsertFromClipBoardToolStripMenuItem.Name = "InsertFromClipBoardToolStripMenuItem"
        InsertFromClipBoardToolStripMenuItem.Size = New Size(304, 22)
        InsertFromClipBoardToolStripMenuItem.Text = "Insert new Object from ClipBoard"
        ' 
        ' MENU_MAINSEPARATOR1
        ' 
        MENU_MAINSEPARATOR1.Name = "MENU_MAINSEPARATOR1"
        MENU_MAINSEPARATOR1.Size = New Size(211, 6)
        ' 
        ' MENU_Rename
        ' 
        MENU_Rename.Image = My.Resources.SDResources.Rename_32x
        MENU_Rename.Name = "MENU_Rename"
        MENU_Rename.Size = New Size(214, 30)
        MENU_Rename.Text = "Rename"
        ' 
        ' MENU_CLONE
        ' 
        MENU_CLONE.Image = My.Resources.SDResources.CopyItem_32x
        MENU_CLONE.Name = "MENU_CLONE"
        MENU_CLONE.Size = New Size(214, 30)
        MENU_CLONE.Text = "Clone"
        ' 
        ' MENU_ConvertTo
        ' 
        MENU_ConvertTo.Name = "MENU_ConvertTo"
        MENU_ConvertTo.Size = New Size(214, 30)
        MENU_ConvertTo.Text = "Convert to..."
        ' 
        ' MENU_Delete
        ' 
        MENU_Delete.Name = "MENU_Delete"
        MENU_Delete.Size = New Size(214, 30)
        MENU_Delete.Text = "Delete"
        ' 
        ' CompareDXObjectToolStripMenuItem
        ' 
        CompareDXObjectToolStripMenuItem.Name = "CompareDXObjectToolStripMenuItem"
        CompareDXObjectToolStripMenuItem.Size = New Size(214, 30)
        CompareDXObjectToolStripMenuItem.Text = "Compare DX Object"
        ' 
        ' ToolStripMenuItem_Documentation
        ' 
        ToolStripMenuItem_Documentation.Name = "ToolStripMenuItem_Documentation"
        ToolStripMenuItem_Documentation.Size = New Size(214, 30)
        ToolStripMenuItem_Documentation.Text = "Documentation"
        ' 
        ' MENU_MAINSEPARATOR2
        ' 
        MENU_MAINSEPARATOR2.Name = "MENU_MAINSEPARATOR2"
        MENU_MAINSEPARATOR2.Size = New Size(211, 6)
        ' 
        ' MENU_ExecuteGroupwithLoop
        ' 
        MENU_ExecuteGroupwithLoop.DropDownItems.AddRange(New ToolStripItem() {AllRecordsToolStripMenuItem, Menu_RangeOnly})
        MENU_ExecuteGroupwithLoop.Image = My.Resources.SDResources.Run_32x
        MENU_ExecuteGroupwithLoop.Name = "MENU_ExecuteGroupwithLoop"
        MENU_ExecuteGroupwithLoop.Size = New Size(214, 30)
        MENU_ExecuteGroupwithLoop.Text = "Execute Group with Loop"
        ' 
        ' AllRecordsToolStripMenuItem
        ' 
        AllRecordsToolStripMenuItem.Name = "AllRecordsToolStripMenuItem"
        AllRecordsToolStripMenuItem.Size = New Size(187, 22)
        AllRecordsToolStripMenuItem.Text = "Execute"
        ' 
        ' Menu_RangeOnly
        ' 
        Menu_RangeOnly.Name = "Menu_RangeOnly"
        Menu_RangeOnly.Size = New Size(187, 22)
        Menu_RangeOnly.Text = "Execute Range Only..."
        ' 
        ' MENU_Run
        ' 
        MENU_Run.Image = My.Resources.SDResources.Run_32x
        MENU_Run.Name = "MENU_Run"
        MENU_Run.Size = New Size(214, 30)
        MENU_Run.Text = "Execute this step "
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(211, 6)
        ' 
        ' ItemStatusToolStripMenuItem
        ' 
        ItemStatusToolStripMenuItem.Image = My.Resources.SDResources.StatusInformation_cyan_32x
        ItemStatusToolStripMenuItem.Name = "ItemStatusToolStripMenuItem"
        ItemStatusToolStripMenuItem.Size = New Size(214, 30)
        ItemStatusToolStripMenuItem.Text = "Status"
        ' 
        ' MENU_VIEWSOURCE
        ' 
        MENU_VIEWSOURCE.Name = "MENU_VIEWSOURCE"
        MENU_VIEWSOURCE.Size = New Size(214, 30)
        MENU_VIEWSOURCE.Text = "View Source Data"
        ' 
        ' MENU_VIEWTARGET
        ' 
        MENU_VIEWTARGET.Name = "MENU_VIEWTARGET"
        MENU_VIEWTARGET.Size = New Size(214, 30)
        MENU_VIEWTARGET.Text = "View Target Data"
        ' 
        ' ToolStripSeparator14
        ' 
        ToolStripSeparator14.Name = "ToolStripSeparator14"
        ToolStripSeparator14.Size = New Size(211, 6)
        ' 
        ' ResetToolStripMenuItem
        ' 
        ResetToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {AllObjectsToolStripMenuItem, OnlyStatusToolStripMenuItem})
        ResetToolStripMenuItem.Name = "ResetToolStripMenuItem"
        ResetToolStripMenuItem.Size = New Size(214, 30)
        ResetToolStripMenuItem.Text = "Reset"
        ' 
        ' AllObjectsToolStripMenuItem
        ' 
        AllObjectsToolStripMenuItem.Name = "AllObjectsToolStripMenuItem"
        AllObjectsToolStripMenuItem.Size = New Size(431, 22)
        AllObjectsToolStripMenuItem.Text = "Reset Object Completely (Data and Status)"
        ' 
        ' OnlyStatusToolStripMenuItem
        ' 
        OnlyStatusToolStripMenuItem.Name = "OnlyStatusToolStripMenuItem"
        OnlyStatusToolStripMenuItem.Size = New Size(431, 22)
        OnlyStatusToolStripMenuItem.Text = "Reset Executions Status Only (Keep Data, but reset execution details)"
        ' 
        ' DXProjectTreeView
        ' 
        DXProjectTreeView.AllowDrop = True
        DXProjectTreeView.BackColor = Color.White
        DXProjectTreeView.BorderStyle = BorderStyle.None
        DXProjectTreeView.ContextMenuStrip = ContextMenuStripCentralTree
        DXProjectTreeView.Dock = DockStyle.Fill
        DXProjectTreeView.Font = New Font("Microsoft Sans Serif", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        DXProjectTreeView.ItemHeight = 32
        DXProjectTreeView.LineColor = Color.MidnightBlue
        DXProjectTreeView.Location = New Point(0, 0)
        DXProjectTreeView.Margin = New Padding(0, 1, 0, 1)
        DXProjectTreeView.Name = "DXProjectTreeView"
        TreeNode30.Name = "Node0"
        TreeNode30.Text = "Loading Script ..."
        DXProjectTreeView.Nodes.AddRange(New TreeNode() {TreeNode30})
        DXProjectTreeView.ShowNodeToolTips = True
        DXProjectTreeView.ShowRootLines = False
        DXProjectTreeView.Size = New Size(876, 724)
        DXProjectTreeView.TabIndex = 1
        ' 
        ' SplitContainer1
        ' 
        SplitContainer1.Dock = DockStyle.Fill
        SplitContainer1.Location = New Point(0, 0)
        SplitContainer1.Margin = New Padding(0)
        SplitContainer1.Name = "SplitContainer1"
        ' 
        ' SplitContainer1.Panel1
        ' 
        SplitContainer1.Panel1.Controls.Add(DXProjectTreeView)
        SplitContainer1.Panel1.Controls.Add(CentralStatus)
        ' 
        ' SplitContainer1.Panel2
        ' 
        SplitContainer1.Panel2.BackColor = Color.White
        SplitContainer1.Panel2.BackgroundImage = My.Resources.SDResources.Purple
        SplitContainer1.Panel2.BackgroundImageLayout = ImageLayout.Center
        SplitContainer1.Panel2.ForeColor = SystemColors.GrayText
        SplitContainer1.Size = New Size(1513, 746)
        SplitContainer1.SplitterDistance = 876
        SplitContainer1.SplitterWidth = 2
        SplitContainer1.TabIndex = 2
        ' 
        ' CentralStatus
        ' 
        CentralStatus.BackColor = Color.WhiteSmoke
        CentralStatus.ImageScalingSize = New Size(24, 24)
        CentralStatus.Items.AddRange(New ToolStripItem() {StatusLabel})
        CentralStatus.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
        CentralStatus.Location = New Point(0, 724)
        CentralStatus.Name = "CentralStatus"
        CentralStatus.Padding = New Padding(0, 0, 2, 0)
        CentralStatus.Size = New Size(876, 22)
        CentralStatus.SizingGrip = False
        CentralStatus.TabIndex = 4
        CentralStatus.Text = "CentralStatus"
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(26, 17)
        StatusLabel.Text = "Idle"
        StatusLabel.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' CentralImageList
        ' 
        CentralImageList.ColorDepth = ColorDepth.Depth16Bit
        CentralImageList.ImageStream = CType(resources.GetObject("CentralImageList.ImageStream"), ImageListStreamer)
        CentralImageList.TransparentColor = Color.Transparent
        CentralImageList.Images.SetKeyName(0, "Run.ico")
        CentralImageList.Images.SetKeyName(1, "StatusPause_grey.ico")
        ' 
        ' TaskRefreshTimer
        ' 
        TaskRefreshTimer.Enabled = True
        TaskRefreshTimer.Interval = 60000
        ' 
        ' ToolStripContainer1
        ' 
        ToolStripContainer1.BottomToolStripPanelVisible = False
        ' 
        ' ToolStripContainer1.ContentPanel
        ' 
        ToolStripContainer1.ContentPanel.AutoScroll = True
        ToolStripContainer1.ContentPanel.Controls.Add(SplitContainer1)
        ToolStripContainer1.ContentPanel.Margin = New Padding(0)
        ToolStripContainer1.ContentPanel.Size = New Size(1513, 746)
        ToolStripContainer1.Dock = DockStyle.Fill
        ToolStripContainer1.LeftToolStripPanelVisible = False
        ToolStripContainer1.Location = New Point(1, 0)
        ToolStripContainer1.Name = "ToolStripContainer1"
        ToolStripContainer1.RightToolStripPanelVisible = False
        ToolStripContainer1.Size = New Size(1513, 797)
        ToolStripContainer1.TabIndex = 6
        ToolStripContainer1.Text = "ToolStripContainer1"
        ' 
        ' ToolStripContainer1.TopToolStripPanel
        ' 
        ToolStripContainer1.TopToolStripPanel.BackgroundImageLayout = ImageLayout.Stretch
        ToolStripContainer1.TopToolStripPanel.Controls.Add(ToolStrip_ParametersQuick)
        ToolStripContainer1.TopToolStripPanel.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ToolStripContainer1.TopToolStripPanel.RenderMode = ToolStripRenderMode.System
        ' 
        ' ToolStrip_ParametersQuick
        ' 
        ToolStrip_ParametersQuick.Dock = DockStyle.None
        ToolStrip_ParametersQuick.ImageScalingSize = New Size(24, 24)
        ToolStrip_ParametersQuick.Items.AddRange(New ToolStripItem() {ToolStripDropDownButtonScript, ToolStripDropDownButtonObjects, ToolStripDropDownButtonParameters, ToolStripDropDownButtonProcess, ToolStripDropDownButtonMonitoring, ToolStripDropDownButtonSettings, ToolStripMenuItem_EnterParameters, ToolStripButton_changedirectory, ToolStripLabelDrectory, ToolStripButtonSignIn, ToolStripButtonSaveToCloudQuick, ToolStripButtonBackUpLocallyQuick, ToolStripButtonAI})
        ToolStrip_ParametersQuick.Location = New Point(3, 0)
        ToolStrip_ParametersQuick.Name = "ToolStrip_ParametersQuick"
        ToolStrip_ParametersQuick.Size = New Size(1328, 51)
        ToolStrip_ParametersQuick.TabIndex = 6
        ' 
        ' ToolStripDropDownButtonScript
        ' 
        ToolStripDropDownButtonScript.DropDownItems.AddRange(New ToolStripItem() {MainFolderSaveToolStripMenuItem, ToolStripSeparator6, MainFolderCompareToolStripMenuItem, ToolStripSeparator18, MainFolderRestoreToolStripMenuItem, ToolStripSeparator7, InformationToolStripMenuItem1})
        ToolStripDropDownButtonScript.Font = New Font("Segoe UI", 11F)
        ToolStripDropDownButtonScript.Image = My.Resources.SDResources.Script
        ToolStripDropDownButtonScript.ImageTransparentColor = Color.Magenta
        ToolStripDropDownButtonScript.Name = "ToolStripDropDownButtonScript"
        ToolStripDropDownButtonScript.Size = New Size(60, 48)
        ToolStripDropDownButtonScript.Text = "Script"
        ToolStripDropDownButtonScript.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' MainFolderSaveToolStripMenuItem
        ' 
        MainFolderSaveToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {SavetoCloudToolStripMenuItem, SaveLocallyAsToolStripMenuItem, ToolStripSeparator16, CreateNewMainScriptToolStripMenuItem})
        MainFolderSaveToolStripMenuItem.Name = "MainFolderSaveToolStripMenuItem"
        MainFolderSaveToolStripMenuItem.Size = New Size(157, 24)
        MainFolderSaveToolStripMenuItem.Text = "Save"
        ' 
        ' SavetoCloudToolStripMenuItem
        ' 
        SavetoCloudToolStripMenuItem.Name = "SavetoCloudToolStripMenuItem"
        SavetoCloudToolStripMenuItem.Size = New Size(352, 24)
        SavetoCloudToolStripMenuItem.Text = "to cloud as..."
        ' 
        ' SaveLocallyAsToolStripMenuItem
        ' 
        SaveLocallyAsToolStripMenuItem.Name = "SaveLocallyAsToolStripMenuItem"
        SaveLocallyAsToolStripMenuItem.Size = New Size(352, 24)
        SaveLocallyAsToolStripMenuItem.Text = "to local file..."
        ' 
        ' ToolStripSeparator16
        ' 
        ToolStripSeparator16.Name = "ToolStripSeparator16"
        ToolStripSeparator16.Size = New Size(349, 6)
        ' 
        ' CreateNewMainScriptToolStripMenuItem
        ' 
        CreateNewMainScriptToolStripMenuItem.Name = "CreateNewMainScriptToolStripMenuItem"
        CreateNewMainScriptToolStripMenuItem.Size = New Size(352, 24)
        CreateNewMainScriptToolStripMenuItem.Text = "Create New Main Script using this Version"
        ' 
        ' ToolStripSeparator6
        ' 
        ToolStripSeparator6.Name = "ToolStripSeparator6"
        ToolStripSeparator6.Size = New Size(154, 6)
        ' 
        ' MainFolderCompareToolStripMenuItem
        ' 
        MainFolderCompareToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ShowChangesSinceLastSaveToolStripMenuItem, ToAssignedVersionToolStripMenuItem, ToolStripSeparator20, CompareToLocalScriptToolStripMenuItem})
        MainFolderCompareToolStripMenuItem.Name = "MainFolderCompareToolStripMenuItem"
        MainFolderCompareToolStripMenuItem.Size = New Size(157, 24)
        MainFolderCompareToolStripMenuItem.Text = "Compare to"
        ' 
        ' ShowChangesSinceLastSaveToolStripMenuItem
        ' 
        ShowChangesSinceLastSaveToolStripMenuItem.Name = "ShowChangesSinceLastSaveToolStripMenuItem"
        ShowChangesSinceLastSaveToolStripMenuItem.Size = New Size(274, 24)
        ShowChangesSinceLastSaveToolStripMenuItem.Text = "Latest Version in the Cloud"
        ' 
        ' ToAssignedVersionToolStripMenuItem
        ' 
        ToAssignedVersionToolStripMenuItem.Name = "ToAssignedVersionToolStripMenuItem"
        ToAssignedVersionToolStripMenuItem.Size = New Size(274, 24)
        ToAssignedVersionToolStripMenuItem.Text = "Assigned Version in the Cloud"
        ' 
        ' ToolStripSeparator20
        ' 
        ToolStripSeparator20.Name = "ToolStripSeparator20"
        ToolStripSeparator20.Size = New Size(271, 6)
        ' 
        ' CompareToLocalScriptToolStripMenuItem
        ' 
        CompareToLocalScriptToolStripMenuItem.Name = "CompareToLocalScriptToolStripMenuItem"
        CompareToLocalScriptToolStripMenuItem.Size = New Size(274, 24)
        CompareToLocalScriptToolStripMenuItem.Text = "Script Version on this Device..."
        ' 
        ' ToolStripSeparator18
        ' 
        ToolStripSeparator18.Name = "ToolStripSeparator18"
        ToolStripSeparator18.Size = New Size(154, 6)
        ' 
        ' MainFolderRestoreToolStripMenuItem
        ' 
        MainFolderRestoreToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {FromCloudBackupToolStripMenuItem, FromLocalScriptToolStripMenuItem})
        MainFolderRestoreToolStripMenuItem.Name = "MainFolderRestoreToolStripMenuItem"
        MainFolderRestoreToolStripMenuItem.Size = New Size(157, 24)
        MainFolderRestoreToolStripMenuItem.Text = "Restore"
        ' 
        ' FromCloudBackupToolStripMenuItem
        ' 
        FromCloudBackupToolStripMenuItem.Name = "FromCloudBackupToolStripMenuItem"
        FromCloudBackupToolStripMenuItem.Size = New Size(207, 24)
        FromCloudBackupToolStripMenuItem.Text = "From Cloud Backup"
        ' 
        ' FromLocalScriptToolStripMenuItem
        ' 
        FromLocalScriptToolStripMenuItem.Name = "FromLocalScriptToolStripMenuItem"
        FromLocalScriptToolStripMenuItem.Size = New Size(207, 24)
        FromLocalScriptToolStripMenuItem.Text = "From Local Script"
        ' 
        ' ToolStripSeparator7
        ' 
        ToolStripSeparator7.Name = "ToolStripSeparator7"
        ToolStripSeparator7.Size = New Size(154, 6)
        ' 
        ' InformationToolStripMenuItem1
        ' 
        InformationToolStripMenuItem1.Name = "InformationToolStripMenuItem1"
        InformationToolStripMenuItem1.Size = New Size(157, 24)
        InformationToolStripMenuItem1.Text = "Information"
        ' 
        ' ToolStripDropDownButtonObjects
        ' 
        ToolStripDropDownButtonObjects.DropDownItems.AddRange(New ToolStripItem() {ConnectionsToolStripMenuItem1, ToolStripSeparator4, SourceTablesToolStripMenuItem1, TargetTablesToolStripMenuItem1, ToolStripSeparator5, StepsToolStripMenuItem1})
        ToolStripDropDownButtonObjects.Font = New Font("Segoe UI", 11F)
        ToolStripDropDownButtonObjects.Image = CType(resources.GetObject("ToolStripDropDownButtonObjects.Image"), Image)
        ToolStripDropDownButtonObjects.ImageTransparentColor = Color.Magenta
        ToolStripDropDownButtonObjects.Name = "ToolStripDropDownButtonObjects"
        ToolStripDropDownButtonObjects.Size = New Size(72, 48)
        ToolStripDropDownButtonObjects.Text = "Objects"
        ToolStripDropDownButtonObjects.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ConnectionsToolStripMenuItem1
        ' 
        ConnectionsToolStripMenuItem1.Name = "ConnectionsToolStripMenuItem1"
        ConnectionsToolStripMenuItem1.Size = New Size(168, 24)
        ConnectionsToolStripMenuItem1.Text = "Connections"
        ' 
        ' ToolStripSeparator4
        ' 
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New Size(165, 6)
        ' 
        ' SourceTablesToolStripMenuItem1
        ' 
        SourceTablesToolStripMenuItem1.Name = "SourceTablesToolStripMenuItem1"
        SourceTablesToolStripMenuItem1.Size = New Size(168, 24)
        SourceTablesToolStripMenuItem1.Text = "Source Tables"
        ' 
        ' TargetTablesToolStripMenuItem1
        ' 
        TargetTablesToolStripMenuItem1.Name = "TargetTablesToolStripMenuItem1"
        TargetTablesToolStripMenuItem1.Size = New Size(168, 24)
        TargetTablesToolStripMenuItem1.Text = "Target Tables"
        ' 
        ' ToolStripSeparator5
        ' 
        ToolStripSeparator5.Name = "ToolStripSeparator5"
        ToolStripSeparator5.Size = New Size(165, 6)
        ' 
        ' StepsToolStripMenuItem1
        ' 
        StepsToolStripMenuItem1.Name = "StepsToolStripMenuItem1"
        StepsToolStripMenuItem1.Size = New Size(168, 24)
        StepsToolStripMenuItem1.Text = "Steps"
        ' 
        ' ToolStripDropDownButtonParameters
        ' 
        ToolStripDropDownButtonParameters.DropDownItems.AddRange(New ToolStripItem() {DesignParametersToolStripMenuItem, ToolStripSeparator3, DisplayParametersToolStripMenuItem, EnterParametersToolStripMenuItem, ToolStripSeparator2, ToolStripMenuItemResetFromExecutionObject, ResetParametersToolStripMenuItem})
        ToolStripDropDownButtonParameters.Font = New Font("Segoe UI", 11F)
        ToolStripDropDownButtonParameters.Image = CType(resources.GetObject("ToolStripDropDownButtonParameters.Image"), Image)
        ToolStripDropDownButtonParameters.ImageTransparentColor = Color.Magenta
        ToolStripDropDownButtonParameters.Name = "ToolStripDropDownButtonParameters"
        ToolStripDropDownButtonParameters.Size = New Size(95, 48)
        ToolStripDropDownButtonParameters.Text = "Parameters"
        ToolStripDropDownButtonParameters.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' DesignParametersToolStripMenuItem
        ' 
        DesignParametersToolStripMenuItem.Name = "DesignParametersToolStripMenuItem"
        DesignParametersToolStripMenuItem.Size = New Size(266, 24)
        DesignParametersToolStripMenuItem.Text = "Design"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(263, 6)
        ' 
        ' DisplayParametersToolStripMenuItem
        ' 
        DisplayParametersToolStripMenuItem.Name = "DisplayParametersToolStripMenuItem"
        DisplayParametersToolStripMenuItem.Size = New Size(266, 24)
        DisplayParametersToolStripMenuItem.Text = "Display"
        ' 
        ' EnterParametersToolStripMenuItem
        ' 
        EnterParametersToolStripMenuItem.Name = "EnterParametersToolStripMenuItem"
        EnterParametersToolStripMenuItem.Size = New Size(266, 24)
        EnterParametersToolStripMenuItem.Text = "Enter"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(263, 6)
        ' 
        ' ToolStripMenuItemResetFromExecutionObject
        ' 
        ToolStripMenuItemResetFromExecutionObject.Name = "ToolStripMenuItemResetFromExecutionObject"
        ToolStripMenuItemResetFromExecutionObject.Size = New Size(266, 24)
        ToolStripMenuItemResetFromExecutionObject.Text = "Reset from Execution Object"
        ' 
        ' ResetParametersToolStripMenuItem
        ' 
        ResetParametersToolStripMenuItem.Name = "ResetParametersToolStripMenuItem"
        ResetParametersToolStripMenuItem.Size = New Size(266, 24)
        ResetParametersToolStripMenuItem.Text = "Initialize"
        ' 
        ' ToolStripDropDownButtonProcess
        ' 
        ToolStripDropDownButtonProcess.DropDownItems.AddRange(New ToolStripItem() {NewToolStripMenuItem, ToolStripSeparator9, RunToolStripMenuItem, StopToolStripMenuItem, ToolStripSeparator10, MainFolderDatabaseToolStripMenuItem, ToolStripSeparator12, ReportsToolStripMenuItem})
        ToolStripDropDownButtonProcess.Font = New Font("Segoe UI", 11F)
        ToolStripDropDownButtonProcess.Image = CType(resources.GetObject("ToolStripDropDownButtonProcess.Image"), Image)
        ToolStripDropDownButtonProcess.ImageTransparentColor = Color.Magenta
        ToolStripDropDownButtonProcess.Name = "ToolStripDropDownButtonProcess"
        ToolStripDropDownButtonProcess.Size = New Size(71, 48)
        ToolStripDropDownButtonProcess.Text = "Process"
        ToolStripDropDownButtonProcess.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' NewToolStripMenuItem
        ' 
        NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        NewToolStripMenuItem.Size = New Size(141, 24)
        NewToolStripMenuItem.Text = "New"
        ' 
        ' ToolStripSeparator9
        ' 
        ToolStripSeparator9.Name = "ToolStripSeparator9"
        ToolStripSeparator9.Size = New Size(138, 6)
        ' 
        ' RunToolStripMenuItem
        ' 
        RunToolStripMenuItem.Name = "RunToolStripMenuItem"
        RunToolStripMenuItem.Size = New Size(141, 24)
        RunToolStripMenuItem.Text = "Run"
        ' 
        ' StopToolStripMenuItem
        ' 
        StopToolStripMenuItem.Name = "StopToolStripMenuItem"
        StopToolStripMenuItem.Size = New Size(141, 24)
        StopToolStripMenuItem.Text = "Stop"
        ' 
        ' ToolStripSeparator10
        ' 
        ToolStripSeparator10.Name = "ToolStripSeparator10"
        ToolStripSeparator10.Size = New Size(138, 6)
        ' 
        ' MainFolderDatabaseToolStripMenuItem
        ' 
        MainFolderDatabaseToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {CheckToolStripMenuItem, ExportToolStripMenuItem, ReAttachToolStripMenuItem})
        MainFolderDatabaseToolStripMenuItem.Name = "MainFolderDatabaseToolStripMenuItem"
        MainFolderDatabaseToolStripMenuItem.Size = New Size(141, 24)
        MainFolderDatabaseToolStripMenuItem.Text = "Database"
        ' 
        ' CheckToolStripMenuItem
        ' 
        CheckToolStripMenuItem.Name = "CheckToolStripMenuItem"
        CheckToolStripMenuItem.Size = New Size(138, 24)
        CheckToolStripMenuItem.Text = "Check"
        ' 
        ' ExportToolStripMenuItem
        ' 
        ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        ExportToolStripMenuItem.Size = New Size(138, 24)
        ExportToolStripMenuItem.Text = "Export"
        ' 
        ' ReAttachToolStripMenuItem
        ' 
        ReAttachToolStripMenuItem.Name = "ReAttachToolStripMenuItem"
        ReAttachToolStripMenuItem.Size = New Size(138, 24)
        ReAttachToolStripMenuItem.Text = "ReAttach"
        ' 
        ' ToolStripSeparator12
        ' 
        ToolStripSeparator12.Name = "ToolStripSeparator12"
        ToolStripSeparator12.Size = New Size(138, 6)
        ' 
        ' ReportsToolStripMenuItem
        ' 
        ReportsToolStripMenuItem.Name = "ReportsToolStripMenuItem"
        ReportsToolStripMenuItem.Size = New Size(141, 24)
        ReportsToolStripMenuItem.Text = "Report"
        ' 
        ' ToolStripDropDownButtonMonitoring
        ' 
        ToolStripDropDownButtonMonitoring.DropDownItems.AddRange(New ToolStripItem() {MainFolderMessagesToolStripMenuItem, OpenCurrentLogFolderToolStripMenuItem, ToolStripSeparator13, MainFolderCloudWatchDashboardToolStripMenuItem})
        ToolStripDropDownButtonMonitoring.Font = New Font("Segoe UI", 11F)
        ToolStripDropDownButtonMonitoring.Image = CType(resources.GetObject("ToolStripDropDownButtonMonitoring.Image"), Image)
        ToolStripDropDownButtonMonitoring.ImageTransparentColor = Color.Magenta
        ToolStripDropDownButtonMonitoring.Name = "ToolStripDropDownButtonMonitoring"
        ToolStripDropDownButtonMonitoring.Size = New Size(96, 48)
        ToolStripDropDownButtonMonitoring.Text = "Monitoring"
        ToolStripDropDownButtonMonitoring.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' MainFolderMessagesToolStripMenuItem
        ' 
        MainFolderMessagesToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {UserMessagesToolStripMenuItem, ErrorsToolStripMenuItem, AllToolStripMenuItem})
        MainFolderMessagesToolStripMenuItem.Name = "MainFolderMessagesToolStripMenuItem"
        MainFolderMessagesToolStripMenuItem.Size = New Size(280, 24)
        MainFolderMessagesToolStripMenuItem.Text = "Messages"
        ' 
        ' UserMessagesToolStripMenuItem
        ' 
        UserMessagesToolStripMenuItem.Name = "UserMessagesToolStripMenuItem"
        UserMessagesToolStripMenuItem.Size = New Size(175, 24)
        UserMessagesToolStripMenuItem.Text = "User Messages"
        ' 
        ' ErrorsToolStripMenuItem
        ' 
        ErrorsToolStripMenuItem.Name = "ErrorsToolStripMenuItem"
        ErrorsToolStripMenuItem.Size = New Size(175, 24)
        ErrorsToolStripMenuItem.Text = "Errors"
        ' 
        ' AllToolStripMenuItem
        ' 
        AllToolStripMenuItem.Name = "AllToolStripMenuItem"
        AllToolStripMenuItem.Size = New Size(175, 24)
        AllToolStripMenuItem.Text = "All"
        ' 
        ' OpenCurrentLogFolderToolStripMenuItem
        ' 
        OpenCurrentLogFolderToolStripMenuItem.Name = "OpenCurrentLogFolderToolStripMenuItem"
        OpenCurrentLogFolderToolStripMenuItem.Size = New Size(280, 24)
        OpenCurrentLogFolderToolStripMenuItem.Text = "Open Folder for Message Logs"
        ' 
        ' ToolStripSeparator13
        ' 
        ToolStripSeparator13.Name = "ToolStripSeparator13"
        ToolStripSeparator13.Size = New Size(277, 6)
        ' 
        ' MainFolderCloudWatchDashboardToolStripMenuItem
        ' 
        MainFolderCloudWatchDashboardToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {CloudToolStripMenuItem, LocalToolStripMenuItem, AdvancedToolStripMenuItem})
        MainFolderCloudWatchDashboardToolStripMenuItem.Name = "MainFolderCloudWatchDashboardToolStripMenuItem"
        MainFolderCloudWatchDashboardToolStripMenuItem.Size = New Size(280, 24)
        MainFolderCloudWatchDashboardToolStripMenuItem.Text = "Cloud Watch Dashboard"
        ' 
        ' CloudToolStripMenuItem
        ' 
        CloudToolStripMenuItem.Name = "CloudToolStripMenuItem"
        CloudToolStripMenuItem.Size = New Size(144, 24)
        CloudToolStripMenuItem.Text = "Cloud"
        ' 
        ' LocalToolStripMenuItem
        ' 
        LocalToolStripMenuItem.Name = "LocalToolStripMenuItem"
        LocalToolStripMenuItem.Size = New Size(144, 24)
        LocalToolStripMenuItem.Text = "Local"
        ' 
        ' AdvancedToolStripMenuItem
        ' 
        AdvancedToolStripMenuItem.Name = "AdvancedToolStripMenuItem"
        AdvancedToolStripMenuItem.Size = New Size(144, 24)
        AdvancedToolStripMenuItem.Text = "Advanced"
        ' 
        ' ToolStripDropDownButtonSettings
        ' 
        ToolStripDropDownButtonSettings.DropDownItems.AddRange(New ToolStripItem() {ApplicationSettingsToolStripMenuItem, PasswordMaintenanceToolStripMenuItem})
        ToolStripDropDownButtonSettings.Font = New Font("Segoe UI", 11F)
        ToolStripDropDownButtonSettings.Image = CType(resources.GetObject("ToolStripDropDownButtonSettings.Image"), Image)
        ToolStripDropDownButtonSettings.ImageTransparentColor = Color.Magenta
        ToolStripDropDownButtonSettings.Name = "ToolStripDropDownButtonSettings"
        ToolStripDropDownButtonSettings.Size = New Size(75, 48)
        ToolStripDropDownButtonSettings.Text = "Settings"
        ToolStripDropDownButtonSettings.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ApplicationSettingsToolStripMenuItem
        ' 
        ApplicationSettingsToolStripMenuItem.Name = "ApplicationSettingsToolStripMenuItem"
        ApplicationSettingsToolStripMenuItem.Size = New Size(228, 24)
        ApplicationSettingsToolStripMenuItem.Text = "Application Settings"
        ' 
        ' PasswordMaintenanceToolStripMenuItem
        ' 
        PasswordMaintenanceToolStripMenuItem.Name = "PasswordMaintenanceToolStripMenuItem"
        PasswordMaintenanceToolStripMenuItem.Size = New Size(228, 24)
        PasswordMaintenanceToolStripMenuItem.Text = "Password Maintenance"
        ' 
        ' ToolStripMenuItem_EnterParameters
        ' 
        ToolStripMenuItem_EnterParameters.Image = My.Resources.SDResources.Parameters
        ToolStripMenuItem_EnterParameters.Margin = New Padding(70, 0, 0, 0)
        ToolStripMenuItem_EnterParameters.Name = "ToolStripMenuItem_EnterParameters"
        ToolStripMenuItem_EnterParameters.Size = New Size(108, 51)
        ToolStripMenuItem_EnterParameters.Text = "Enter Parameters"
        ToolStripMenuItem_EnterParameters.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ToolStripButton_changedirectory
        ' 
        ToolStripButton_changedirectory.Image = CType(resources.GetObject("ToolStripButton_changedirectory.Image"), Image)
        ToolStripButton_changedirectory.ImageTransparentColor = Color.Magenta
        ToolStripButton_changedirectory.Margin = New Padding(2, 1, 0, 2)
        ToolStripButton_changedirectory.Name = "ToolStripButton_changedirectory"
        ToolStripButton_changedirectory.Size = New Size(118, 48)
        ToolStripButton_changedirectory.Text = "Change Main Folder"
        ToolStripButton_changedirectory.TextImageRelation = TextImageRelation.ImageAboveText
        ToolStripButton_changedirectory.ToolTipText = "Change Folder"
        ' 
        ' ToolStripLabelDrectory
        ' 
        ToolStripLabelDrectory.DisplayStyle = ToolStripItemDisplayStyle.Text
        ToolStripLabelDrectory.Font = New Font("Segoe UI", 9F, FontStyle.Italic, GraphicsUnit.Point, CByte(0))
        ToolStripLabelDrectory.Image = CType(resources.GetObject("ToolStripLabelDrectory.Image"), Image)
        ToolStripLabelDrectory.ImageAlign = ContentAlignment.MiddleLeft
        ToolStripLabelDrectory.Margin = New Padding(0, 1, 70, 2)
        ToolStripLabelDrectory.Name = "ToolStripLabelDrectory"
        ToolStripLabelDrectory.Size = New Size(70, 48)
        ToolStripLabelDrectory.Text = "C:\Directory"
        ' 
        ' ToolStripButtonSignIn
        ' 
        ToolStripButtonSignIn.Alignment = ToolStripItemAlignment.Right
        ToolStripButtonSignIn.Image = My.Resources.SDResources.Orange
        ToolStripButtonSignIn.ImageTransparentColor = Color.Magenta
        ToolStripButtonSignIn.Margin = New Padding(70, 1, 0, 2)
        ToolStripButtonSignIn.Name = "ToolStripButtonSignIn"
        ToolStripButtonSignIn.Size = New Size(47, 48)
        ToolStripButtonSignIn.Text = "Sign In"
        ToolStripButtonSignIn.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ToolStripButtonSaveToCloudQuick
        ' 
        ToolStripButtonSaveToCloudQuick.Alignment = ToolStripItemAlignment.Right
        ToolStripButtonSaveToCloudQuick.Image = My.Resources.SDResources.Save_to_cloud
        ToolStripButtonSaveToCloudQuick.ImageTransparentColor = Color.Magenta
        ToolStripButtonSaveToCloudQuick.Name = "ToolStripButtonSaveToCloudQuick"
        ToolStripButtonSaveToCloudQuick.Size = New Size(84, 48)
        ToolStripButtonSaveToCloudQuick.Text = "Save to Cloud"
        ToolStripButtonSaveToCloudQuick.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ToolStripButtonBackUpLocallyQuick
        ' 
        ToolStripButtonBackUpLocallyQuick.Alignment = ToolStripItemAlignment.Right
        ToolStripButtonBackUpLocallyQuick.Image = My.Resources.SDResources.Back_Up_Script_Locally
        ToolStripButtonBackUpLocallyQuick.ImageTransparentColor = Color.Magenta
        ToolStripButtonBackUpLocallyQuick.Name = "ToolStripButtonBackUpLocallyQuick"
        ToolStripButtonBackUpLocallyQuick.Size = New Size(81, 48)
        ToolStripButtonBackUpLocallyQuick.Text = "Local Backup"
        ToolStripButtonBackUpLocallyQuick.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ToolStripButtonAI
        ' 
        ToolStripButtonAI.Alignment = ToolStripItemAlignment.Right
        ToolStripButtonAI.Image = CType(resources.GetObject("ToolStripButtonAI.Image"), Image)
        ToolStripButtonAI.ImageTransparentColor = Color.Black
        ToolStripButtonAI.Margin = New Padding(0, 1, 40, 2)
        ToolStripButtonAI.Name = "ToolStripButtonAI"
        ToolStripButtonAI.Size = New Size(87, 48)
        ToolStripButtonAI.Text = "Chat with Ahri"
        ToolStripButtonAI.TextAlign = ContentAlignment.BottomCenter
        ToolStripButtonAI.TextImageRelation = TextImageRelation.ImageAboveText
        ' 
        ' ContextMenuStrip1
        ' 
        ContextMenuStrip1.ImageScalingSize = New Size(24, 24)
        ContextMenuStrip1.Name = "ContextMenuStrip1"
        ContextMenuStrip1.Size = New Size(61, 4)
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(304, 22)
        ToolStripMenuItem1.Text = "Copy this Object into the ClipBoard for Ahri"
        ' 
        ' VScriptWorker
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(1515, 797)
        Controls.Add(ToolStripContainer1)
        ForeColor = SystemColors.ControlText
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(0, 1, 0, 1)
        Name = "VScriptWorker"
        Padding = New Padding(1, 0, 1, 0)
        StartPosition = FormStartPosition.CenterParent
        Text = "SmartData by ObroVik"
        ContextMenuStripCentralTree.ResumeLayout(False)
        SplitContainer1.Panel1.ResumeLayout(False)
        SplitContainer1.Panel1.PerformLayout()
        CType(SplitContainer1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainer1.ResumeLayout(False)
        CentralStatus.ResumeLayout(False)
        CentralStatus.PerformLayout()
        ToolStripContainer1.ContentPanel.ResumeLayout(False)
        ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        ToolStripContainer1.TopToolStripPanel.PerformLayout()
        ToolStripContainer1.ResumeLayout(False)
        ToolStripContainer1.PerformLayout()
        ToolStrip_ParametersQuick.ResumeLayout(False)
        ToolStrip_ParametersQuick.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
