Partial Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProcessTypesViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemSchedulingView As ToolStripMenuItem
    Friend WithEvents CloneThisObjectAndItsScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AssignToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AssignMainScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorAssignMainScript As ToolStripSeparator
    Friend WithEvents SpecificAssignmentToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorFreezeSpecificScriptVersion As ToolStripSeparator
    Friend WithEvents CurrentLatestAssignmentToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AutomaticAssignmentToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CompareGroupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CompareToAnotherObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReloadObjectFromTheCloudToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowDifferencesBetweenLocalAndCloudToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SSAuthenticate As ToolStripButton
    Friend WithEvents StatusStrip_torvavio As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents ToolStripMenuItemDashBoards As ToolStripMenuItem
    Friend WithEvents CloudMonitoringToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LocalMonitoringToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AdvancedTechnicalDashboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CustomerComboBox As ToolStripComboBox
    Friend WithEvents MineCombobox As ToolStripComboBox
    Friend WithEvents LastModifiedCombobox As ToolStripComboBox
    Friend WithEvents TreeViewCustomer As TreeView
    Friend WithEvents FileAsShortCutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_EXECUTION_REPORTS_LOG As ToolStripMenuItem
    Friend WithEvents OpenMainLogFolderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents ToolsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SQLServerMaintenanceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemCheckInstance As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemCleanInstance As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemDeleteSQLServerInstance As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemCreateInstance As ToolStripMenuItem
    Friend WithEvents AIToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DisplayVersionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
End Class
