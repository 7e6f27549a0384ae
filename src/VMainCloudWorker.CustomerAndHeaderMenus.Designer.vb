Imports System.Windows.Forms

Partial Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    Friend WithEvents ContextMenuStripCustomer As ContextMenuStrip
    Friend WithEvents AddNewObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EditObjectStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorDelete As ToolStripSeparator
    Friend WithEvents SaveObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator_ComparedToCopiedITem As ToolStripSeparator
    Friend WithEvents BottomToolStripPanel As ToolStripPanel
    Friend WithEvents RightToolStripPanel As ToolStripPanel
    Friend WithEvents LeftToolStripPanel As ToolStripPanel
    Friend WithEvents ContentPanel As ToolStripContentPanel
    Friend WithEvents ToolStripSeparatorSave As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemCopy As ToolStripMenuItem
    Friend WithEvents AsObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AsKeyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemPaste As ToolStripMenuItem
    Friend WithEvents ToolStripMenuDisplay As ToolStripMenuItem
    Friend WithEvents ExecuteToolstripMenuitem As ToolStripMenuItem
    Friend WithEvents ExecuteOnline As ToolStripMenuItem
    Friend WithEvents CancelACloudProcessToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorCancelCloudProcess As ToolStripSeparator
    Friend WithEvents AssignScheduleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CheckScheduleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorCheckSchedule As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemCreateSchedule As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorCreateSchedule As ToolStripSeparator
    Friend WithEvents DisableScheduleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EnableScheduleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorEnableSchedule As ToolStripSeparator
    Friend WithEvents DeleteSchedulerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SpecialEditMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator_MaintainScript As ToolStripSeparator
    Friend WithEvents HeaderMenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents ScriptMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorRecentItems As ToolStripSeparator
    Friend WithEvents MENU_NEW As ToolStripMenuItem
    Friend WithEvents MENU_Project_LOAD As ToolStripMenuItem
    Friend WithEvents MonitoringMenuItem As ToolStripMenuItem
    Friend WithEvents ViewMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_AdminView As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_CustomerView As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_ProcessView As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_ScriptView As ToolStripMenuItem
    Friend WithEvents SettingsMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_DXApplication_Settings As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemApplicationSettings As ToolStripSeparator
    Friend WithEvents BrowserLogoffToolStripMenuItem As ToolStripMenuItem
End Class
