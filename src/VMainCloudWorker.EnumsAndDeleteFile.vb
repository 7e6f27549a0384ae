' Adds two enums and the Edit menu handler to the main form. The handler deletes a file attachment
' picked in the customer tree: it takes the selected node's ParameterKeyPair, deletes the
' attachment under its parent key, saves the pair and reloads that node.
Partial Public Class VMainCloudWorker
    Inherits Form

    Enum EnumAssignType
        Specific
        DefaultNow
        DefaultDynamic
        Main
    End Enum
    Public Enum EnumRecentType
        LocalScript
        SmartDataScriptObject
    End Enum
#Region "File"


#End Region
#Region "Edit"


    Private Async Sub ToolStripMenuItemDeleteFile_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDeleteFile.Click
        Dim aSDObject As ParameterKeyPair
        Dim aNode As TreeNode = Me.TreeViewCustomer.SelectedNode

        ' Nothing happens unless a node is selected, its tag is a ParameterKeyPair, and that pair
        ' has a parent key.
        If aNode IsNot Nothing AndAlso aNode.Tag IsNot Nothing Then
            If TypeOf aNode.Tag Is ParameterKeyPair Then
                aSDObject = CType(aNode.Tag, ParameterKeyPair)
                Dim aParentSSObjectKey = aSDObject.ParentSSObjectKey
                If aParentSSObjectKey IsNot Nothing Then
                    ' A failed delete only shows a message; the save and the node reload below
                    ' still run.
                    If Await aSDObject.DeleteAttachment(aParentSSObjectKey, Nothing) = False Then
                        MessageBox.Show($"Unable to delete file {aSDObject.Name} from the cloud. ")
                    End If

                    Await aSDObject.Save(True)
                    Await (Me.ReloadNode(aNode))

                End If
            End If
        End If

    End Sub
#End Region
End Class
