' Declares part of a Windows Forms window: its toolbar buttons, menu items, separators and a
' context menu, plus a few private fields that hold the window's working state. Each control field
' is declared WithEvents, so other parts of this partial class can attach handlers with Handles
' clauses. Option Explicit On makes the compiler reject any variable that is not declared.
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These fields are Friend, so other code in the same assembly can reach them. Assigning a new
    ''' control to one of them moves every Handles-bound handler from the old control to the new
    ''' one.
    ''' </summary>
    Friend WithEvents ExportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReAttachToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripDropDownButtonSettings As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ApplicationSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasswordMaintenanceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator18 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripLabelDrectory As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripButtonBackUpLocallyQuick As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonSaveToCloudQuick As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonSignIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton_changedirectory As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem_EnterParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItemResetFromExecutionObject As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator15 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToAssignedVersionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator20 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripButtonAI As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' This field is Public, so any caller can replace the form it refers to. It stays Nothing
    ''' until something assigns it.
    ''' </summary>
    Public ConfigForm As Form

    ''' <summary>
    ''' This flag starts as False because a Boolean field gets its default value.
    ''' </summary>
    Private AutoExecute As Boolean

    ''' <summary>
    ''' This field can hold an instance of any class derived from this base type. Like the node
    ''' fields below, it is Nothing until assigned, so readers must handle that case.
    ''' </summary>
    Private SelectedItem As _BLS_StepType_BaseClass
    Private SelectedNode As TreeNode

    ''' <summary>
    ''' This value is a compile-time constant, so callers get it inlined and it cannot change at run
    ''' time.
    ''' </summary>
    Private Const MainTitle As String = "SmartData"

    ''' <summary>
    ''' This node is kept apart from SelectedNode, so the two can refer to different tree nodes.
    ''' </summary>
    Private SelectedFirstNode As TreeNode

End Class
