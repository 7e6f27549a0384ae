' Handlers that add items to the script's project tree: migrations (from a source type or appended
' into an existing table), groups, manual steps and several send steps, plus one that converts a
' selected migration's target table type. Each add handler builds the business object, puts it
' under the selected node with Add_new_item_to_TREE and selects the new node, awaits
' After_UserAdded_Control(True), then stamps MyScript.ConfigLastChanged in UTC. Only the three
' context-menu handlers catch exceptions, and they report them to DXStatus.
Imports System.Drawing.Design
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Microsoft.Graph.Applications.Item.TokenIssuancePolicies.Item.AppliesTo
Imports BririNia.DX.Common
Imports BririNia.DX.DocumentImport
Imports BririNia.DX.ScriptWorker.DX_Database_Interaction
Imports BririNia.EnumFailureHandling

Partial Public Class VScriptWorker
  Inherits System.Windows.Forms.Form

#Region "Dynamic Context Menu Calls"
  Public Async Sub DYNAMICCONTEXTCALL_Add_New_Migration(sender As Object, e As EventArgs)
    Dim BL_newMigration = New BLS_Migration
    Try
      ' The menu item's Tag must hold the source Type; any other Tag makes DirectCast throw, and
      ' the error goes to DXStatus.
      Await BL_newMigration.FinishNewMigrationFromTree(MyScript, DirectCast(DirectCast(sender, ToolStripMenuItem).Tag, Type), Nothing)
      ' Runs only after FinishNewMigrationFromTree completes, so the tree receives the migration
      ' in its finished state.
      Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BL_newMigration, True)
      Await Me.After_UserAdded_Control(True)
    Catch ex As Exception
      DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
    End Try
    ' Sits outside the Try, so a failed add still marks the configuration as changed.
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

  ''' <summary>
  ''' Here the menu item's Tag must be the existing _BLT_Table_BaseClass to append into, not a Type.
  ''' </summary>
  Public Async Sub DYNAMICCONTEXTCALL_AddMigrationIntoExisting(sender As Object, e As EventArgs)
    Dim BL_newMigration = New BLS_Migration
    Try
      ' Append and TargetTable are set before FinishNewMigrationFromTree, so that call already
      ' sees an append-only migration into the given table.
      BL_newMigration.Append = BLS_Migration.EnumAppendType.Append_Only
      BL_newMigration.TargetTable = DirectCast(DirectCast(sender, ToolStripMenuItem).Tag, _BLT_Table_BaseClass)
      ' The source type is fixed to BLCI_SQLLocalDB rather than read from the Tag.
      Await BL_newMigration.FinishNewMigrationFromTree(MyScript, GetType(BLCI_SQLLocalDB), Nothing)
      Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BL_newMigration, True)
      Await Me.After_UserAdded_Control(True)
    Catch ex As Exception
      DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
    End Try
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

  Public Async Sub DYNAMICCONTEXTCALL_Convert(sender As Object, e As EventArgs)
    ' When the selection is not a migration, the handler returns before ConfigLastChanged is
    ' touched.
    If TryCast(Me.SelectedItem, BLS_Migration) Is Nothing Then
      Exit Sub
    End If
    Try
      ' The Tag holds the new table Type. The existing TargetTable is converted in place and no
      ' tree node is added.
      Await CType(Me.SelectedItem, BLS_Migration).TargetTable.ConvertToNewTableType(DirectCast(DirectCast(sender, ToolStripMenuItem).Tag, Type))
      ' Refreshes the selected item's status control so it reflects the converted table.
      Call Me.SelectedItem.DXstatus.UpdateControl(Nothing)
      ' Passes False, unlike the add handlers, because no new item was inserted into the tree.
      Await Me.After_UserAdded_Control(False)
    Catch ex As Exception
      DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
    End Try
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

#End Region

#Region "Add_new_Maneuver"
  ''' <summary>
  ''' Groups and steps are registered with MyScript as new objects before they go into the tree.
  ''' These handlers have no Try block, so an exception skips the ConfigLastChanged stamp.
  ''' </summary>
  Private Async Sub AddNewGroup_Click(sender As Object, e As EventArgs) Handles MENU_AddNewGroup.Click
    Dim BL_newgroup = New BL_Group
    MyScript.AddToRegistry(BL_newgroup, BL_Project.EnumScenario.NewObject)
    Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BL_newgroup, True)
    Await Me.After_UserAdded_Control(True)
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub
  Private Async Sub MENU_AddNewManualStep_Click(sender As Object, e As EventArgs) Handles MENU_AddNewManualStep.Click
    Dim BL_newManualStep = New BLS_ManualStep
    MyScript.AddToRegistry(BL_newManualStep, BL_Project.EnumScenario.NewObject)
    Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BL_newManualStep, True)
    Await Me.After_UserAdded_Control(True)
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub
  Private Async Sub MENU_AddNewSendStep_Click(sender As Object, e As EventArgs)
    Dim BL_newSendStep = New BLS_SendStep
    MyScript.AddToRegistry(BL_newSendStep, BL_Project.EnumScenario.NewObject)
    Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BL_newSendStep, True)
    Await Me.After_UserAdded_Control(True)
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

  ''' <summary>
  ''' Despite its name, this handler is attached to the menu item's Click event.
  ''' </summary>
  Private Async Sub MENU_AddNewSendSFTPStep_DoubleClick(sender As Object, e As EventArgs) Handles MENU_AddNewSendSFTPStep.Click
    Dim BLS_newsendStep_SFTPFile = New BLS_NewSend_SFTPFile
    MyScript.AddToRegistry(BLS_newsendStep_SFTPFile, BL_Project.EnumScenario.NewObject)
    Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BLS_newsendStep_SFTPFile, True)
    Await Me.After_UserAdded_Control(True)
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

  Private Async Sub MENU_AddNewSendGraphStep_DoubleClick(sender As Object, e As EventArgs) Handles MENU_AddNewSendGraphStep.Click
    Dim BLS_newsendStep_GraphFile = New BLS_NewSend_GraphFile
    MyScript.AddToRegistry(BLS_newsendStep_GraphFile, BL_Project.EnumScenario.NewObject)
    Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BLS_newsendStep_GraphFile, True)
    Await Me.After_UserAdded_Control(True)
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

  ''' <summary>
  ''' Adds a convert-file send step through the same register, insert, refresh and stamp sequence.
  ''' </summary>
  Private Async Sub ToolStripMenuItem_COnvertFile_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_COnvertFile.Click
    Dim BLS_newsendStep_ConvertFile = New BLS_NewSend_ConvertFile
    MyScript.AddToRegistry(BLS_newsendStep_ConvertFile, BL_Project.EnumScenario.NewObject)
    Me.DXProjectTreeView.SelectedNode = Me.Add_new_item_to_TREE(Me.SelectedNode, BLS_newsendStep_ConvertFile, True)
    Await Me.After_UserAdded_Control(True)
    MyScript.ConfigLastChanged = Now.ToUniversalTime()
  End Sub

#End Region

End Class
