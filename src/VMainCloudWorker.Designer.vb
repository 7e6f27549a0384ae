Partial Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VMainCloudWorker))
        Me.ContextMenuStripCustomer = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItemUploadFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemDeleteFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemDownloadFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditParameterValueToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SpecialEditMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator_MaintainScript = New System.Windows.Forms.ToolStripSeparator()
        Me.AddNewObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloneThisObjectAndItsScriptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuDisplay = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditObjectStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorDelete = New System.Windows.Forms.ToolStripSeparator()
        Me.ReloadObjectFromTheCloudToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorSave = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.AsObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AsKeyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileAsShortCutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.CompareGroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CompareToAnotherObjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator_ComparedToCopiedITem = New System.Windows.Forms.ToolStripSeparator()
        Me.ExecuteToolstripMenuitem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExecuteOnline = New System.Windows.Forms.ToolStripMenuItem()
        Me.CancelACloudProcessToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorCancelCloudProcess = New System.Windows.Forms.ToolStripSeparator()
        Me.AssignScheduleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckScheduleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorCheckSchedule = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemCreateSchedule = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorCreateSchedule = New System.Windows.Forms.ToolStripSeparator()
        Me.DisableScheduleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnableScheduleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorEnableSchedule = New System.Windows.Forms.ToolStripSeparator()
        Me.DeleteSchedulerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AssignToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DisplayVersionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.AssignMainScriptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorAssignMainScript = New System.Windows.Forms.ToolStripSeparator()
        Me.SpecificAssignmentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorFreezeSpecificScriptVersion = New System.Windows.Forms.ToolStripSeparator()
        Me.CurrentLatestAssignmentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutomaticAssignmentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BottomToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.RightToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.LeftToolStripPanel = New System.Windows.Forms.ToolStripPanel()
        Me.ContentPanel = New System.Windows.Forms.ToolStripContentPanel()
        Me.HeaderMenuStrip = New System.Windows.Forms.MenuStrip()
        Me.ScriptMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_NEW = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_Project_LOAD = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorRecentItems = New System.Windows.Forms.ToolStripSeparator()
        Me.ViewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProcessTypesViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_AdminView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_CustomerView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemSchedulingView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_ProcessView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.ScriptViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_ScriptView = New System.Windows.Forms.ToolStripMenuItem()
        Me.MonitoringMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_EXECUTION_REPORTS_LOG = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenMainLogFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemDashBoards = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloudMonitoringToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LocalMonitoringToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdvancedTechnicalDashboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SQLServerMaintenanceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemCheckInstance = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemCleanInstance = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemDeleteSQLServerInstance = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemCreateInstance = New System.Windows.Forms.ToolStripMenuItem()
        Me.AIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MENU_DXApplication_Settings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemApplicationSettings = New System.Windows.Forms.ToolStripSeparator()
        Me.BrowserLogoffToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SSAuthenticate = New System.Windows.Forms.ToolStripButton()
        Me.LastModifiedCombobox = New System.Windows.Forms.ToolStripComboBox()
        Me.MineCombobox = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripTextBox1 = New System.Windows.Forms.ToolStripTextBox()
        Me.CustomerComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripTextBox2 = New System.Windows.Forms.ToolStripTextBox()
        Me.StatusStrip_torvavio = New System.Windows.Forms.StatusStrip()
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TreeViewCustomer = New System.Windows.Forms.TreeView()
        Me.ContextMenuStripCustomer.SuspendLayout()
        Me.HeaderMenuStrip.SuspendLayout()
        Me.StatusStrip_torvavio.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStripCustomer
        '
        Me.ContextMenuStripCustomer.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStripCustomer.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemUploadFile, Me.ToolStripMenuItemDeleteFile, Me.ToolStripMenuItemDownloadFile, Me.EditParameterValueToolStripMenuItem1, Me.SpecialEditMenuItem, Me.ToolStripSeparator_MaintainScript, Me.AddNewObjectToolStripMenuItem, Me.CloneThisObjectAndItsScriptToolStripMenuItem, Me.ToolStripMenuDisplay, Me.EditObjectStripMenuItem, Me.DeleteObjectToolStripMenuItem, Me.ToolStripSeparatorDelete, Me.ReloadObjectFromTheCloudToolStripMenuItem, Me.SaveObjectToolStripMenuItem, Me.ToolStripSeparatorSave, Me.ToolStripMenuItemCopy, Me.ToolStripMenuItemPaste, Me.CompareGroupToolStripMenuItem, Me.ToolStripSeparator_ComparedToCopiedITem, Me.ExecuteToolstripMenuitem, Me.AssignToolStripMenuItem})
        Me.ContextMenuStripCustomer.Name = "ContextMenuStrip1"
        Me.ContextMenuStripCustomer.Size = New System.Drawing.Size(314, 402)
        '
        'ToolStripMenuItemUploadFile
        '
        Me.ToolStripMenuItemUploadFile.Name = "ToolStripMenuItemUploadFile"
        Me.ToolStripMenuItemUploadFile.Size = New System.Drawing.Size(313, 22)
        Me.ToolStripMenuItemUploadFile.Text = "Upload File"
        '
        'ToolStripMenuItemDeleteFile
        '
        Me.ToolStripMenuItemDeleteFile.Name = "ToolStripMenuItemDeleteFile"
        Me.ToolStripMenuItemDeleteFile.Size = New System.Drawing.Size(313, 22)
        Me.ToolStripMenuItemDeleteFile.Text = "Delete File from Cloud"
        '
        'ToolStripMenuItemDownloadFile
        '
        Me.ToolStripMenuItemDownloadFile.Name = "ToolStripMenuItemDownloadFile"
        Me.ToolStripMenuItemDownloadFile.Size = New System.Drawing.Size(313, 22)
        Me.ToolStripMenuItemDownloadFile.Text = "Download File"
        '
        'EditParameterValueToolStripMenuItem1
        '
        Me.EditParameterValueToolStripMenuItem1.Name = "EditParameterValueToolStripMenuItem1"
        Me.EditParameterValueToolStripMenuItem1.Size = New System.Drawing.Size(313, 22)
        Me.EditParameterValueToolStripMenuItem1.Text = "Edit Parameter Value"
        '
        'SpecialEditMenuItem
        '
        Me.SpecialEditMenuItem.Name = "SpecialEditMenuItem"
        Me.SpecialEditMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.SpecialEditMenuItem.Text = "Maintain Script"
        '
        'ToolStripSeparator_MaintainScript
        '
        Me.ToolStripSeparator_MaintainScript.Name = "ToolStripSeparator_MaintainScript"
        Me.ToolStripSeparator_MaintainScript.Size = New System.Drawing.Size(310, 6)
        '
        'AddNewObjectToolStripMenuItem
        '
        Me.AddNewObjectToolStripMenuItem.Name = "AddNewObjectToolStripMenuItem"
        Me.AddNewObjectToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.AddNewObjectToolStripMenuItem.Text = "Add New"
        '
        'CloneThisObjectAndItsScriptToolStripMenuItem
        '
        Me.CloneThisObjectAndItsScriptToolStripMenuItem.Name = "CloneThisObjectAndItsScriptToolStripMenuItem"
        Me.CloneThisObjectAndItsScriptToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.CloneThisObjectAndItsScriptToolStripMenuItem.Text = "Clone"
        '
        'ToolStripMenuDisplay
        '
        Me.ToolStripMenuDisplay.Name = "ToolStripMenuDisplay"
        Me.ToolStripMenuDisplay.Size = New System.Drawing.Size(313, 22)
        Me.ToolStripMenuDisplay.Text = "Display"
        '
        'EditObjectStripMenuItem
        '
        Me.EditObjectStripMenuItem.Name = "EditObjectStripMenuItem"
        Me.EditObjectStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.EditObjectStripMenuItem.Text = "Edit"
        '
        'DeleteObjectToolStripMenuItem
        '
        Me.DeleteObjectToolStripMenuItem.Name = "DeleteObjectToolStripMenuItem"
        Me.DeleteObjectToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.DeleteObjectToolStripMenuItem.Text = "Delete"
        '
        'ToolStripSeparatorDelete
        '
        Me.ToolStripSeparatorDelete.Name = "ToolStripSeparatorDelete"
        Me.ToolStripSeparatorDelete.Size = New System.Drawing.Size(310, 6)
        '
        'ReloadObjectFromTheCloudToolStripMenuItem
        '
        Me.ReloadObjectFromTheCloudToolStripMenuItem.Name = "ReloadObjectFromTheCloudToolStripMenuItem"
        Me.ReloadObjectFromTheCloudToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.ReloadObjectFromTheCloudToolStripMenuItem.Text = "Reload from the Cloud (Discard Local Object)"
        '
        'SaveObjectToolStripMenuItem
        '
        Me.SaveObjectToolStripMenuItem.Name = "SaveObjectToolStripMenuItem"
        Me.SaveObjectToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.SaveObjectToolStripMenuItem.Text = "Save"
        '
        'ToolStripSeparatorSave
        '
        Me.ToolStripSeparatorSave.Name = "ToolStripSeparatorSave"
        Me.ToolStripSeparatorSave.Size = New System.Drawing.Size(310, 6)
        '
        'ToolStripMenuItemCopy
        '
        Me.ToolStripMenuItemCopy.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AsObjectToolStripMenuItem, Me.AsKeyToolStripMenuItem, Me.FileAsShortCutToolStripMenuItem})
        Me.ToolStripMenuItemCopy.Name = "ToolStripMenuItemCopy"
        Me.ToolStripMenuItemCopy.Size = New System.Drawing.Size(313, 22)
        Me.ToolStripMenuItemCopy.Text = "Copy to"
        '
        'AsObjectToolStripMenuItem
        '
        Me.AsObjectToolStripMenuItem.Name = "AsObjectToolStripMenuItem"
        Me.AsObjectToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.AsObjectToolStripMenuItem.Text = "Clipboard As Object"
        '
        'AsKeyToolStripMenuItem
        '
        Me.AsKeyToolStripMenuItem.Name = "AsKeyToolStripMenuItem"
        Me.AsKeyToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.AsKeyToolStripMenuItem.Text = "Clipboard As Key"
        '
        'FileAsShortCutToolStripMenuItem
        '
        Me.FileAsShortCutToolStripMenuItem.Name = "FileAsShortCutToolStripMenuItem"
        Me.FileAsShortCutToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.FileAsShortCutToolStripMenuItem.Text = "File as ShortCut"
        '
        'ToolStripMenuItemPaste
        '
        Me.ToolStripMenuItemPaste.Name = "ToolStripMenuItemPaste"
        Me.ToolStripMenuItemPaste.Size = New System.Drawing.Size(313, 22)
        Me.ToolStripMenuItemPaste.Text = "Paste"
        '
        'CompareGroupToolStripMenuItem
        '
        Me.CompareGroupToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CompareToAnotherObjectToolStripMenuItem, Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem})
        Me.CompareGroupToolStripMenuItem.Name = "CompareGroupToolStripMenuItem"
        Me.CompareGroupToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.CompareGroupToolStripMenuItem.Text = "Compare"
        '
        'CompareToAnotherObjectToolStripMenuItem
        '
        Me.CompareToAnotherObjectToolStripMenuItem.Name = "CompareToAnotherObjectToolStripMenuItem"
        Me.CompareToAnotherObjectToolStripMenuItem.Size = New System.Drawing.Size(302, 22)
        Me.CompareToAnotherObjectToolStripMenuItem.Text = "Compare to Copied Item"
        Me.CompareToAnotherObjectToolStripMenuItem.ToolTipText = "Compare with another object (Has to be the same type)"
        '
        'ShowDifferencesBetweenLocalAndCloudToolStripMenuItem
        '
        Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem.Name = "ShowDifferencesBetweenLocalAndCloudToolStripMenuItem"
        Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem.Size = New System.Drawing.Size(302, 22)
        Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem.Text = "Show Differences between Local and Cloud"
        '
        'ToolStripSeparator_ComparedToCopiedITem
        '
        Me.ToolStripSeparator_ComparedToCopiedITem.Name = "ToolStripSeparator_ComparedToCopiedITem"
        Me.ToolStripSeparator_ComparedToCopiedITem.Size = New System.Drawing.Size(310, 6)
        '
        'ExecuteToolstripMenuitem
        '
        Me.ExecuteToolstripMenuitem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExecuteOnline, Me.CancelACloudProcessToolStripMenuItem, Me.ToolStripSeparatorCancelCloudProcess, Me.AssignScheduleToolStripMenuItem})
        Me.ExecuteToolstripMenuitem.Name = "ExecuteToolstripMenuitem"
        Me.ExecuteToolstripMenuitem.Size = New System.Drawing.Size(313, 22)
        Me.ExecuteToolstripMenuitem.Text = "Execution"
        '
        'ExecuteOnline
        '
        Me.ExecuteOnline.Name = "ExecuteOnline"
        Me.ExecuteOnline.Size = New System.Drawing.Size(188, 22)
        Me.ExecuteOnline.Text = "Execute In the Cloud"
        '
        'CancelACloudProcessToolStripMenuItem
        '
        Me.CancelACloudProcessToolStripMenuItem.Name = "CancelACloudProcessToolStripMenuItem"
        Me.CancelACloudProcessToolStripMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.CancelACloudProcessToolStripMenuItem.Text = "Cancel Cloud Process"
        '
        'ToolStripSeparatorCancelCloudProcess
        '
        Me.ToolStripSeparatorCancelCloudProcess.Name = "ToolStripSeparatorCancelCloudProcess"
        Me.ToolStripSeparatorCancelCloudProcess.Size = New System.Drawing.Size(185, 6)
        '
        'AssignScheduleToolStripMenuItem
        '
        Me.AssignScheduleToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckScheduleToolStripMenuItem, Me.ToolStripSeparatorCheckSchedule, Me.ToolStripMenuItemCreateSchedule, Me.ToolStripSeparatorCreateSchedule, Me.DisableScheduleToolStripMenuItem, Me.EnableScheduleToolStripMenuItem, Me.ToolStripSeparatorEnableSchedule, Me.DeleteSchedulerToolStripMenuItem})
        Me.AssignScheduleToolStripMenuItem.Name = "AssignScheduleToolStripMenuItem"
        Me.AssignScheduleToolStripMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.AssignScheduleToolStripMenuItem.Text = "Scheduling"
        '
        'CheckScheduleToolStripMenuItem
        '
        Me.CheckScheduleToolStripMenuItem.Name = "CheckScheduleToolStripMenuItem"
        Me.CheckScheduleToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.CheckScheduleToolStripMenuItem.Text = "Check Schedule"
        '
        'ToolStripSeparatorCheckSchedule
        '
        Me.ToolStripSeparatorCheckSchedule.Name = "ToolStripSeparatorCheckSchedule"
        Me.ToolStripSeparatorCheckSchedule.Size = New System.Drawing.Size(160, 6)
        '
        'ToolStripMenuItemCreateSchedule
        '
        Me.ToolStripMenuItemCreateSchedule.Name = "ToolStripMenuItemCreateSchedule"
        Me.ToolStripMenuItemCreateSchedule.Size = New System.Drawing.Size(163, 22)
        Me.ToolStripMenuItemCreateSchedule.Text = "Create Schedule"
        '
        'ToolStripSeparatorCreateSchedule
        '
        Me.ToolStripSeparatorCreateSchedule.Name = "ToolStripSeparatorCreateSchedule"
        Me.ToolStripSeparatorCreateSchedule.Size = New System.Drawing.Size(160, 6)
        '
        'DisableScheduleToolStripMenuItem
        '
        Me.DisableScheduleToolStripMenuItem.Name = "DisableScheduleToolStripMenuItem"
        Me.DisableScheduleToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.DisableScheduleToolStripMenuItem.Text = "Disable Schedule"
        '
        'EnableScheduleToolStripMenuItem
        '
        Me.EnableScheduleToolStripMenuItem.Name = "EnableScheduleToolStripMenuItem"
        Me.EnableScheduleToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.EnableScheduleToolStripMenuItem.Text = "Enable Schedule"
        '
        'ToolStripSeparatorEnableSchedule
        '
        Me.ToolStripSeparatorEnableSchedule.Name = "ToolStripSeparatorEnableSchedule"
        Me.ToolStripSeparatorEnableSchedule.Size = New System.Drawing.Size(160, 6)
        '
        'DeleteSchedulerToolStripMenuItem
        '
        Me.DeleteSchedulerToolStripMenuItem.Name = "DeleteSchedulerToolStripMenuItem"
        Me.DeleteSchedulerToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.DeleteSchedulerToolStripMenuItem.Text = "Delete Schedule"
        '
        'AssignToolStripMenuItem
        '
        Me.AssignToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DisplayVersionsToolStripMenuItem, Me.ToolStripSeparator4, Me.AssignMainScriptToolStripMenuItem, Me.ToolStripSeparatorAssignMainScript, Me.SpecificAssignmentToolStripMenuItem, Me.ToolStripSeparatorFreezeSpecificScriptVersion, Me.CurrentLatestAssignmentToolStripMenuItem, Me.AutomaticAssignmentToolStripMenuItem})
        Me.AssignToolStripMenuItem.Name = "AssignToolStripMenuItem"
        Me.AssignToolStripMenuItem.Size = New System.Drawing.Size(313, 22)
        Me.AssignToolStripMenuItem.Text = "Script Assignment"
        '
        'DisplayVersionsToolStripMenuItem
        '
        Me.DisplayVersionsToolStripMenuItem.Name = "DisplayVersionsToolStripMenuItem"
        Me.DisplayVersionsToolStripMenuItem.Size = New System.Drawing.Size(309, 22)
        Me.DisplayVersionsToolStripMenuItem.Text = "Display Versions"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(306, 6)
        '
        'AssignMainScriptToolStripMenuItem
        '
        Me.AssignMainScriptToolStripMenuItem.Name = "AssignMainScriptToolStripMenuItem"
        Me.AssignMainScriptToolStripMenuItem.Size = New System.Drawing.Size(309, 22)
        Me.AssignMainScriptToolStripMenuItem.Text = "Assign Main Script.."
        '
        'ToolStripSeparatorAssignMainScript
        '
        Me.ToolStripSeparatorAssignMainScript.Name = "ToolStripSeparatorAssignMainScript"
        Me.ToolStripSeparatorAssignMainScript.Size = New System.Drawing.Size(306, 6)
        '
        'SpecificAssignmentToolStripMenuItem
        '
        Me.SpecificAssignmentToolStripMenuItem.Name = "SpecificAssignmentToolStripMenuItem"
        Me.SpecificAssignmentToolStripMenuItem.Size = New System.Drawing.Size(309, 22)
        Me.SpecificAssignmentToolStripMenuItem.Text = "Freeze a Specific Script Version..."
        '
        'ToolStripSeparatorFreezeSpecificScriptVersion
        '
        Me.ToolStripSeparatorFreezeSpecificScriptVersion.Name = "ToolStripSeparatorFreezeSpecificScriptVersion"
        Me.ToolStripSeparatorFreezeSpecificScriptVersion.Size = New System.Drawing.Size(306, 6)
        '
        'CurrentLatestAssignmentToolStripMenuItem
        '
        Me.CurrentLatestAssignmentToolStripMenuItem.Name = "CurrentLatestAssignmentToolStripMenuItem"
        Me.CurrentLatestAssignmentToolStripMenuItem.Size = New System.Drawing.Size(309, 22)
        Me.CurrentLatestAssignmentToolStripMenuItem.Text = "Freeze the latest Version of the Current Script"
        Me.CurrentLatestAssignmentToolStripMenuItem.ToolTipText = "Will assign the current default PTV of the current PTM (If no PTM, user can select a PTM first)"
        '
        'AutomaticAssignmentToolStripMenuItem
        '
        Me.AutomaticAssignmentToolStripMenuItem.Name = "AutomaticAssignmentToolStripMenuItem"
        Me.AutomaticAssignmentToolStripMenuItem.Size = New System.Drawing.Size(309, 22)
        Me.AutomaticAssignmentToolStripMenuItem.Text = "Always the latest Version dynamically"
        Me.AutomaticAssignmentToolStripMenuItem.ToolTipText = "Will assign the PTM that will always use the default version"
        '
        'BottomToolStripPanel
        '
        Me.BottomToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.BottomToolStripPanel.Name = "BottomToolStripPanel"
        Me.BottomToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.BottomToolStripPanel.RowMargin = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.BottomToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'RightToolStripPanel
        '
        Me.RightToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.RightToolStripPanel.Name = "RightToolStripPanel"
        Me.RightToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.RightToolStripPanel.RowMargin = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.RightToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'LeftToolStripPanel
        '
        Me.LeftToolStripPanel.Location = New System.Drawing.Point(0, 0)
        Me.LeftToolStripPanel.Name = "LeftToolStripPanel"
        Me.LeftToolStripPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.LeftToolStripPanel.RowMargin = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.LeftToolStripPanel.Size = New System.Drawing.Size(0, 0)
        '
        'ContentPanel
        '
        Me.ContentPanel.AutoScroll = True
        Me.ContentPanel.Size = New System.Drawing.Size(1506, 1214)
        '
        'HeaderMenuStrip
        '
        Me.HeaderMenuStrip.BackColor = System.Drawing.Color.Beige
        Me.HeaderMenuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.HeaderMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ScriptMenuItem, Me.ViewMenuItem, Me.MonitoringMenuItem, Me.ToolsToolStripMenuItem, Me.SettingsMenuItem, Me.SSAuthenticate, Me.LastModifiedCombobox, Me.MineCombobox, Me.ToolStripTextBox1, Me.CustomerComboBox, Me.ToolStripTextBox2})
        Me.HeaderMenuStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.HeaderMenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.HeaderMenuStrip.Name = "HeaderMenuStrip"
        Me.HeaderMenuStrip.Padding = New System.Windows.Forms.Padding(14, 0, 0, 0)
        Me.HeaderMenuStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.HeaderMenuStrip.Size = New System.Drawing.Size(1905, 49)
        Me.HeaderMenuStrip.TabIndex = 5
        Me.HeaderMenuStrip.Text = "MenuStripMain"
        '
        'ScriptMenuItem
        '
        Me.ScriptMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_NEW, Me.MENU_Project_LOAD, Me.ToolStripSeparatorRecentItems})
        Me.ScriptMenuItem.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScriptMenuItem.Image = CType(resources.GetObject("ScriptMenuItem.Image"), System.Drawing.Image)
        Me.ScriptMenuItem.Name = "ScriptMenuItem"
        Me.ScriptMenuItem.Size = New System.Drawing.Size(89, 49)
        Me.ScriptMenuItem.Text = "New Item"
        Me.ScriptMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ScriptMenuItem.ToolTipText = "You may create, load, save or close DX Projects in this menu"
        '
        'MENU_NEW
        '
        Me.MENU_NEW.Name = "MENU_NEW"
        Me.MENU_NEW.Size = New System.Drawing.Size(425, 26)
        Me.MENU_NEW.Text = "New Script"
        Me.MENU_NEW.ToolTipText = "Create  new DX Project"
        '
        'MENU_Project_LOAD
        '
        Me.MENU_Project_LOAD.Name = "MENU_Project_LOAD"
        Me.MENU_Project_LOAD.Size = New System.Drawing.Size(425, 26)
        Me.MENU_Project_LOAD.Text = "Open locally saved Script Version from this device"
        Me.MENU_Project_LOAD.ToolTipText = "Load an exisiting DX Script (Script, Project, Backup)"
        '
        'ToolStripSeparatorRecentItems
        '
        Me.ToolStripSeparatorRecentItems.Name = "ToolStripSeparatorRecentItems"
        Me.ToolStripSeparatorRecentItems.Size = New System.Drawing.Size(422, 6)
        Me.ToolStripSeparatorRecentItems.Visible = False
        '
        'ViewMenuItem
        '
        Me.ViewMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProcessTypesViewToolStripMenuItem, Me.ToolStripMenuItem_AdminView, Me.ToolStripMenuItem_CustomerView, Me.ToolStripSeparator6, Me.ToolStripMenuItemSchedulingView, Me.ToolStripMenuItem_ProcessView, Me.ToolStripSeparator5, Me.ScriptViewToolStripMenuItem, Me.ToolStripMenuItem_ScriptView})
        Me.ViewMenuItem.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ViewMenuItem.Image = CType(resources.GetObject("ViewMenuItem.Image"), System.Drawing.Image)
        Me.ViewMenuItem.Name = "ViewMenuItem"
        Me.ViewMenuItem.Size = New System.Drawing.Size(56, 49)
        Me.ViewMenuItem.Text = "View"
        Me.ViewMenuItem.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ViewMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ProcessTypesViewToolStripMenuItem
        '
        Me.ProcessTypesViewToolStripMenuItem.Name = "ProcessTypesViewToolStripMenuItem"
        Me.ProcessTypesViewToolStripMenuItem.Size = New System.Drawing.Size(265, 26)
        Me.ProcessTypesViewToolStripMenuItem.Text = "Default Development View"
        '
        'ToolStripMenuItem_AdminView
        '
        Me.ToolStripMenuItem_AdminView.Name = "ToolStripMenuItem_AdminView"
        Me.ToolStripMenuItem_AdminView.Size = New System.Drawing.Size(265, 26)
        Me.ToolStripMenuItem_AdminView.Text = "Admin View"
        '
        'ToolStripMenuItem_CustomerView
        '
        Me.ToolStripMenuItem_CustomerView.Name = "ToolStripMenuItem_CustomerView"
        Me.ToolStripMenuItem_CustomerView.Size = New System.Drawing.Size(265, 26)
        Me.ToolStripMenuItem_CustomerView.Text = "Customer View"
        Me.ToolStripMenuItem_CustomerView.Visible = False
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(262, 6)
        '
        'ToolStripMenuItemSchedulingView
        '
        Me.ToolStripMenuItemSchedulingView.Name = "ToolStripMenuItemSchedulingView"
        Me.ToolStripMenuItemSchedulingView.Size = New System.Drawing.Size(265, 26)
        Me.ToolStripMenuItemSchedulingView.Text = "Scheduling View"
        '
        'ToolStripMenuItem_ProcessView
        '
        Me.ToolStripMenuItem_ProcessView.Name = "ToolStripMenuItem_ProcessView"
        Me.ToolStripMenuItem_ProcessView.Size = New System.Drawing.Size(265, 26)
        Me.ToolStripMenuItem_ProcessView.Text = "Process View"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(262, 6)
        '
        'ScriptViewToolStripMenuItem
        '
        Me.ScriptViewToolStripMenuItem.Name = "ScriptViewToolStripMenuItem"
        Me.ScriptViewToolStripMenuItem.Size = New System.Drawing.Size(265, 26)
        Me.ScriptViewToolStripMenuItem.Text = "Script View"
        '
        'ToolStripMenuItem_ScriptView
        '
        Me.ToolStripMenuItem_ScriptView.Name = "ToolStripMenuItem_ScriptView"
        Me.ToolStripMenuItem_ScriptView.Size = New System.Drawing.Size(265, 26)
        Me.ToolStripMenuItem_ScriptView.Text = "Search Scripts by Name..."
        '
        'MonitoringMenuItem
        '
        Me.MonitoringMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_EXECUTION_REPORTS_LOG, Me.OpenMainLogFolderToolStripMenuItem, Me.ToolStripSeparator3, Me.ToolStripMenuItemDashBoards})
        Me.MonitoringMenuItem.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MonitoringMenuItem.Image = CType(resources.GetObject("MonitoringMenuItem.Image"), System.Drawing.Image)
        Me.MonitoringMenuItem.Name = "MonitoringMenuItem"
        Me.MonitoringMenuItem.Size = New System.Drawing.Size(100, 49)
        Me.MonitoringMenuItem.Text = "Monitoring"
        Me.MonitoringMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'MENU_EXECUTION_REPORTS_LOG
        '
        Me.MENU_EXECUTION_REPORTS_LOG.Name = "MENU_EXECUTION_REPORTS_LOG"
        Me.MENU_EXECUTION_REPORTS_LOG.Size = New System.Drawing.Size(290, 26)
        Me.MENU_EXECUTION_REPORTS_LOG.Text = "Display Log"
        Me.MENU_EXECUTION_REPORTS_LOG.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'OpenMainLogFolderToolStripMenuItem
        '
        Me.OpenMainLogFolderToolStripMenuItem.Name = "OpenMainLogFolderToolStripMenuItem"
        Me.OpenMainLogFolderToolStripMenuItem.Size = New System.Drawing.Size(290, 26)
        Me.OpenMainLogFolderToolStripMenuItem.Text = "Open Log Folder"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(287, 6)
        '
        'ToolStripMenuItemDashBoards
        '
        Me.ToolStripMenuItemDashBoards.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CloudMonitoringToolStripMenuItem, Me.LocalMonitoringToolStripMenuItem, Me.AdvancedTechnicalDashboardToolStripMenuItem})
        Me.ToolStripMenuItemDashBoards.Name = "ToolStripMenuItemDashBoards"
        Me.ToolStripMenuItemDashBoards.Size = New System.Drawing.Size(290, 26)
        Me.ToolStripMenuItemDashBoards.Text = "Cloud Monitoring Dashboards"
        '
        'CloudMonitoringToolStripMenuItem
        '
        Me.CloudMonitoringToolStripMenuItem.Name = "CloudMonitoringToolStripMenuItem"
        Me.CloudMonitoringToolStripMenuItem.Size = New System.Drawing.Size(307, 26)
        Me.CloudMonitoringToolStripMenuItem.Text = "Cloud Execution Dashboard"
        '
        'LocalMonitoringToolStripMenuItem
        '
        Me.LocalMonitoringToolStripMenuItem.Name = "LocalMonitoringToolStripMenuItem"
        Me.LocalMonitoringToolStripMenuItem.Size = New System.Drawing.Size(307, 26)
        Me.LocalMonitoringToolStripMenuItem.Text = "Non-Cloud Execution Dashboard"
        '
        'AdvancedTechnicalDashboardToolStripMenuItem
        '
        Me.AdvancedTechnicalDashboardToolStripMenuItem.Name = "AdvancedTechnicalDashboardToolStripMenuItem"
        Me.AdvancedTechnicalDashboardToolStripMenuItem.Size = New System.Drawing.Size(307, 26)
        Me.AdvancedTechnicalDashboardToolStripMenuItem.Text = "Advanced Technical Dashboard"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SQLServerMaintenanceToolStripMenuItem, Me.AIToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolsToolStripMenuItem.Image = CType(resources.GetObject("ToolsToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(57, 49)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        Me.ToolsToolStripMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'SQLServerMaintenanceToolStripMenuItem
        '
        Me.SQLServerMaintenanceToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemCheckInstance, Me.ToolStripSeparator1, Me.ToolStripMenuItemCleanInstance, Me.ToolStripSeparator2, Me.ToolStripMenuItemDeleteSQLServerInstance, Me.ToolStripMenuItemCreateInstance})
        Me.SQLServerMaintenanceToolStripMenuItem.Name = "SQLServerMaintenanceToolStripMenuItem"
        Me.SQLServerMaintenanceToolStripMenuItem.Size = New System.Drawing.Size(355, 26)
        Me.SQLServerMaintenanceToolStripMenuItem.Text = "Internal Database Instance Maintenance"
        '
        'ToolStripMenuItemCheckInstance
        '
        Me.ToolStripMenuItemCheckInstance.Name = "ToolStripMenuItemCheckInstance"
        Me.ToolStripMenuItemCheckInstance.Size = New System.Drawing.Size(161, 26)
        Me.ToolStripMenuItemCheckInstance.Text = "Check"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(158, 6)
        '
        'ToolStripMenuItemCleanInstance
        '
        Me.ToolStripMenuItemCleanInstance.Name = "ToolStripMenuItemCleanInstance"
        Me.ToolStripMenuItemCleanInstance.Size = New System.Drawing.Size(161, 26)
        Me.ToolStripMenuItemCleanInstance.Text = "Clean"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(158, 6)
        '
        'ToolStripMenuItemDeleteSQLServerInstance
        '
        Me.ToolStripMenuItemDeleteSQLServerInstance.Name = "ToolStripMenuItemDeleteSQLServerInstance"
        Me.ToolStripMenuItemDeleteSQLServerInstance.Size = New System.Drawing.Size(161, 26)
        Me.ToolStripMenuItemDeleteSQLServerInstance.Text = "Remove"
        '
        'ToolStripMenuItemCreateInstance
        '
        Me.ToolStripMenuItemCreateInstance.Name = "ToolStripMenuItemCreateInstance"
        Me.ToolStripMenuItemCreateInstance.Size = New System.Drawing.Size(161, 26)
        Me.ToolStripMenuItemCreateInstance.Text = "Create New"
        '
        'AIToolStripMenuItem
        '
        Me.AIToolStripMenuItem.Name = "AIToolStripMenuItem"
        Me.AIToolStripMenuItem.Size = New System.Drawing.Size(355, 26)
        Me.AIToolStripMenuItem.Text = "Chat with Ahri"
        '
        'SettingsMenuItem
        '
        Me.SettingsMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MENU_DXApplication_Settings, Me.ToolStripMenuItemApplicationSettings, Me.BrowserLogoffToolStripMenuItem})
        Me.SettingsMenuItem.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsMenuItem.Image = CType(resources.GetObject("SettingsMenuItem.Image"), System.Drawing.Image)
        Me.SettingsMenuItem.Name = "SettingsMenuItem"
        Me.SettingsMenuItem.Size = New System.Drawing.Size(78, 49)
        Me.SettingsMenuItem.Text = "Settings"
        Me.SettingsMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.SettingsMenuItem.ToolTipText = "DX Application tools and reports"
        '
        'MENU_DXApplication_Settings
        '
        Me.MENU_DXApplication_Settings.Name = "MENU_DXApplication_Settings"
        Me.MENU_DXApplication_Settings.Size = New System.Drawing.Size(239, 26)
        Me.MENU_DXApplication_Settings.Text = "Application Settings"
        Me.MENU_DXApplication_Settings.ToolTipText = "DX Application Settings"
        '
        'ToolStripMenuItemApplicationSettings
        '
        Me.ToolStripMenuItemApplicationSettings.Name = "ToolStripMenuItemApplicationSettings"
        Me.ToolStripMenuItemApplicationSettings.Size = New System.Drawing.Size(236, 6)
        '
        'BrowserLogoffToolStripMenuItem
        '
        Me.BrowserLogoffToolStripMenuItem.Name = "BrowserLogoffToolStripMenuItem"
        Me.BrowserLogoffToolStripMenuItem.Size = New System.Drawing.Size(239, 26)
        Me.BrowserLogoffToolStripMenuItem.Text = "Password Maintenance"
        '
        'SSAuthenticate
        '
        Me.SSAuthenticate.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.SSAuthenticate.Image = CType(resources.GetObject("SSAuthenticate.Image"), System.Drawing.Image)
        Me.SSAuthenticate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SSAuthenticate.Name = "SSAuthenticate"
        Me.SSAuthenticate.Size = New System.Drawing.Size(47, 46)
        Me.SSAuthenticate.Text = "Sign In"
        Me.SSAuthenticate.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'LastModifiedCombobox
        '
        Me.LastModifiedCombobox.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.LastModifiedCombobox.Name = "LastModifiedCombobox"
        Me.LastModifiedCombobox.Size = New System.Drawing.Size(221, 49)
        '
        'MineCombobox
        '
        Me.MineCombobox.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.MineCombobox.Name = "MineCombobox"
        Me.MineCombobox.Size = New System.Drawing.Size(221, 49)
        Me.MineCombobox.Text = "OwnerShip Filter"
        '
        'ToolStripTextBox1
        '
        Me.ToolStripTextBox1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripTextBox1.BackColor = System.Drawing.Color.Beige
        Me.ToolStripTextBox1.Name = "ToolStripTextBox1"
        Me.ToolStripTextBox1.Size = New System.Drawing.Size(100, 49)
        Me.ToolStripTextBox1.Text = "View Filters:"
        Me.ToolStripTextBox1.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CustomerComboBox
        '
        Me.CustomerComboBox.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.CustomerComboBox.Margin = New System.Windows.Forms.Padding(1, 0, 50, 0)
        Me.CustomerComboBox.Name = "CustomerComboBox"
        Me.CustomerComboBox.Size = New System.Drawing.Size(221, 49)
        Me.CustomerComboBox.Text = "Customer Filter"
        Me.CustomerComboBox.ToolTipText = "Customer Selection"
        '
        'ToolStripTextBox2
        '
        Me.ToolStripTextBox2.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripTextBox2.BackColor = System.Drawing.Color.Beige
        Me.ToolStripTextBox2.Name = "ToolStripTextBox2"
        Me.ToolStripTextBox2.Size = New System.Drawing.Size(100, 49)
        Me.ToolStripTextBox2.Text = "Customer:"
        Me.ToolStripTextBox2.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'StatusStrip_torvavio
        '
        Me.StatusStrip_torvavio.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip_torvavio.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel})
        Me.StatusStrip_torvavio.Location = New System.Drawing.Point(0, 854)
        Me.StatusStrip_torvavio.Name = "StatusStrip_torvavio"
        Me.StatusStrip_torvavio.Padding = New System.Windows.Forms.Padding(0, 0, 14, 0)
        Me.StatusStrip_torvavio.Size = New System.Drawing.Size(1905, 22)
        Me.StatusStrip_torvavio.TabIndex = 6
        Me.StatusStrip_torvavio.Text = "StatusStrip1"
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(0, 0)
        '
        'TreeViewCustomer
        '
        Me.TreeViewCustomer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeViewCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeViewCustomer.Location = New System.Drawing.Point(0, 49)
        Me.TreeViewCustomer.Name = "TreeViewCustomer"
        Me.TreeViewCustomer.Size = New System.Drawing.Size(1905, 805)
        Me.TreeViewCustomer.TabIndex = 7
        '
        'VMainCloudWorker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(1905, 876)
        Me.Controls.Add(Me.TreeViewCustomer)
        Me.Controls.Add(Me.HeaderMenuStrip)
        Me.Controls.Add(Me.StatusStrip_torvavio)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.HeaderMenuStrip
        Me.Margin = New System.Windows.Forms.Padding(0, 6, 0, 6)
        Me.Name = "VMainCloudWorker"
        Me.Text = "Customer_Maintenance"
        Me.ContextMenuStripCustomer.ResumeLayout(False)
        Me.HeaderMenuStrip.ResumeLayout(False)
        Me.HeaderMenuStrip.PerformLayout()
        Me.StatusStrip_torvavio.ResumeLayout(False)
        Me.StatusStrip_torvavio.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
