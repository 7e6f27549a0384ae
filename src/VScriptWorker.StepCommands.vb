' Handles the script editor's tree commands: adding an import step, running, deleting and cloning
' items, and showing item status. Each editing handler changes the script or tree, calls
' After_UserAdded_Control to reveal the selected node and refresh selection, then sets
' MyScript.ConfigLastChanged to the current UTC time. Running a step goes through
' CentralObjectDispatch and reports any failure as a status message instead of throwing.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Net.Mail
Imports System.Reflection.Emit
Imports System.Text.Json.Serialization
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Microsoft.Graph.Models


Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form


#Region "Command Strip and Menu"

    Private Async Sub MENU_ADDNEW_IMPORT_Click(sender As Object, e As EventArgs) Handles MENU_ADDNEW_IMPORT.Click
        Dim newStep As New BLS_Import
        ' The new step is registered in the script before its tree node is created and selected.
        MyScript.AddToRegistry(newStep, BL_Project.EnumScenario.NewObject)
        Me.DXProjectTreeView.SelectedNode = Add_new_item_to_TREE(Me.SelectedNode, newStep, True)
        Await After_UserAdded_Control(True)

        MyScript.ConfigLastChanged = Now.ToUniversalTime
    End Sub

#End Region

    Private Async Sub ExecuteThisStep_Click(sender As Object, e As EventArgs) Handles MENU_Run.Click, AllRecordsToolStripMenuItem.Click
        Await RUNStep(Me.SelectedItem)
    End Sub



    Public Async Function RUNStep(MyStep As _BLS_StepType_BaseClass, Optional ByVal Executionmode As _BLS_StepType_Interface.EnumSubStep = _BLS_StepType_Interface.EnumSubStep.All) As Task(Of Boolean)

        Try
            Await SetSelectedNode(Nothing)

            ' Because of ConfigureAwait(False), code after this await may run off the UI thread.
            Dim newguid As Guid = Await CentralObjectDispatch.SyncExecuteDXStep(MyStep, Executionmode).ConfigureAwait(False)
            Return True

        Catch ex As Exception
            ' Any exception becomes an error status entry that forces technical interaction, and
            ' the caller gets False rather than the exception.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End Try

    End Function

    Private Async Sub DELETE_Click(sender As Object, e As EventArgs) Handles MENU_Delete.Click



        ' The project root node, whose tag is a BL_Project, can't be deleted.
        If TypeOf Me.SelectedNode.Tag Is BL_Project Then Exit Sub
        Dim myNode As _BL_GENERICITem_BaseClass = CType(Me.SelectedNode.Tag, _BL_GENERICITem_BaseClass)



        ' On success only the node is removed; on failure the whole tree is redrawn so it matches
        ' the item state.
        If Await myNode.Delete(Nothing) = True Then
            Me.SelectedNode.Remove()
            Await SetSelectedNode(Nothing)
        Else
            DisplayProjectTree()
        End If

        Await After_UserAdded_Control(False)


        MyScript.ConfigLastChanged = Now.ToUniversalTime



    End Sub


    Private Async Sub MENU_CLONE_Click(sender As Object, e As EventArgs) Handles MENU_CLONE.Click


        If Me.SelectedItem Is Nothing OrElse TypeOf CObj(Me.SelectedItem) Is BL_Project Then Exit Sub
        ' Passing the runtime type gives a clone of the same concrete class.
        Dim NewBe As _BL_GENERICITem_BaseClass = Me.SelectedItem.DXItemClone(MyScript, Me.SelectedItem.GetType)


        Me.DXProjectTreeView.SelectedNode = Add_new_item_to_TREE(Me.SelectedNode, NewBe, True)
        Await After_UserAdded_Control(True)


        MyScript.ConfigLastChanged = Now.ToUniversalTime

    End Sub

    Private Async Sub ItemStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ItemStatusToolStripMenuItem.Click
        If MyScript Is Nothing Then Exit Sub
        If Me.SelectedItem Is Nothing Then Exit Sub
        ' The status view is loaded with the item before the configuration form is shown.
        V_STATUS.ShowMe(Me.SelectedItem)
        Await ShowConfigForm()


    End Sub

    Private Async Sub HRDXX_TREE_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles DXProjectTreeView.NodeMouseClick
        Await SetSelectedNode(e.Node)
        ' Menu options are updated for the newly clicked node before the tree highlight moves to
        ' it.
        DisplayHideMenuOptions()

        Me.DXProjectTreeView.SelectedNode = e.Node


    End Sub

    Public Async Function After_UserAdded_Control(ByVal p_startEditing As Boolean) As Task(Of Boolean)
        If Me.DXProjectTreeView.SelectedNode IsNot Nothing Then Me.DXProjectTreeView.SelectedNode.EnsureVisible()
        Await SetSelectedNode(Nothing)
        ' Label editing starts only when the caller passes True, as add and clone do.
        If p_startEditing = True Then EditLabel(Me.SelectedNode)
        Return True
    End Function


End Class
