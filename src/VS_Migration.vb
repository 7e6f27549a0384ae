' Declares part of the VS_Migration form: how it disposes its component container, the label, text
' box and menu item fields it holds, and a few private fields for per-form state.
Imports System.Drawing.Drawing2D
Imports BririNia.UC_TargetTable
Imports BririNia.UC_Translation
Imports BririNia.UC_SourceTable
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.CloseButton

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class VS_Migration
    Inherits System.Windows.Forms.Form
    Implements _VS_ConfigForm_Interface

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally ensures the base Form disposal still runs even if disposing the container
        ' throws, so the form's own resources are released in every case.
        Try
            ' When disposing is False the call comes from finalization, where other managed
            ' objects must not be touched, so the container is disposed only on an explicit
            ' Dispose; a container that is Nothing is skipped.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets any Handles clause bound to these fields attach its handler automatically
    ''' whenever a control is assigned to the field, and detach it from the previous one.
    ''' </summary>
    Friend WithEvents AppendToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents TextBoxTargetTable As TextBox
    Friend WithEvents MENU_TARGET_RENAME As ToolStripMenuItem
    Friend WithEvents MENU_CLONE As ToolStripMenuItem
    Friend WithEvents MENU_SourceView_ADDEXISTINGSOURCE As ToolStripMenuItem
    Friend WithEvents MENU_SourceView_ADDEXISTINGTARGET As ToolStripMenuItem
    Friend WithEvents OuterJoinToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MENU_TARGETTABLE_APPEND As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator
    Friend WithEvents MENU_TRANLSATIONS_PROPOSE As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As ToolStripSeparator
    Friend WithEvents DisplayCurrentJoinsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As ToolStripSeparator
    Friend WithEvents ResetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllObjectsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OnlyStatusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OnlyMessagesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents MENU_SOURCETABLERESETALL As ToolStripMenuItem
    Friend WithEvents MENU_SOURCETABLERESETSTATUS As ToolStripMenuItem
    Friend WithEvents LabelAppending As Label
    Friend WithEvents CrossJoinToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator12 As ToolStripSeparator
    Friend WithEvents Label_translationsummary As Label
    Friend WithEvents Label_TargetKeys As Label
    Friend WithEvents CreateTableWithNoDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label

    Private MyBL As BLS_Migration

    ''' <summary>
    ''' SelectedSourceTable and HeldDownItem are references that start as Nothing, so any code
    ''' reading them must allow for that before the first assignment.
    ''' </summary>
    Private SelectedSourceTable As _BLT_Table_BaseClass

    ''' <summary>
    ''' At class level, Dim declares a Private field; Point is a structure, so this starts as (0,0)
    ''' rather than Nothing.
    ''' </summary>
    Dim HeldDownPoint As Point
    Private HeldDownItem As ListViewItem
    Private ItemReordered As Boolean


    Private _locked As Boolean

End Class
