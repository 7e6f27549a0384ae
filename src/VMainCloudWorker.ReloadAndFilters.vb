' Menu and combo-box handlers for the main cloud worker form. They remove the internal database
' server instance, reload a tree node's object, compare an object's local and cloud JSON, and set
' the customer and user filters. Long-running work is wrapped in BusyState(True) and
' BusyState(False), with the reset in a Finally block so it also runs on early returns and errors.
' The filter handlers rebuild the window through StartMainWindow only when they are raised with a
' sender.
Option Strict On

Imports BririNia.DX
Imports System.Collections.Concurrent
Imports System.Threading.Tasks.Task

Partial Public Class VMainCloudWorker
    Inherits Form


    Private Async Sub ToolStripMenuItemDeleteSQLServerInstance_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDeleteSQLServerInstance.Click
        ' Only a Yes answer continues; any other answer returns before the busy state is set.
        If MessageBox.Show($"Are you sure you want To remove the Internal Database Server Instance {ScriptWorker.SQLInstanceName} With all its Databases?", "Remove Internal Database Server Instance", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbYes Then
        Else
            Return
        End If

        Try
            BusyState(True)
            Dim databasesRemoved As Boolean = Await BLC_SQLLocalDB.RemoveDXSQlServerDatabases()
            If Not databasesRemoved Then
                ' Of the YesNoCancel answers, only Yes continues past a failed database removal;
                ' the Finally block still clears the busy state.
                If MessageBox.Show("Unable To delete databases! Would you still Like To remove the current DX instance anyway? ", "Failure", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) <> vbYes Then
                    Return
                End If
            End If
            ' Instance removal runs after the databases were removed or after the user chose to go
            ' on without them, and the outcome is only reported through DXStatus.
            Dim dr As Boolean = Await BLC_SQLLocalDB.RemoveDXSQlServerInstance()
            If Not dr Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable To remove instance {ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
            Else
                ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Successfully removed instance {ScriptWorker.SQLInstanceName}", C_Message.InteractionLevel.TechnicalForceInteraction)
            End If
        Catch ex As Exception
            ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable To remove instance {ScriptWorker.SQLInstanceName}", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
        Finally
            BusyState(False)
        End Try
    End Sub

    Private Async Sub ReloadObjectFromTheCloudToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReloadObjectFromTheCloudToolStripMenuItem.Click
        ' The Boolean from ReloadNode is not used here; the user sees the outcome only through its
        ' prompts and the refreshed tree.
        Await ReloadNode(TreeViewCustomer.SelectedNode)
    End Sub

    ''' <summary>
    ''' Returns False for a missing node, a new object, a declined prompt or an error. Nodes whose
    ''' Tag is not an SSObjectKey skip the discard but are still refreshed.
    ''' </summary>
    Private Async Function ReloadNode(TN As TreeNode) As Task(Of Boolean)
        If TN Is Nothing Then
            Return False
        End If
        Try
            BusyState(True)
            If TN IsNot Nothing AndAlso TN.Tag IsNot Nothing AndAlso TypeOf (TN.Tag) Is SSObjectKey Then
                Dim k As SSObjectKey = CType(TN.Tag, SSObjectKey)
                ' KeyOnly, NoChange and ChangedInCloud have empty branches, so they reach the
                ' discard with no prompt. Only the locally changed and error states ask for
                ' confirmation first.
                Select Case k.Dirty
                    Case SSObjectKey.SSObjectDirtyStatus.NewObject
                        MessageBox.Show("Cannot reload a New Object")
                        Return False
                    Case SSObjectKey.SSObjectDirtyStatus.ChangedLocally,
                        SSObjectKey.SSObjectDirtyStatus.ChangedLocallyandInCloud,
                        SSObjectKey.SSObjectDirtyStatus.ErrorStatus
                        If MessageBox.Show("You will lose the changes you made, are you sure you want To reload this Object?", "Changes may be lost", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3) <> vbYes Then
                            Return False
                        End If
                    Case SSObjectKey.SSObjectDirtyStatus.KeyOnly
                    Case SSObjectKey.SSObjectDirtyStatus.NoChange
                    Case SSObjectKey.SSObjectDirtyStatus.ChangedInCloud
                End Select
                k.DiscardMySSObject(SSObjectKey.EnumCloudReplicationDiscardAction.DiscardLocal)
            End If
            ' The node is unchecked and rebuilt. Then each direct child is unchecked, collapsed
            ' and rebuilt one at a time, each awaited before the next.
            TN.Checked = False

            Await FinishAddedNodeRecursive(TN, False)
            For Each x As TreeNode In TN.Nodes
                x.Checked = False
                x.Collapse()
                Await FinishAddedNodeRecursive(x, False)
            Next
        Catch ex As Exception
            ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Internal Error", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        Finally
            ' Runs on every exit path, including the Return False after a declined prompt or an
            ' exception.
            BusyState(False)
        End Try
        Return True
    End Function

    Private Async Sub ShowDifferencesBetweenLocalAndCloudToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowDifferencesBetweenLocalAndCloudToolStripMenuItem.Click

        Try
            Dim sk As SSObjectKey
            Dim TN As TreeNode = TreeViewCustomer.SelectedNode
            If TN Is Nothing OrElse TN.Tag Is Nothing OrElse TypeOf TN.Tag IsNot SSObjectKey Then
                MessageBox.Show("You can only compare TorvaVio Objects")
                Exit Sub
            End If
            sk = CType(TN.Tag, SSObjectKey)
            Dim s As _SSObject
            Dim sb As String
            Dim sa As String
            ' The cloud copy is fetched first into sb and the local copy into sa. Both are
            ' serialized to JSON strings so CompareRecursive and the plain string check below work
            ' on the same text.
            s = Await sk.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)
            sb = DXJSON.SerializeToJSON(s)

            s = Await sk.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
            sa = DXJSON.SerializeToJSON(s)

            ' The local side is labelled with the key name plus " Local" and the cloud side with
            ' "Cloud:". Each difference becomes one "key  value" line.
            Dim diffs As List(Of KeyValuePair(Of String, String)) = DXJSON.CompareRecursive(sk.KeyName & " Local", sa, "Cloud:", sb)
            Dim sr As String = String.Join(vbCrLf, diffs.Select(Function(x) x.Key & "  " & x.Value))
            If String.IsNullOrEmpty(sr) Then
                ' An empty difference list can still come with unequal JSON text. That case is
                ' reported as minor differences, and only byte-equal JSON reports a complete
                ' match.
                sr = "Objects are identical " + $"{If(sb <> sa, "<Minor differences exist, but may not affect functionaility>", "<Complete Match>")}"
            End If
            NiceTextEditorForm.ShowMe(sr, "Compare Local(A) to Cloud(B)", True, New DXLanguageRawText, Nothing)
        Catch ex As Exception
            ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to compare scripts " + ex.ToString, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub

    Private Async Sub CustomerComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        SDViewCommon.CurrentCustomer = CType(CustomerComboBox.SelectedItem, SSObjectKey)
        ' The choice is saved only for a real customer with a KeyStatus, so the all-customers
        ' entry is never remembered as the last customer.
        If Not SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) And SDViewCommon.CurrentCustomer.KeyStatus IsNot Nothing Then
            My.Settings.LastCustomerKey = SDViewCommon.CurrentCustomer.ToKeyString()
        End If
        ' A Nothing sender lets code set the customer without rebuilding the main window.
        If (CurrentView IsNot Nothing And sender IsNot Nothing) Then
            Await StartMainWindow()
        End If
    End Sub

    Private Async Sub MineCombobox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If CurrentView Is Nothing Then
            Return
        End If
        Dim ss As String = CType(MineCombobox.SelectedItem, CBI).ComboName
        If ss = Const_ComboMine.ComboName Then
            ' With no signed-in user, the ?. operator gives Nothing, which is the same filter as
            ' the no-user entry.
            CurrentView.FilterUser = SSAPI.CurrentCognitoUser?.Username
        ElseIf ss = Const_ComboNoUser.ComboName Then
            CurrentView.FilterUser = Nothing
        ElseIf ss = Const_ComboByUser.ComboName Then
            Dim u As String = InputBox("Owned Or changed by User (Or Users separated by comma)", "User(s)")
            ' A blank answer, or Cancel, which InputBox returns as an empty string, resets the
            ' selection to Mine and reruns this handler with the same sender.
            If u = "" Then
                MineCombobox.SelectedItem = Const_ComboMine
                MineCombobox_SelectedIndexChanged(sender, e)
                Return
            End If
            ' Entries are trimmed and joined again, so " a , b" is stored as "a,b".
            CurrentView.FilterUser = String.Join(",", u.Split(","c).Select(Function(x) x.Trim))
        ElseIf ss = Const_ComboSmartDataProd.ComboName Then
            CurrentView.FilterUser = "TorvaVioProd"
        ElseIf ss = Const_ComboSmartDataScheduler.ComboName Then
            CurrentView.FilterUser = "TorvaVioScheduler"
        End If
        ' As with the customer combo, a Nothing sender applies the filter without restarting the
        ' main window.
        If sender IsNot Nothing Then
            Await StartMainWindow()
        End If
    End Sub


End Class
