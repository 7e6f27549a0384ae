' Handles the customer tree's Display and Edit menu commands. Display opens a text-type
' MiniMessage node by downloading its object to a temp .txt file and handing that file to the
' shell. Every other tagged node goes to EditObjectOfNode read-only, and Edit calls it with
' editing allowed. EditObjectOfNode picks a property-grid path by the tag's type, saves when the
' grid returns True, then repaints the node, its parent and its grandparent.
Imports System.IO
Imports System.Windows.Forms
Imports BririNia.BL_GENERICITem
Imports BririNia.DX.ScriptWorker.DXStatus
Imports BririNia.SSAPI

Partial Public Class VMainCloudWorker
    Inherits Form

    '_____________________________________EventHandler____________________________________________________
    Private Async Sub ToolStripMenuDisplay_Click(sender As Object, e As EventArgs) Handles ToolStripMenuDisplay.Click
        Dim selectedNode As TreeNode = TreeViewCustomer.SelectedNode
        Try

            If selectedNode Is Nothing Then Exit Sub
            If selectedNode.Tag Is Nothing Then Exit Sub


            If TypeOf selectedNode.Tag Is MiniMessage Then
                Dim MM As MiniMessage = selectedNode.Tag
                If MM.Type = "text" Then
                    ' A fresh GUID name keeps repeated displays from overwriting each other, and
                    ' the .txt extension lets the shell choose the program that opens it.
                    Dim TempFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
                    Dim res = Await DownloadFileFromS3(MM.ParentSSObjectKey, MM.ObjectName, TempFile, True)

                    If res = EnumAPIStatus.OK Then
                        Dim psi As New ProcessStartInfo With {
                                            .FileName = TempFile,
                                            .UseShellExecute = True
                                        }

                        Using ct = DX.GetCT(DX.CancellationTimeOut.UI)
                            ' With UseShellExecute the file opens in its associated program;
                            ' disposing the Process releases only the handle, not the launched
                            ' program.
                            Using proc = Process.Start(psi)
                            End Using
                        End Using

                    Else
                        ' Any status other than OK is shown by its enum name, and nothing is
                        ' opened.
                        MessageBox.Show(res.ToString())
                    End If

                Else
                    Await EditObjectOfNode(selectedNode, False)
                End If
            Else
                Await EditObjectOfNode(selectedNode, False)
            End If

        Catch ex As Exception
            ' Errors from the download or the editing are logged as technical-silent messages
            ' instead of escaping the Async Sub handler.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.ToString(), ex.InnerException, C_Message.InteractionLevel.TechnicalSilent)
            Exit Sub
        End Try

    End Sub
    Private Async Sub EditObjectStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditObjectStripMenuItem.Click
        If Await EditObjectOfNode(TreeViewCustomer.SelectedNode, True) Then
        End If
    End Sub

    Public Async Function EditObjectOfNode(selectedNode As TreeNode, Editable As Boolean) As Task(Of Boolean)
        If selectedNode Is Nothing Then Return False

        Dim node As TreeNode = selectedNode
        Dim obj As ISDGenericObject = node.Tag
        If TypeOf obj Is SSObjectKey Then
            ' The node holds only a key, so the object is fetched with a cloud-change check before
            ' editing, but Save is then called on the key.
            Dim [OBJECT] As _SSObject = Await CType(obj, SSObjectKey).MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
            If VPropertyGrid.EditMe([OBJECT], Editable) Then
                Await obj.Save(False)
            End If
        ElseIf TypeOf obj Is ParameterKeyPair Then
            If Await VPropertyGrid.EditMe(obj, Editable) Then
                Await obj.Save(False)
            End If

        ElseIf TypeOf obj Is _BL_GENERICITem_BaseClass Then
            Dim BLGITEM As _BL_GENERICITem_BaseClass = obj
            ' Base-class items get no Editable flag and are never saved here.
            VPropertyGrid.EditMe(BLGITEM)
        Else
            If Await VPropertyGrid.EditMe(obj, Editable) Then
                Await obj.Save(False)
            End If
        End If
        RePaintNode(selectedNode)
        RePaintNode(selectedNode.Parent)
        ' The parent call above receives Nothing for a root node; only the grandparent call is
        ' guarded.
        If selectedNode.Parent IsNot Nothing Then
            RePaintNode(selectedNode.Parent.Parent)
        End If


        ' True only means a node was handled, not that anything was saved.
        Return True

    End Function


End Class
