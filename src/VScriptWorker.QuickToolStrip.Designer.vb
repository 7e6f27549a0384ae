Partial Class VScriptWorker
    Inherits System.Windows.Forms.Form

    Friend WithEvents MENU_AddNewSendGraphStep As ToolStripMenuItem
    Friend WithEvents ToolStripContainer1 As ToolStripContainer
    Friend WithEvents ToolStrip_ParametersQuick As ToolStrip
    Friend WithEvents ToolStripDropDownButtonScript As ToolStripDropDownButton
    Friend WithEvents MainFolderSaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MainFolderRestoreToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MainFolderCompareToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InformationToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonObjects As ToolStripDropDownButton
    Friend WithEvents ConnectionsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents SourceTablesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents TargetTablesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents StepsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonParameters As ToolStripDropDownButton
    Friend WithEvents DesignParametersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EnterParametersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DisplayParametersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ResetParametersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonProcess As ToolStripDropDownButton
    Friend WithEvents NewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RunToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StopToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReportsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MainFolderDatabaseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonMonitoring As ToolStripDropDownButton
    Friend WithEvents MainFolderMessagesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UserMessagesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ErrorsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenCurrentLogFolderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MainFolderCloudWatchDashboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CloudToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LocalToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AdvancedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SavetoCloudToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveLocallyAsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CreateNewMainScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FromCloudBackupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FromLocalScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ShowChangesSinceLastSaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CompareToLocalScriptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CheckToolStripMenuItem As ToolStripMenuItem
End Class
