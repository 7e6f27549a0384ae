' Handles four events of the form's object tree: a two-click compare of objects, finishing child
' nodes when a node is expanded, deleting an object and saving its parent, and confirming before
' the form closes. Compare keeps state between clicks in SelectedFirstNode and SelectedFirstObj.
' The first click stores the selection and relabels the menu item, and the second click compares
' and clears both. Delete and expand finish their awaited work before repainting or updating
' nodes.
Imports System.ComponentModel
Imports System.Windows.Forms


Partial Public Class VMainCloudWorker
    Inherits Form

    Private Async Sub CompareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CompareToAnotherObjectToolStripMenuItem.Click
        If TreeViewCustomer.SelectedNode Is Nothing Then Exit Sub
        If TreeViewCustomer.SelectedNode.Tag Is Nothing Then Exit Sub
        Dim FirstObj As Object = TreeViewCustomer.SelectedNode.Tag
        ' A key tag is replaced by the object read from the cloud only, then by its comparable
        ' form, so the comparison works on fetched data rather than on the key.
        If TypeOf FirstObj Is SSObjectKey Then
            Dim ObjectX As _SSObject = Await CType(FirstObj, SSObjectKey).MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)
            If ObjectX Is Nothing Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to compare: Object does not exist or cannot read from the Cloud", C_Message.InteractionLevel.TechnicalForceInteraction)
                Exit Sub
            End If
            FirstObj = Await ObjectX.GetComparableObjectWithName()
        End If
        Try
            ' First click: remember this node and object and wait for a second click, without
            ' comparing anything yet.
            If SelectedFirstNode Is Nothing Then
                CompareToAnotherObjectToolStripMenuItem.Text = "Compare to this object"
                SelectedFirstNode = TreeViewCustomer.SelectedNode
                SelectedFirstObj = FirstObj
                Exit Sub
            Else
                Dim FirstObjX As Object = SelectedFirstObj
                Dim SecondObj As Object = FirstObj
                ' The runtime types must match exactly. Both branches clear the pending selection
                ' so the next click starts a new comparison.
                If FirstObjX.GetType().Equals(SecondObj.GetType()) Then
                    CompareToAnotherObjectToolStripMenuItem.Text = "Compare to another object"
                    SelectedFirstNode = Nothing
                    SelectedFirstObj = Nothing
                    ' Each object's ToString serves as its label next to its serialized form. An
                    ' empty result list means no differences were found.
                    Dim List As List(Of KeyValuePair(Of String, String)) = DXJSON.CompareRecursive(FirstObjX.ToString, DXJSON.MSerialize(FirstObjX), SecondObj.ToString, DXJSON.MSerialize(SecondObj))
                    If List.Count = 0 Then
                        MessageBox.Show("Object are identical")
                    Else
                        ' Differences are shown one per line as "key:  value", with A being the
                        ' first object picked and B the second.
                        NiceTextEditorForm.ShowMe(String.Join(vbNewLine, (From x In List Select x.Key & ":  " & x.Value)), "Compare " & FirstObjX.ToString & " (A) to " & SecondObj.ToString & " (B) ", True, New DXLanguageRawText(), Nothing)
                    End If
                Else
                    MessageBox.Show("Objects are not the same type")
                    CompareToAnotherObjectToolStripMenuItem.Text = "Compare to another object"
                    SelectedFirstObj = Nothing
                    SelectedFirstNode = Nothing
                End If
            End If
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to compare: " & ex.Message, ex, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

    End Sub

    Private Async Sub TreeViewCustomer_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles TreeViewCustomer.BeforeExpand
        Dim xNode As TreeNode = e.Node
        Try
            BusyState(True)
            TreeViewCustomer.BeginUpdate()
            ' Checked marks a node whose children are already finished, so later expands exit
            ' early. Finally still runs on that exit, so EndUpdate balances BeginUpdate and the
            ' busy state is reset.
            If xNode.Checked = False Then xNode.Checked = True Else Exit Sub
            For Each N As TreeNode In xNode.Nodes
                Await FinishAddedNodeRecursive(N, False)
            Next
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Internal Error", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
            BusyState(False)
            TreeViewCustomer.EndUpdate()
        End Try
    End Sub

    Private Async Sub DeleteObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteObjectToolStripMenuItem.Click

        Dim xNode As TreeNode = TreeViewCustomer.SelectedNode
        If xNode Is Nothing Then Exit Sub
        Dim curObj As ISDGenericObject = CType(xNode.Tag, ISDGenericObject)
        If curObj Is Nothing Then Exit Sub
        ' View collections are never deleted from the tree.
        If TypeOf curObj Is ViewCollection Then Return

        If Await CurrentView.RemoveChildFromParentAsync(xNode) Then
            ' Parent key and parent node are read before the node is removed, while it is still
            ' attached.
            Dim ParentKey As SSObjectKey = curObj.ParentSSObjectKey
            Dim xParentNode As TreeNode = xNode.Parent
            xParentNode.Nodes.Remove(xNode)
            ' Parent and grandparent are repainted so their display reflects the removed child.
            RePaintNode(xParentNode)
            If xParentNode.Parent IsNot Nothing Then
                RePaintNode(xParentNode.Parent)
            End If
            ' The TypeOf test is also false when ParentKey is Nothing, so no save is attempted
            ' then.
            If TypeOf ParentKey Is SSObjectKey Then
                Dim mRes As SSAPI.EnumAPIStatus = Await ParentKey.Save(False)
            End If
        Else
            MessageBox.Show(String.Format("Unable to delete object {0}", xNode.Text))
            ' On failure the node, its parent and its grandparent are repainted.
            RePaintNode(xNode)
            If xNode.Parent IsNot Nothing Then
                RePaintNode(xNode.Parent)
                RePaintNode(xNode.Parent.Parent)
            End If
        End If
    End Sub

    Private Async Sub V_Customer_Maintenance_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Background runs close without asking for confirmation.
        If DX.InitialGlobalExecutionParameters.Background Then e.Cancel = False : Exit Sub
        If ConfirmLeave() = False Then e.Cancel = True : Exit Sub
        ' The log is closed only after the user has confirmed leaving.
        Await CScriptWorker.Log.CloseLog()
        e.Cancel = False

    End Sub

End Class
