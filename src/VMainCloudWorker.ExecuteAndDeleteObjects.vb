' Handles two tree and menu actions for cloud objects: running the selected customer's object
' online, and bulk-deleting every object of one type in a partition. Execution goes through a
' fixed sequence: merge parameters, create a process, collect user input, upload file parameters,
' save, then start execution, stopping at the first failed step with a status message. Deletion is
' gated on the signed-in user, and all deletes are issued at once and awaited together.
Imports BririNia.SSAPI

Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    Private Async Sub ExecuteCloudToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExecuteOnline.Click
        Try
            Dim x As TreeNode = TreeViewCustomer.SelectedNode
            If x IsNot Nothing Then
                If x.Tag IsNot Nothing Then
                    ' The node's Tag must hold an SSObjectKey; untagged nodes are ignored
                    ' silently.
                    Dim xy As SSObjectKey = x.Tag
                    Dim y As List(Of ParameterKeyPair) = Await ParameterKeyPair.GetMergedParameters(xy, False, Nothing)
                    Dim z As ResponseCreateProcess = Await CreateProcessForSSObjectAsync(xy, y)
                    ' Creation counts as failed either on a non-OK status or when no process
                    ' object came back.
                    If z.APIStatus <> EnumAPIStatus.OK Or z.ProcessObject Is Nothing Then
                        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Process cannot be created", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Else
                        Dim x2 As Boolean
                        Try
                            x2 = Await BL_UserParameterInput.GetInput(xy.Partition, y, False, Nothing)
                            ' A False result means the user declined the input, so the method
                            ' stops without any message.
                            If x2 = False Then Exit Sub
                        Catch ex As DXOperationCanceledException
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Execution has been cancelled", C_Message.InteractionLevel.TechnicalForceInteraction)
                            Exit Sub
                        End Try
                        Dim workerCustomerProcess As SDCustomerProcess = Await z.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        ' This is the same list instance that was passed to GetInput, so whatever
                        ' it holds after input is what the process receives.
                        workerCustomerProcess.InputParamaters = y
                        For Each vh In y.Where(Function(p) p.ParameterMetadata?.ParameterType = BL_USERConstants.EnumInputType.File.ToString)
                            Dim vx As Boolean = Await vh.UploadAttachment(z.ProcessObject, vh.Value)
                            ' A failed upload aborts only when the file parameter has a value, so
                            ' a blank file input is skipped rather than treated as an error.
                            If vx = False AndAlso vh.Value <> "" Then
                                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Unable to upload attachment", C_Message.InteractionLevel.TechnicalForceInteraction)
                                Exit Sub
                            End If
                        Next
                        ' Saving comes after the uploads so that the stored process object
                        ' includes its attachments before execution starts.
                        Dim vd As EnumAPIStatus = Await z.ProcessObject.Save(True)
                        If vd <> EnumAPIStatus.OK Then
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Unable to save Process Object", C_Message.InteractionLevel.TechnicalForceInteraction)
                            Exit Sub
                        End If
                        Dim vk As Boolean = Await SSAPI.ExecuteSSObjectAsync(workerCustomerProcess.MyObjectKey, Nothing)
                        If vk = True Then
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Script execution started", C_Message.InteractionLevel.TechnicalForceInteraction)
                            ' The node is repainted in both outcomes so that the tree reflects the
                            ' new process state.
                            RePaintNode(x)
                        Else
                            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Script could not be started successfully", C_Message.InteractionLevel.TechnicalForceInteraction)
                            RePaintNode(x)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Script execution failed with {ex.Message}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub

    Private Async Sub DeleteObjectsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' The action runs only for a single specific username; any other user gets no response.
        If CurrentCognitoUser.Username = "admin.user@example.com" Then
            Dim partition As String = InputBox("Partition (Active)", "", "", -1, -1)
            Dim objectType As String = InputBox("ObjectType", "", "", -1, -1)
            Try
                BusyState(True)
                Dim ls As ResponseObjectKeys = Await GetSSObjectKeyListAsync(partition, objectType, "")
                If ls.APIStatus <> EnumAPIStatus.OK Then
                    MessageBox.Show($"Error during delete ({ls.APIStatus})")
                    Exit Sub
                End If
                ' Every delete is started before any is awaited, so they run concurrently; if one
                ' throws, WhenAll faults and the Catch below reports it.
                Dim tasklist As New List(Of Task(Of EnumAPIStatus))
                For Each x In ls.ListofKeys
                    tasklist.Add(x.Delete(False))
                Next
                Dim deleteResults As EnumAPIStatus() = Await Task.WhenAll(tasklist)
                ' WhenAll keeps the order of the keys, so three successful deletes show "OK,OK,OK"
                ' followed by "Total Count: 3".
                MessageBox.Show(String.Join(",", deleteResults.Select(Function(x) x.ToString)).ToString & vbCrLf & "Total Count: " & ls.ListofKeys.Count.ToString)
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to delete object: {ex.Message}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Finally
                ' Runs on every exit path, including the early Exit Sub after a failed key lookup,
                ' so the form never stays busy.
                BusyState(False)
            End Try
        End If
    End Sub

End Class
