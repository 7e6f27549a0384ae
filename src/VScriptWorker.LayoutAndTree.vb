' Drives the script editor form: it widens the layout to show the second panel, rebuilds the
' project tree from the loaded script, saves the script and sets the context menu to fit the
' selected item. These handlers share the form-wide MyScript, SelectedItem and SelectedNode, and
' most of them return at once while MyScript is Nothing. DisplayProjectTree fills the tree through
' DisplayTreeChildren, and DisplayHideMenuOptions must run after each selection change so that
' menu visibility tracks the chosen item's type.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json

Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form

    Friend ConfigForms As New Dictionary(Of String, Form)
    Private SObject As Object = New Object
    Private SLObject As Object = New Object
    Private _isClosingHandled As Boolean = False
    ''' <summary>
    ''' Set to the moment the form instance is created.
    ''' </summary>
    Public PreviousTitle As Date = Now


    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()


        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Opens Panel2 only once. If the panel is already visible, the sizes stay as they are, but
    ''' both save menu items are still shown.
    ''' </summary>
    Private Sub AppModeLayout()
        If SplitContainer1.Panel2.Visible = False Then

            SplitContainer1.Panel2.Visible = True
            ' The distance is taken from the container width before the form grows. For example, a
            ' 580-pixel container puts the splitter at 348, so the left panel keeps about 60
            ' percent of the old width.
            SplitContainer1.SplitterDistance = Me.SplitContainer1.Width * 0.6
            SplitContainer1.SplitterWidth = 15
            ' Widening by 1/0.6 turns a 600-pixel form into 1000 pixels, which makes room for the
            ' new panel beside the existing view.
            Me.Width = Me.Width * 1 / 0.6
        End If
        Me.SaveLocallyAsToolStripMenuItem.Visible = True
        Me.MainFolderSaveToolStripMenuItem.Visible = True
    End Sub

    Private Sub DisplayProjectTree()
        Dim RootNode As TreeNode = Nothing
        Dim InsertedNode As TreeNode = Nothing

        ' BeginUpdate holds back repainting while the tree is cleared and refilled, and EndUpdate
        ' repaints it once.
        DXProjectTreeView.BeginUpdate()
        DXProjectTreeView.Nodes.Clear()

        ShowDirectorySmart()

        ' The root node is built from MyScript, with SelectedNode passed as the parent argument,
        ' and the whole script hierarchy hangs from it.
        RootNode = Add_new_item_to_TREE(SelectedNode, MyScript, False)

        DisplayTreeChildren(RootNode, MyScript)

        DXProjectTreeView.EndUpdate()

        ' The root is selected and expanded only if a root node was actually created.
        If Not RootNode Is Nothing Then
            DXProjectTreeView.SelectedNode = RootNode
            DXProjectTreeView.SelectedNode.Expand()
        End If

    End Sub

    ''' <summary>
    ''' Walks the children depth-first in their list order, adding each node before its own
    ''' children. A Nothing group adds nothing.
    ''' </summary>
    Private Sub DisplayTreeChildren(ByVal ParentNode As TreeNode, ByVal p_group As _BL_Group_BaseClass)
        Dim StepNode As TreeNode

        If p_group Is Nothing Then
            Exit Sub
        End If

        For Each item As _BL_GENERICITem_BaseClass In p_group.Children

            StepNode = Add_new_item_to_TREE(ParentNode, item, False)

            ' Only group items recurse, so leaf items end up as childless nodes.
            If TypeOf item Is _BL_Group_BaseClass Then
                DisplayTreeChildren(StepNode, item)
            End If
        Next

    End Sub

    Private Sub RENAMESteps_Click(sender As Object, e As EventArgs) Handles MENU_Rename.Click
        EditLabel(Me.SelectedNode)
    End Sub

    Private Sub MENU_Script_Save_As_Click(sender As Object, e As EventArgs) Handles SaveLocallyAsToolStripMenuItem.Click
        'this saves the file under a new name
        If MyScript Is Nothing Then Exit Sub
        ' A template save that asks for a new file path, unlike the quick backup below, which
        ' keeps the current path.
        Me.SaveAs(CScriptWorker.DXFileTypeOption.Template, True)

        ShowTitleInformation()
    End Sub

    Private Sub MENU_Script_Save_Quick_Click(sender As Object, e As EventArgs) Handles ToolStripButtonBackUpLocallyQuick.Click
        If MyScript Is Nothing Then Exit Sub
        Me.SaveAs(CScriptWorker.DXFileTypeOption.Backup, False)
        ShowTitleInformation()
    End Sub

    Private Sub SaveAs(ByVal FileType As CScriptWorker.DXFileTypeOption, ByVal AskForNewFilePath As Boolean)
        Dim Saved As Boolean
        If MyScript Is Nothing Then Exit Sub
        Try
            ' Validating the open config form first pushes any pending field edits into the script
            ' before it is written. Any exception is swallowed so that the save still goes ahead.
            If Not ConfigForm Is Nothing Then
                ConfigForm.ValidateChildren()
            End If
        Catch ex As Exception

        End Try


        Saved = ScriptWorker.SaveScriptLocally(MyScript, FileType, AskForNewFilePath)

        ' The title is refreshed here only when the save succeeded, but both menu handlers refresh
        ' it again anyway.
        If Saved = True Then
            ShowTitleInformation()
        End If

    End Sub

    Private Sub HeaderMenuStrip_Click(sender As Object, e As EventArgs) Handles ToolStrip_ParametersQuick.Click
        If MyScript Is Nothing Then Exit Sub
        DisplayHideMenuOptions()
    End Sub

    Public Sub DisplayHideMenuOptions()
        If MyScript Is Nothing Then Exit Sub
        ' The status analysis runs before the title refresh, so the title shows the current
        ' status.
        ScriptWorker.DXStatus.Analyze()
        ShowTitleInformation()
        MENU_ADDNEW.Visible = (SelectedItem IsNot Nothing)

        MENU_AddNewManualStep.Enabled = SelectedItem IsNot Nothing
        MENU_AddNewSendSFTPStep.Enabled = SelectedItem IsNot Nothing
        MENU_AddNewSendGraphStep.Enabled = SelectedItem IsNot Nothing
        MENU_AddNewGroup.Enabled = SelectedItem IsNot Nothing
        MENU_AddNewMigration.Enabled = SelectedItem IsNot Nothing

        MENU_Rename.Enabled = SelectedItem IsNot Nothing
        MENU_CLONE.Enabled = (SelectedItem IsNot Nothing)

        ' A group with a LoopTable swaps the plain Run entry for the loop-execution entry, so only
        ' one of the two is visible at a time.
        If TypeOf (SelectedItem) Is BL_Group AndAlso DirectCast(SelectedItem, BL_Group).LoopTable IsNot Nothing Then
            MENU_Run.Visible = False
            MENU_ExecuteGroupwithLoop.Visible = True
        Else
            MENU_Run.Visible = True
            MENU_ExecuteGroupwithLoop.Visible = False
        End If
        MENU_Run.Enabled = (SelectedItem IsNot Nothing)

        ItemStatusToolStripMenuItem.Enabled = (SelectedItem IsNot Nothing)
        ResetToolStripMenuItem.Enabled = (SelectedItem IsNot Nothing)
        MENU_CLONE.Visible = (SelectedItem IsNot Nothing)
        MENU_Rename.Visible = (SelectedItem IsNot Nothing)
        MENU_MAINSEPARATOR1.Visible = (SelectedItem IsNot Nothing)
        MENU_MAINSEPARATOR2.Visible = (SelectedItem IsNot Nothing)
        MainFolderDatabaseToolStripMenuItem.Visible = (SelectedItem IsNot Nothing)

        If SelectedItem IsNot Nothing AndAlso SelectedItem.Documentation IsNot Nothing Then
            ToolStripMenuItem_Documentation.Image = My.Resources.SDResources.StatusInformation_cyan_32x
        Else
            ToolStripMenuItem_Documentation.Image = Nothing
        End If

        MENU_Delete.Enabled = True
        ' A project item hides Delete and Clone, so the root cannot be removed or duplicated. It
        ' still offers clipboard insertion whenever the clipboard holds an object.
        If TypeOf (SelectedItem) Is BL_Project Then
            'disable delete command

            MENU_Delete.Visible = False
            MENU_CLONE.Visible = False
            InsertFromClipBoardToolStripMenuItem.Visible = (getClipBoardDXObject() IsNot Nothing)
            CopyToClipBoardToolStripMenuItem.Visible = False
            CompareWithThisObjectToolStripMenuItem.Visible = False
            ToolStripMenuItem1.Visible = True
            DisplayObjectInClipBardToolStripMenuItem.Visible = getClipBoardDXObject() IsNot Nothing
        ElseIf SelectedItem IsNot Nothing Then
            'enable delete command
            MENU_Delete.Visible = True
            MENU_Delete.Text = "Delete"
            MENU_CLONE.Visible = True
            InsertFromClipBoardToolStripMenuItem.Visible = (getClipBoardDXObject() IsNot Nothing)
            CopyToClipBoardToolStripMenuItem.Visible = True
            CompareWithThisObjectToolStripMenuItem.Visible = False
            ToolStripMenuItem1.Visible = True
            ' Reuses the clipboard result from the line above instead of reading the clipboard a
            ' second time. Available holds the value set there; Visible reads False while the menu
            ' is closed.
            DisplayObjectInClipBardToolStripMenuItem.Visible = InsertFromClipBoardToolStripMenuItem.Available
        ElseIf SelectedItem Is Nothing Then

            ToolStripMenuItem1.Visible = False
            CopyToClipBoardToolStripMenuItem.Visible = False
            MENU_Delete.Visible = (False)

        End If

        ' The source, target and convert entries appear only for migration steps.
        If TypeOf (SelectedItem) Is BLS_Migration Then
            MENU_VIEWSOURCE.Visible = True
            MENU_VIEWTARGET.Visible = True
            MENU_ConvertTo.Visible = True
            ToolStripSeparator1.Visible = True
        Else
            MENU_VIEWSOURCE.Visible = False
            MENU_VIEWTARGET.Visible = False
            MENU_ConvertTo.Visible = False
            ToolStripSeparator1.Visible = False
        End If

    End Sub

    Private Sub HRDXX_TREE_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles DXProjectTreeView.ItemDrag
        If MyScript Is Nothing Then Exit Sub
        ' Starts a move drag that carries the dragged tree node itself as its data.
        DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub


    ''' <summary>
    ''' Accepts a move for any dragged data, with no check of its type.
    ''' </summary>
    Private Sub HRDXX_TREE_DragEnter(sender As Object, e As DragEventArgs) Handles DXProjectTreeView.DragEnter
        If MyScript Is Nothing Then Exit Sub
        ' Default.  Allow them to drag over anything.
        e.Effect = DragDropEffects.Move
    End Sub


End Class
