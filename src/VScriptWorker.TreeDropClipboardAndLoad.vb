' Runs the script editor form's project tree: dragging nodes to move or copy items, inserting new
' items into both the tree and the item graph, and copying items to the clipboard as JSON around
' their serialized text. Each tree node's Tag holds its item, and every move keeps three things in
' step: the TreeNode's position, the group's Children list and the item's DXParents list, whose
' first entry is taken as the owning group. The rest of the form refreshes title and toolbar
' colours from the shared MyScript, confirms closing, and opens log folders, dashboards and editor
' dialogs. Load needs MyScript to be set already; otherwise the form closes itself.
Imports System.Collections.Specialized

Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so every instance of this form reads and writes the same loaded project; most
    ''' handlers below assume it is set.
    ''' </summary>
    Public Shared WithEvents MyScript As BL_Project

    ''' <summary>
    ''' Wrapper serialized to JSON when an item is copied. Identifier defaults to the constant so
    ''' getClipBoardDXObject can recognise the text by its opening characters. MyTypeName carries
    ''' the item's full .NET type name and MySerializedDXObject its serialized text.
    ''' </summary>
    Class ClipBoardDXObject
        Const ConstIdentifier = "SMARTDATA - DXOBJECT"

        Public Property Identifier As String = ConstIdentifier
        Public Property MyTypeName As String
        Public Property MySerializedDXObject As String
    End Class


    ''' <summary>
    ''' Drops a dragged tree node onto the node under the cursor. Within one script the node is
    ''' detached from its old group and inserted into the new one. Across scripts the item is cloned
    ''' into the target's script, added as a new item, and the whole tree is redrawn.
    ''' </summary>
    Private Sub HRDXX_TREE_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DXProjectTreeView.DragDrop

        ' The drag must carry a TreeNode; passing False turns off format conversion, so other drag
        ' data such as files is ignored.
        If Not e.Data.GetDataPresent("System.Windows.Forms.TreeNode", False) Then
            Exit Sub
        End If


        '*** Find the Source (to) tree node.
        Dim pt As Point = CType(sender, TreeView).PointToClient(New Point(e.X, e.Y))
        ' e.X and e.Y are screen coordinates, so they are converted to client coordinates before
        ' hit-testing.
        Dim tn_target As TreeNode = CType(sender, TreeView).GetNodeAt(pt)

        If tn_target Is Nothing Then Exit Sub '** This is anough to disable moving nodes


        Dim NewGroup As _BL_Group_BaseClass
        Dim NewIndex As Integer

        '** Get the target node Item
        Dim DXTargetNode As _BL_GENERICITem_BaseClass = CType(tn_target.Tag, _BL_GENERICITem_BaseClass)
        '** Get the sorce node Item
        Dim tn_source As TreeNode = CType(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
        Dim DXSourceNode As _BL_GENERICITem_BaseClass = CType(tn_source.Tag, _BL_GENERICITem_BaseClass)

        '** Check if Target node is child of Source Node

        ' Prevent dropping onto a descendant (including self)
        Dim n = tn_target
        ' Walks up from the target through its ancestors; finding the source means the drop would
        ' put a node inside itself or its own subtree. For example, dragging group A onto its
        ' grandchild C finds A at C.Parent.Parent.
        Do While n IsNot Nothing
            If n Is tn_source Then
                e.Effect = DragDropEffects.None
                Exit Sub
            End If
            n = n.parent
        Loop


        '** Make Target node sibling

        Dim NewTargetItems As TreeNodeCollection
        ' Select Case True takes the first true condition, so order matters. A project never
        ' moves. Dropping onto the project, or onto a group when the source is not a group,
        ' appends as the last child (NewIndex -1). Dropping a group onto a group, or anything onto
        ' a plain item, places the source at the target's index among the target's siblings.
        Select Case True

            Case TypeOf DXSourceNode Is BL_Project
                Exit Sub


            Case TypeOf DXTargetNode Is BL_Project And TypeOf DXSourceNode Is BL_Project
                Exit Sub

            Case TypeOf DXTargetNode Is BL_Project
                'Make Child
                NewTargetItems = tn_target.Nodes
                NewIndex = -1
                NewGroup = CType(DXTargetNode, BL_Project)

            Case TypeOf DXSourceNode Is BL_Project
                Exit Sub

            ' Group onto group reorders siblings rather than nesting, so a dragged group never
            ' ends up inside the group it was dropped on.
            Case TypeOf DXTargetNode Is _BL_Group_BaseClass And TypeOf DXSourceNode Is _BL_Group_BaseClass
                NewTargetItems = tn_target.parent.Nodes
                NewIndex = tn_target.Index
                ' The new group is the target's first DXParents entry, which is taken to be the
                ' item behind tn_target.Parent.
                NewGroup = CType(DXTargetNode.DXParents.Item(0), _BL_Group_BaseClass)

            Case TypeOf DXTargetNode Is _BL_Group_BaseClass
                NewTargetItems = tn_target.Nodes
                NewIndex = -1
                NewGroup = CType(DXTargetNode, _BL_Group_BaseClass)

            Case Else
                NewTargetItems = tn_target.parent.Nodes
                NewIndex = tn_target.Index
                NewGroup = CType(DXTargetNode.DXParents.Item(0), _BL_Group_BaseClass)

        End Select

        ' Remove from source parent

        If DXSourceNode.MyScript.Equals(NewGroup.MyScript) Then

            ' Same script: move. NewIndex was taken before the removal, so a source that sat
            ' earlier under the same parent lands one place further on. With siblings S, T, U and
            ' target T, NewIndex is 1; removal leaves T, U, and the insert gives T, S, U.
            Dim SourceGroup As _BL_Group_BaseClass
            tn_source.Remove()
            SourceGroup = CType(DXSourceNode.DXParents.Item(0), _BL_Group_BaseClass)
            SourceGroup.Children.Remove(DXSourceNode)
            DXSourceNode.DXParents.Remove(SourceGroup)

            ' -1 means append. It becomes the node count after removal; for example, a group with
            ' 3 remaining children receives the node at index 3.
            If NewIndex = -1 Then
                NewIndex = NewTargetItems.Count
            End If

            NewTargetItems.Insert(NewIndex, tn_source)


            If NewGroup IsNot Nothing Then
                ' The tree index is reused for Children, which relies on Children being in the
                ' same order as the tree nodes.
                NewGroup.Children.Insert(NewIndex, DXSourceNode)
                If Not (DXSourceNode.DXParents.Contains(NewGroup)) Then
                    DXSourceNode.DXParents.Add(NewGroup)
                End If
            End If


            DXProjectTreeView.SelectedNode = tn_source
            ' The change time is stored in UTC so the configuration is marked as changed.
            MyScript.ConfigLastChanged = Now.ToUniversalTime

        Else
            ' Different script: the item is cloned into the target group's script and the source
            ' stays put. Add_new_item_to_TREE places the clone by the target node's own kind
            ' (inside a group, or right after a plain item), not by the Select Case result.
            ' DisplayProjectTree then rebuilds the view.
            Dim NewItem As _BL_GENericItem_Baseclass = DXSourceNode.DXItemClone(NewGroup.MyScript, DXSourceNode.GetType)
            Add_new_item_to_TREE(tn_target, NewItem, True)
            MyScript.ConfigLastChanged = Now.ToUniversalTime
            DisplayProjectTree()
        End If


    End Sub


    ''' <summary>
    ''' Creates a TreeNode for an item and places it relative to MySelectedNode: a project becomes a
    ''' root node, a group gets it as its last child, and any other node gets it as its next
    ''' sibling. With AddToParentObjectAlso the item also joins the group's Children, and the group
    ''' joins the item's DXParents if not already there. Returns Nothing for a null item, or for a
    ''' non-project item with no selected node.
    ''' </summary>
    Public Function Add_new_item_to_TREE(MySelectedNode As TreeNode, ByVal NewDXItem As _BL_GenericItem_BaseClass, AddToParentObjectAlso As Boolean) As TreeNode

        If NewDXItem Is Nothing Then Return Nothing

        Dim NewTreeNode As New TreeNode With {.Name = NewDXItem.ObjectName, .Text = NewDXItem.VerboseObjectName}

        Select Case True

            Case TypeOf NewDXItem Is BL_Project
                DXProjectTreeView.Nodes.Add(NewTreeNode)

            Case MySelectedNode Is Nothing
                Return Nothing

            Case TypeOf MySelectedNode.Tag Is _BL_Group_BaseClass

                MySelectedNode.Nodes.Add(NewTreeNode)

                If AddToParentObjectAlso Then
                    DirectCast(MySelectedNode.Tag, _BL_Group_BaseClass).Children.Add(NewDXItem)
                    If Not (NewDXItem.DXParents.Contains(MySelectedNode.Tag)) Then
                        NewDXItem.DXParents.Add(MySelectedNode.Tag)
                    End If
                End If


            Case Else
                Dim MyNodes As TreeNodeCollection = MySelectedNode.Parent.Nodes
                ' Inserting at the selected index, then removing the selected node and reinserting
                ' it at the new node's index, leaves the selected node first and the new one after
                ' it. For [A, B, Sel, D]: insert gives [A, B, New, Sel, D], removal gives [A, B,
                ' New, D], and reinserting at 2 gives [A, B, Sel, New, D].
                MyNodes.Insert(MySelectedNode.Index, NewTreeNode)
                MyNodes.Remove(MySelectedNode)
                MyNodes.Insert(NewTreeNode.Index, MySelectedNode)

                If AddToParentObjectAlso Then
                    ' The item goes just after the selected item in Children, matching the tree
                    ' order; if the selected item is not in Children, IndexOf returns -1 and the
                    ' item goes to position 0.
                    DirectCast(MySelectedNode.Parent.Tag, _BL_Group_BaseClass).Children.Insert(DirectCast(MySelectedNode.Parent.Tag, _BL_Group_BaseClass).Children.IndexOf(MySelectedNode.Tag) + 1, NewDXItem)
                    If Not (NewDXItem.DXParents.Contains(MySelectedNode.Parent.Tag)) Then
                        NewDXItem.DXParents.Add(MySelectedNode.Parent.Tag)
                    End If
                End If


        End Select


        ' Tag is set after placement so every branch, the project root included, links the node
        ' back to its item; the node is then handed to the item's status object.
        NewTreeNode.Tag = NewDXItem
        NewDXItem.DXstatus.UpdateControl(NewTreeNode)

        Return NewTreeNode

    End Function


    ''' <summary>
    ''' Returns True when no script is loaded or the user picks Yes. No and Cancel both return
    ''' False, and Cancel is the default button. The prompt adds a warning when MyScript.Dirty.
    ''' </summary>
    Public Function AskBeforeClose() As Boolean
        Dim retrunValue As Boolean
        If MyScript Is Nothing Then Return True
        If MessageBox.Show($"Are you sure you want to close this Script? {If(MyScript.Dirty, "There are Unsaved Configuration changes!", "")}", "Close Script " & MyScript.ObjectName & " ?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3) = DialogResult.Yes Then
            retrunValue = True
        Else
            retrunValue = False
        End If
        Return retrunValue
    End Function


    Private Sub DXRegistrationToolStripMenuItem_Click(sender As Object, e As EventArgs)
        VPropertyGrid.EditMe(DX.ScriptWorker)
    End Sub

    Private Sub CentralStatus_Click(sender As Object, e As EventArgs) Handles CentralStatus.Click
        V_APP_STATUS.ShowMe(MyScript)
    End Sub


    ''' <summary>
    ''' The title shows the process key name when a local process with a key exists, and the
    ''' script's object name otherwise. The colour updates run on every call, but the two Analyze
    ''' calls run at most once per 5 seconds, tracked in PreviousTitle.
    ''' </summary>
    Public Sub ShowTitleInformation()

        If MyScript Is Nothing Then Exit Sub
        Me.Text = If(MyScript.MyLocalProcess Is Nothing OrElse MyScript.MyLocalProcess.MyProcessKey Is Nothing, MyScript.ObjectName, MyScript.MyLocalProcess.MyProcessKey.KeyName)

        If MyScript.Dirty Then
            Me.ToolStripButtonBackUpLocallyQuick.BackColor = System.Drawing.Color.Yellow
            Me.ToolStripButtonSaveToCloudQuick.BackColor = System.Drawing.Color.Yellow
        Else
            ToolStripButtonSaveToCloudQuick.BackColor = System.Drawing.SystemColors.Control
            Me.ToolStripButtonBackUpLocallyQuick.BackColor = System.Drawing.SystemColors.Control
        End If
        Me.ToolStripButtonSaveToCloudQuick.AutoToolTip = True
        Me.ToolStripButtonSaveToCloudQuick.ToolTipText = DXC.AIDate(MyScript.LastSavedAt)
        ' The parameters menu turns yellow when any connection parameter or user constant reports
        ' IsMissing.
        Me.ToolStripMenuItem_EnterParameters.BackColor = If(MyScript.ConnectionParameters.Concat(MyScript.UserConstants).Any(Function(x) x.IsMissing), System.Drawing.Color.Yellow, System.Drawing.SystemColors.Control)
        ' Yellow when the current directory path starts with the application main directory.
        ToolStripButton_changedirectory.BackColor = If(CScriptWorker.ScriptWorkerCurrentDirectory.StartsWith(DX.ApplicationMainDirectory), System.Drawing.Color.Yellow, System.Drawing.SystemColors.Control)

        If PreviousTitle.AddSeconds(5) > Now Then Exit Sub
        PreviousTitle = Now
        MyScript.DXstatus.Analyze()
        DX.ScriptWorker.DXStatus.Analyze()

    End Sub

    Private Sub CentralStatus_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles CentralStatus.ItemClicked

    End Sub


    ''' <summary>
    ''' Scrolls the tree during a drag. With a height of 400, a cursor at Y 300 gives upDiff 100
    ''' (lower half), so the next visible node is brought into view. A cursor at Y 100 gives
    ''' downDiff 300 (upper half), so the previous visible node is brought into view.
    ''' </summary>
    Private Sub DXProjectTreeView_DragOver(sender As Object, e As DragEventArgs) Handles DXProjectTreeView.DragOver
        If TypeOf sender Is TreeView Then
            Dim t As TreeView = CType(sender, TreeView)
            Dim p As Point = t.PointToClient(New Point(e.X, e.Y))
            Dim upDiff As Integer = t.Height - p.Y
            If ((upDiff < t.Height / 2) _
                        And (upDiff > 0)) Then
                Dim n As TreeNode = t.GetNodeAt(p.X, p.Y)
                If (Not (n) Is Nothing) Then
                    If (Not (n.NextVisibleNode) Is Nothing) Then
                        n.NextVisibleNode.EnsureVisible()
                    End If
                End If
            End If
            Dim downDiff As Integer = t.Height - p.Y
            If ((downDiff > t.Height / 2) _
                        And (downDiff < t.Height)) Then
                Dim n As TreeNode = t.GetNodeAt(p.X, p.Y)
                If (Not (n) Is Nothing) Then
                    If (Not (n.PrevVisibleNode) Is Nothing) Then
                        n.PrevVisibleNode.EnsureVisible()
                    End If
                End If
            End If
        End If
    End Sub


    Private Sub DXProjectTreeView_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles DXProjectTreeView.PreviewKeyDown
        ' F2 calls the rename handler directly, with no sender or arguments.
        If e.KeyCode = Keys.F2 Then
            RENAMESteps_Click(Nothing, Nothing)
        End If
    End Sub


    Private Sub MENU_ADDNEW_DropDownOpening(sender As Object, e As EventArgs) Handles MENU_ADDNEW.DropDownOpening

        ' The "into existing" submenu is rebuilt each time the menu opens, from target tables
        ' whose TypeName is "Local Data"; with nothing selected it is left as it was.
        If SelectedItem Is Nothing Then Exit Sub

        BL_DXMenuBuilder.Add_ContextMenu(MENU_AddMigrationIntoExisting, MyScript.GetObjects(GetType(_BLT_Table_BaseClass)).Where(Function(x) CType(x, _BLT_Table_BaseClass).IsTarget And x.TypeName = "Local Data").ToList, AddressOf DYNAMICCONTEXTCALL_AddMigrationIntoExisting)

    End Sub


    Private Sub StopScriptExecutionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StopToolStripMenuItem.Click
        ' Only an explicit Yes cancels, and both cancel calls then run.
        If MessageBox.Show("Stop Script Execution?", "Attempt to Abort task?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3) <> DialogResult.Yes Then Exit Sub
        DX.CancelAll()
        DX.CancelCT()
    End Sub

    Private Sub V_PCWorker_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        ' Re-analyses the shared worker status once this form is gone.
        DX.ScriptWorker.DXStatus.Analyze()

    End Sub

    ''' <summary>
    ''' A failure to validate the config form is logged silently and does not block saving. Returns
    ''' False, with a message that forces interaction, when no script is loaded, or when
    ''' CheckPTMalso is set and the script has no cloud key.
    ''' </summary>
    Private Function CheckScriptForSave(CheckPTMalso As Boolean) As Boolean

        Try
            If ConfigForm IsNot Nothing Then ConfigForm.ValidateChildren()
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to validate script", ex, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        If MyScript Is Nothing Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "No Script loaded to save", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End If

        If CheckPTMalso AndAlso MyScript.MyPTVSSKey Is Nothing Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "This Script does not have a Cloud Scipt (PTM/PTV) assigned. You will need to either Save as a new PTM or choose a different PTM to save under. You may also save this into a local file", C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        End If

        Return True

    End Function

    Private Sub ShowDocs_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_Documentation.Click
        SelectedItem.Documentation = NiceTextEditorForm.ShowMe(SelectedItem.Documentation, $"Documentation for {SelectedItem.ObjectName}", False, New DXLanguageRawText, SelectedItem)
        ' Whitespace-only documentation is stored as Nothing so it counts as absent, and the menu
        ' options are refreshed to match.
        If String.IsNullOrWhiteSpace(SelectedItem.Documentation) Then SelectedItem.Documentation = Nothing
        DisplayHideMenuOptions()
    End Sub

    Private Sub MENU_ExecuteGroupwithLoop_Click(sender As Object, e As EventArgs) Handles MENU_ExecuteGroupwithLoop.Click


    End Sub

    ''' <summary>
    ''' Returns clipboard text only when it starts with the JSON that a serialized ClipBoardDXObject
    ''' produces. The check depends on the serializer writing the lowercase identifier key first, in
    ''' exactly that form.
    ''' </summary>
    Private Function getClipBoardDXObject() As String
        Dim text = Clipboard.GetText()
        If text = "" Then Return Nothing
        If Not text.StartsWith("{""identifier"":""SMARTDATA - DXOBJECT"",") Then Return Nothing
        Return text
    End Function

    Private Sub DisplayObjectInClipBardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DisplayObjectInClipBardToolStripMenuItem.Click
        Try

            ' Only non-project items show the clipboard object; text that is not a wrapped item is
            ' ignored.
            If SelectedItem Is Nothing OrElse TypeOf SelectedItem Is BL_Project Then Exit Sub
            Dim RetVal As String = getClipBoardDXObject()
            If RetVal Is Nothing Then Exit Sub
            NiceTextEditorForm.ShowMe(RetVal, $"Clipboard DX Object: {RetVal}", True, New DXLanguageRawText, Nothing)

        Catch ex As Exception

            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to add object: {ex.ToString}", C_Message.InteractionLevel.TechnicalForceInteraction)

        End Try

    End Sub

    Private Sub CompareWithThisObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CompareWithThisObjectToolStripMenuItem.Click

    End Sub


    Private Sub CopyToClipBoardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToClipBoardToolStripMenuItem.Click
        ' Serializes the selected item and wraps it with its type name, giving JSON that
        ' getClipBoardDXObject recognises. A selected item is required.
        Dim MyText = DXXML.SerializeDXObject_to_String(SelectedItem, Nothing, False)
        Dim copiedObject As New ClipBoardDXObject With {.MyTypeName = SelectedItem.GetType.FullName, .MySerializedDXObject = MyText}
        Dim JsonText = DXJSON.MSerialize(copiedObject)
        Clipboard.SetText(JsonText)
    End Sub


    Private Sub MENU_DXApplication_Settings_Click(sender As Object, e As EventArgs) Handles ApplicationSettingsToolStripMenuItem.Click
        VPropertyGrid.EditMe(DX.ScriptWorker)
    End Sub

    Private Sub OpenMainLogFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenCurrentLogFolderToolStripMenuItem.Click
        Dim myprocess As New Process
        myprocess.StartInfo.FileName = CScriptWorker.Log.MyLogDirectory
        ' With shell execute, a folder path opens in the system's default file manager.
        myprocess.StartInfo.UseShellExecute = True
        myprocess.Start()
    End Sub


    Private Sub DesignParameters_Click(sender As Object, e As EventArgs) Handles DesignParametersToolStripMenuItem.Click
        V_EditConstants.ShowMe(MyScript)
    End Sub

    Private Sub ConnectionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConnectionsToolStripMenuItem1.Click
        ' These collection dialogs differ only in maintenance mode and title.
        V_DXCollections.ShowMe(MyScript, Nothing, V_DXCollections.EnumMaintenanceMode.Connections, Nothing, "List of Existing Connections", Nothing)
    End Sub

    Private Sub SourceTablesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SourceTablesToolStripMenuItem1.Click
        V_DXCollections.ShowMe(MyScript, Nothing, V_DXCollections.EnumMaintenanceMode.SourceTables, Nothing, "List of Source Tables", Nothing)
    End Sub

    Private Sub TargetTablesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TargetTablesToolStripMenuItem1.Click
        V_DXCollections.ShowMe(MyScript, Nothing, V_DXCollections.EnumMaintenanceMode.TargetTables, Nothing, "List of Target Tables", Nothing)
    End Sub

    Private Sub StepsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StepsToolStripMenuItem1.Click
        V_DXCollections.ShowMe(MyScript, Nothing, V_DXCollections.EnumMaintenanceMode.Steps, Nothing, "List of Steps", Nothing)
    End Sub


    Public Sub ShowDirectorySmart()

        ' Paths under the main directory show a placeholder label; other paths are shortened to 50
        ' characters.
        If CScriptWorker.ScriptWorkerCurrentDirectory.StartsWith(DX.TorvaVioMainDirectory) Then
            ToolStripLabelDrectory.Text = "<Default Directory>"
        Else
            ToolStripLabelDrectory.Text = DXC.ShortenText(CScriptWorker.ScriptWorkerCurrentDirectory, 50)
        End If

    End Sub

    Private Sub OpenProcessDirectoryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripLabelDrectory.Click
        Try

            Dim myprocess As New Process
            ' A failure to open the directory is shown in a message box instead of being raised.
            myprocess.StartInfo.FileName = CScriptWorker.ScriptWorkerCurrentDirectory
            myprocess.StartInfo.UseShellExecute = True
            myprocess.Start()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub MonitoringToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloudToolStripMenuItem.Click


        Dim myprocess As New Process
        ' Opens a monitoring dashboard in the default browser. The three dashboard handlers differ
        ' only in dashboard name and time window (24, 72 and 3 hours).
        myprocess.StartInfo.FileName = "https://cloudwatch.amazonaws.com/dashboard.html?dashboard=SmartData-Cloud&context=DASHBOARD_CONTEXT_PLACEHOLDER&start=PT24H&end=null"
        myprocess.StartInfo.UseShellExecute = True
        myprocess.Start()


    End Sub


    Private Sub LocalMonitoringToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LocalToolStripMenuItem.Click


        Dim myprocess As New Process
        myprocess.StartInfo.FileName = "https://cloudwatch.amazonaws.com/dashboard.html?dashboard=SmartData-Local&context=DASHBOARD_CONTEXT_PLACEHOLDER&start=PT72H&end=null"
        myprocess.StartInfo.UseShellExecute = True
        myprocess.Start()


    End Sub


    Private Sub AdvancedTechnicalDashboardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdvancedToolStripMenuItem.Click

        Dim myprocess As New Process
        myprocess.StartInfo.FileName = "https://cloudwatch.amazonaws.com/dashboard.html?dashboard=SmartDataTechnicalMonitoring&context=DASHBOARD_CONTEXT_PLACEHOLDER&start=PT3H&end=null"
        myprocess.StartInfo.UseShellExecute = True
        myprocess.Start()

    End Sub


    Private Sub ToolStripButtonAI_Click(sender As Object, e As EventArgs) Handles ToolStripButtonAI.Click

        Dim parameters As New Dictionary(Of String, String)
        ' Builds a custom-protocol URI from a one-entry dictionary and hands it to
        ' V_File_Utility.StartProtocolUrl.
        parameters.Add("FRG8", "AIChat")
        Dim baseUri As String = "SMARTDATA://open?"
        Dim joinSymbol As String = "&"
        ' Keys and values are URI-escaped before joining.
        Dim query As String = String.Join(joinSymbol, parameters.Select(Function(kv) $"{Uri.EscapeDataString(kv.Key)}={Uri.EscapeDataString(kv.Value)}"))
        Dim fullUri As String = $"{baseUri}{query}"

        V_File_Utility.StartProtocolUrl(fullUri)

    End Sub


    Private Sub CopyThisStepIntoTheClipboardForDraretraToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click


        ' Uses the same wrapper as the clipboard copy, but places it on the clipboard as a
        ' temporary file named "DX Step.json", so it pastes as a file.
        Dim MyText = DXXML.SerializeDXObject_to_String(SelectedItem, Nothing, False)
        Dim copiedObject As New ClipBoardDXObject With {.MyTypeName = SelectedItem.GetType.FullName, .MySerializedDXObject = MyText}
        Dim JsonText = DXJSON.MSerialize(copiedObject)

        CopyTextAsFile("DX Step.json", JsonText)

    End Sub

    ''' <summary>
    ''' Writes the content to the temp folder, replacing any file with that name, and puts a
    ''' one-file drop list on the clipboard. The file must still exist when the user pastes.
    ''' </summary>
    Public Sub CopyTextAsFile(fileName As String, content As String)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), fileName)
        IO.File.WriteAllText(path, content)

        Dim files As New StringCollection()
        files.Add(path)
        Clipboard.SetFileDropList(files)
    End Sub


    ''' <summary>
    ''' Without a script the form closes at once. Otherwise it sets up tree images and
    ''' target-table-type menus, builds the tree, awaits After_UserAdded_Control, starts a 20-second
    ''' refresh timer, links status objects to controls, and sizes the form to 90 percent of the
    ''' monitor. Because this is an Async Sub, Load returns to its caller at the Await, and the
    ''' later steps run once it completes. Any error is reported with forced interaction.
    ''' </summary>
    Private Async Sub HRDXA_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            If MyScript Is Nothing Then
                Me.Close()
                Exit Sub
            End If

            CentralImageList.ImageSize = New Size(16, 16)
            DXProjectTreeView.ImageList = CentralImageList
            SplitContainer1.Panel2.BorderStyle = BorderStyle.None
            AppModeLayout()

            BL_DXMenuBuilder.Add_ContextMenu(MENU_AddNewMigration, DX.ScriptWorker.ListOfNewTargetTableTypes, AddressOf DYNAMICCONTEXTCALL_Add_New_Migration)
            BL_DXMenuBuilder.Add_ContextMenu(MENU_ConvertTo, DX.ScriptWorker.ListOfNewTargetTableTypes, AddressOf DYNAMICCONTEXTCALL_Convert)

            DisplayProjectTree()
            Await After_UserAdded_Control(False)

            TaskRefreshTimer.Interval = 20000
            TaskRefreshTimer.Enabled = True

            CentralStatus.LayoutStyle = ToolStripLayoutStyle.Flow
            MyScript.DXstatus.UpdateControl(CentralStatus)
            ' Nodes(0) needs DisplayProjectTree to have created the root node; an empty tree
            ' throws here, and the Catch reports it.
            MyScript.DXstatus.UpdateControl(DXProjectTreeView.Nodes(0))
            DX.ScriptWorker.DXStatus.UpdateControl(ToolStripButtonSignIn)

            MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)
            ShowTitleInformation()

        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to display Script", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

    End Sub


End Class
