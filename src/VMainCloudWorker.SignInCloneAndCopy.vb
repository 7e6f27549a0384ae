' These handlers serve the customer tree's context menu and the sign-in button of the main cloud
' window. Canceling a process asks for confirmation, then sets the process to Canceling or Failed
' and saves it. Cloning copies a connection, scheduled process or version under a new name, and
' copies a version's script as well. Copying puts the selected node's object on the clipboard as
' JSON. Signing in either logs off or logs in, then SignInFollowUp rebuilds the customer list and
' restarts the main window while the form is marked busy.
Imports System.Net.Mail
Imports System.Windows
Imports OpenQA.Selenium.DevTools.V140.Runtime

Imports BririNia.DX

Partial Public Class VMainCloudWorker
    Inherits Form

    Private Async Sub CancelProcessingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CancelACloudProcessToolStripMenuItem.Click
        Dim oSelectedNode As TreeNode = Me.TreeViewCustomer.SelectedNode
        ' The handler acts only when the node's tag is an SSObjectKey of type "Process"; with no
        ' selection or any other tag, the click does nothing.
        If TypeOf oSelectedNode?.Tag Is SSObjectKey Then
            Dim oSSObjectKey As SSObjectKey = oSelectedNode.Tag
            If oSSObjectKey.ObjectType = "Process" Then
                ' Reads the process from the cloud, so the status and counts shown in the dialog
                ' are current rather than cached; it replaces the local copy, which the save below
                ' sends.
                Dim oProcess As SDCustomerProcess = Await oSSObjectKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
                Dim oNewStatus As SDCustomerProcess.EnumProcessStatus
                ' New, Submitted and Processing become Canceling. A Canceled process returns here
                ' without showing a dialog. Any other status, such as Canceling itself, is offered
                ' Failed instead.
                Select Case oProcess.StatusEnum
                    Case SDCustomerProcess.EnumProcessStatus.New_, SDCustomerProcess.EnumProcessStatus.Submitted, SDCustomerProcess.EnumProcessStatus.Processing
                        oNewStatus = SDCustomerProcess.EnumProcessStatus.Canceling
                    Case SDCustomerProcess.EnumProcessStatus.Canceled
                        Exit Sub
                    Case Else

                        oNewStatus = SDCustomerProcess.EnumProcessStatus.Failed
                End Select
                ' Button2 (No) is the default, so pressing Enter leaves the status unchanged.
                Dim oResult As DialogResult = MessageBox.Show($"Process is in ""{oProcess.Status}"" status with {oProcess.SuccessCount} successes and {oProcess.UserErrorCount} unsuccessful items and {oProcess.ErrorCount} Technical Errors {vbCrLf}Are you sure you want to change the status to ""{oNewStatus}""?", "Process Info", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
                Select Case oResult
                    Case vbYes
                        oProcess.StatusEnum = oNewStatus
                        Await oSSObjectKey.Save(True)
                    Case Else
                End Select
                ' The node is repainted after both answers, so it shows the status just read from
                ' the cloud even when nothing was saved.
                Me.RePaintNode(oSelectedNode)
            End If

        End If
    End Sub
    Private Async Sub SSAuthenticate_Click(sender As Object, e As EventArgs) Handles SSAuthenticate.Click
        Dim oIsAuthorized As Boolean = Await SSAPI.IsAuthenticated
        ' When already signed in, the click signs out, but only if ConfirmLeave approves.
        ' Otherwise it signs in. Both paths then run the same follow-up.
        If oIsAuthorized Then
            If Me.ConfirmLeave = False Then
                Me.BusyState(False)
                Exit Sub
            End If
            Call SSAPI.LogOff
        Else
            oIsAuthorized = Await SSAPI.LogIn()
        End If
        Await Me.SignInFollowUp
        DX.ScriptWorker.DXStatus.Analyze()
    End Sub
    Public Async Function SignInFollowUp() As Task(Of Boolean)
        Try
            Me.BusyState(True)
            Dim OCustomerSSObjectKey As SSObjectKey = Await SDViewCommon.InitializeCustomerList
            Me.CustomerComboBox.Invalidate()
            ' The data source is cleared before Items.Clear, because a WinForms ComboBox does not
            ' allow its Items to be changed while DataSource is bound.
            Me.CustomerComboBox.ComboBox.DataSource = Nothing
            Me.CustomerComboBox.Items.Clear()
            Me.CustomerComboBox.ComboBox.DataSource = SDViewCommon.ActiveCustomers
            Me.CustomerComboBox.ComboBox.DisplayMember = "KeyName"
            ' The returned key is selected on both the inner ComboBox and its ToolStrip wrapper.
            Me.CustomerComboBox.ComboBox.SelectedItem = OCustomerSSObjectKey
            Me.CustomerComboBox.SelectedItem = OCustomerSSObjectKey
            DX.ScriptWorker.DXStatus.Analyze()
            Await Me.SetProcessTypeFilterView()
            If Await Me.StartMainWindow Then
            End If
            DX.ScriptWorker.DXStatus.Analyze()
        Catch ex As Exception
            ' Exceptions are reported through DXStatus and not rethrown. The Finally block always
            ' clears the busy state.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally
            Me.BusyState(False)
        End Try
        ' The result is True on every path, including after a caught error.
        Return True

    End Function

    Private Async Sub CloneThisObjectAndItsScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloneThisObjectAndItsScriptToolStripMenuItem.Click
        Dim oTreeNode As TreeNode = Me.TreeViewCustomer.SelectedNode
        Dim oTreeNodeTag = oTreeNode.Tag
        Select Case True
            Case TypeOf oTreeNodeTag Is SSObjectKey
                Dim oSSObjectKey As SSObjectKey = oTreeNodeTag
                ' Connections, scheduled processes and script versions are cloned; the other types do
                ' nothing.
                Select Case oSSObjectKey.ObjectType
                    Case "PTV", "ScheduledProcess", "Connection"
                        Dim NewName = InputBox($"New {oSSObjectKey.ObjectType} Name", $"Clone {oSSObjectKey.ObjectType}", "Clone Of " & oSSObjectKey.KeyName)

                        ' A blank name stops the clone. This includes the empty string InputBox
                        ' returns on Cancel.
                        If NewName.Trim = "" Then Exit Sub
                        ' The copy stays in the source's partition. A Nothing result skips the
                        ' save, the message and the refresh.
                        Dim oNewSSObject As SSObjectKey = Await oSSObjectKey.Clone(oSSObjectKey.Partition, NewName)
                        If oNewSSObject Is Nothing = False Then
                            Await oNewSSObject.Save(False)
                            ' A version's script is a document of its own, so the copy gets the script too.
                            If oSSObjectKey.ObjectType = "PTV" Then Await SSAPI.UploadStringToS3(oNewSSObject, SDProcessTypeVersion.ConstS3ScriptObjectName, (Await SSAPI.DownloadStringFromS3(oSSObjectKey, SDProcessTypeVersion.ConstS3ScriptObjectName)).ResponseString)
                            MessageBox.Show($"New {oSSObjectKey.ObjectType} has been created!")
                            ' Restarting the main window reloads the tree so the new object shows
                            ' up.
                            Await Me.StartMainWindow()
                        End If
                    Case Else
                End Select

        End Select

    End Sub

    Private Async Sub AsObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AsObjectToolStripMenuItem.Click
        If Me.TreeViewCustomer.SelectedNode Is Nothing Then Exit Sub
        Dim oTreeNodeTag = Me.TreeViewCustomer.SelectedNode.Tag
        ' Tags that are not keys are serialized as they are. A key is first resolved to its object
        ' in CheckIfCloudChanged mode, so the clipboard gets the object's JSON rather than the
        ' key's.
        If TypeOf oTreeNodeTag Is SSObjectKey = False Then
            Clipboard.SetData(DataFormats.StringFormat, DXJSON.MSerialize(oTreeNodeTag))
        Else
            Dim oChangesSet As _SSObject = Await CType(oTreeNodeTag, SSObjectKey).MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
            Clipboard.SetData(DataFormats.StringFormat, DXJSON.MSerialize(oChangesSet))
        End If
    End Sub

    Private Async Sub SpecfificToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SpecificAssignmentToolStripMenuItem.Click
        ' Delegates to the shared assignment logic in Specific mode.
        Await AssignLogicAsync(EnumAssignType.Specific)

    End Sub



End Class
