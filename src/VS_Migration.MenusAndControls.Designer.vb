Partial Class VS_Migration
    Inherits System.Windows.Forms.Form
    Implements _VS_ConfigForm_Interface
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
    Friend WithEvents MENU_TargetTable As ContextMenuStrip
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents MENU_TARGET_ADOPTSOURCEFIELDS As ToolStripMenuItem
    Friend WithEvents MENU_Target_EDIT As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents MENU_TARGET_VIEW As ToolStripMenuItem
    Friend WithEvents MENU_TARGET_EXPORT As ToolStripMenuItem
    Friend WithEvents MENU_Translations As ContextMenuStrip
    Friend WithEvents MENU_TRANSLATIONS_EDIT As ToolStripMenuItem
    Friend WithEvents DXImageList As ImageList
    Friend WithEvents ListViewSourceTables As ListView
    Friend WithEvents ButtonTargetTable As Button
    Friend WithEvents ButtonTranslate As Button
    Friend WithEvents LabelSourceView As Label
    Friend WithEvents SourceViewStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TargetTableStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_TRANSLATIONExecute As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents MENU_Translations_ItemStatus As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents StatusLockButton As ToolStripSplitButton
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButtonProject As ToolStripLabel
    Friend WithEvents JoinSourcetablesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LeftJoinToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InnerJoinToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CompareToolStripMenuItem As ToolStripMenuItem
End Class
