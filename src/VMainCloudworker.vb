' Declares the WithEvents menu items and text boxes of a Windows Forms window, along with per-form
' state: a shared form reference, font variants, a counter, and a tree node paired with an object.
Imports System.ComponentModel
Imports Microsoft.Data.Edm.Library

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToolStripTextBox1 As ToolStripTextBox
    Friend WithEvents EditParameterValueToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ScriptViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripTextBox2 As ToolStripTextBox
    Friend WithEvents ToolStripMenuItemDownloadFile As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemUploadFile As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemDeleteFile As ToolStripMenuItem

    ''' <summary>
    ''' Being Shared, this one reference is common to every instance of the form, not held per
    ''' window.
    ''' </summary>
    Private Shared MyForm As VMainCloudWorker

    Private ItalicFont As Font       ' for Readonly Fields and Lists
    Private NormalFont As Font
    Private BoldFont As Font
    Private smallFOnt As Font
    Private DeletedFont As Font
    Private BusyProcesses As Integer

    ' Shadow  Treeview Construal
    Private SelectedFirstNode As TreeNode
    ''' <summary>
    ''' Typed as Object, so it can hold any value, and code reading it must cast it before using
    ''' type-specific members.
    ''' </summary>
    Private SelectedFirstObj As Object


End Class
