Partial Class VScriptWorker
    Inherits System.Windows.Forms.Form

    Friend WithEvents ContextMenuStripCentralTree As ContextMenuStrip
    Friend WithEvents MENU_MAINSEPARATOR1 As ToolStripSeparator
    Friend WithEvents MENU_Rename As ToolStripMenuItem
    Friend WithEvents MENU_Run As ToolStripMenuItem
    Friend WithEvents MENU_MAINSEPARATOR2 As ToolStripSeparator
    Friend WithEvents CentralImageList As ImageList
    Friend WithEvents DXProjectTreeView As TreeView
    Friend WithEvents MENU_ADDNEW As ToolStripMenuItem
    Friend WithEvents MENU_AddNewGroup As ToolStripMenuItem
    Friend WithEvents MENU_AddNewMigration As ToolStripMenuItem
    Friend WithEvents MENU_ADDNEWSEPARATOR As ToolStripSeparator
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents TaskRefreshTimer As System.Windows.Forms.Timer
    Friend WithEvents ItemStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_AddNewManualStep As ToolStripMenuItem
    Friend WithEvents CentralStatus As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents MENU_CLONE As ToolStripMenuItem
    Friend WithEvents MENU_Delete As ToolStripMenuItem
    Friend WithEvents ResetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllObjectsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OnlyStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_ADDNEW_IMPORT As ToolStripMenuItem
    Friend WithEvents MENU_AddMigrationIntoExisting As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents MENU_VIEWSOURCE As ToolStripMenuItem
    Friend WithEvents MENU_VIEWTARGET As ToolStripMenuItem
    Friend WithEvents MENU_ConvertTo As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator14 As ToolStripSeparator
    Friend WithEvents CompareDXObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_AddNewSendSFTPStep As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_Documentation As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_COnvertFile As ToolStripMenuItem
    Friend WithEvents MENU_ExecuteGroupwithLoop As ToolStripMenuItem
    Friend WithEvents AllRecordsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Menu_RangeOnly As ToolStripMenuItem
    Friend WithEvents AddFromClipboardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToClipBoardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InsertFromClipBoardToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CompareWithThisObjectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents DisplayObjectInClipBardToolStripMenuItem As ToolStripMenuItem
End Class
