' Event handlers on the script worker form drive the loaded script (MyScript). A timer refreshes
' the title and, when the script asks for a temporary backup, saves an autosave version to the
' cloud and then a local backup. Menu items run the whole script, prompt for parameters, reset
' only the selected item's status, or create a new process under the root process and relink the
' script's status to it. Errors are logged to ScriptWorker.DXStatus rather than rethrown.
' Parameter entry and new-process creation set UseWaitCursor and clear it in Finally.
Imports System.Threading

Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Graph.Models.Security
Imports Microsoft.Graph.Reports.GetTeamsTeamActivityDetailWithPeriod
Imports Microsoft.SqlServer.Management.SqlParser.Parser
Imports static_vb
Imports System.Data.Common
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports SmartDataCore
Imports static_vb.ReorderTime

Imports System.Text.Json
Imports static_vb.DX

Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form

#Region "Process Started Menu Options"

    Private Async Sub OnlyStatusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OnlyStatusToolStripMenuItem.Click
        If Me.SelectedItem Is Nothing Then Exit Sub
        ' Only the status of the selected item is reset, and then the configuration form is shown
        ' again.
        Await Me.SelectedItem.DXstatus.Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)

        Await ShowConfigForm()
    End Sub
    Private Async Sub TaskRefreshTimer_Tick(sender As Object, e As EventArgs) Handles TaskRefreshTimer.Tick
        Try
            ' The tick can fire before any script is loaded, so it does nothing until one is.
            If MyScript Is Nothing Then Exit Sub
            ShowTitleInformation()
            'NOV2024: Auto-Save if CloudSave
            If MyScript.ShouldSaveTemporaryBackup Then
                ' The cloud save runs first; if it throws, the local temporary backup below is
                ' skipped because both are in the same Try.
                Dim NewProcess = Await SDProcessTypeVersion.SaveScriptToCloud(MyScript, SDProcessTypeVersion.SaveType.AutoSave, "AutoSave", Nothing)
                ScriptWorker.SaveScriptLocally(MyScript, CScriptWorker.DXFileTypeOption.TemporaryBackup, False)
            End If
        Catch ex As Exception
            ' Autosave errors are logged as silent warnings, so the timer keeps ticking and the
            ' user is not interrupted.
            ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, String.Format("Error autosaving Script Version {0}", ex.ToString), ex, C_Message.InteractionLevel.TechnicalSilent)
        End Try

    End Sub

#Region "Process Menu Options"

    Private Async Sub MENU_Process_New_Click(sender As Object, e As EventArgs) Handles NewToolStripMenuItem.Click
        Await NewProcess()
    End Sub
    Private Async Sub MENU_Process_Play_Click(sender As Object, e As EventArgs) Handles RunToolStripMenuItem.Click
        Await ExecuteScript(False)
    End Sub
    Private Async Sub MENU_ProcessEnterParameters_Click_1(sender As Object, e As EventArgs) Handles EnterParametersToolStripMenuItem.Click, ToolStripMenuItem_EnterParameters.Click
        If MyScript Is Nothing Then Exit Sub
        Try
            UseWaitCursor = True
            ' Connection parameters followed by user constants are passed as one list, scoped to
            ' the partition of the local process key.
            Await BL_UserParameterInput.GetInput(
                MyScript.MyLocalProcess.MyProcessKey.Partition,
                MyScript.ConnectionParameters.Concat(MyScript.UserConstants).ToList,
                False, MyScript.DXstatus)
        Catch ex As DXOperationCanceledException
            ' Only cancellation is caught here; any other exception leaves the handler after
            ' Finally clears the wait cursor.
            ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Manual Parameter Entry was cancelled", C_Message.InteractionLevel.TechnicalSilent)
        Finally
            UseWaitCursor = False
        End Try
        ' The title is refreshed after both completed and cancelled entry.
        ShowTitleInformation()

    End Sub

#End Region
#End Region


#Region "Execute"

    Private Async Function NewProcess() As Task(Of Boolean)
        Try
            UseWaitCursor = True
            ' Without a process key there is no execution context to create under; a missing
            ' MyScript lands in the Catch and also returns False.
            If MyScript.MyLocalProcess.MyProcessKey Is Nothing Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to create New Process as no execution context is found", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            End If
            Dim MyRootProcess = Await MyScript.MyProcess
            Dim MyRootProcessKey = MyRootProcess.ExecutingObjectSSObjectKey
            Dim MyProcessKey As SSObjectKey
            ' The new process is created from the root process's executing object key.
            MyProcessKey = Await SDCustomerProcess.CreateProcess(MyRootProcessKey, Nothing)
            If MyProcessKey Is Nothing Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to create New Process", C_Message.InteractionLevel.TechnicalForceInteraction)
                Return False
            Else
                ' The new key is saved before the script status is closed and relinked to it.
                Dim Success As SSAPI.EnumAPIStatus = Await MyProcessKey.Save(False)
                If Not Await MyScript.DXstatus.MyDXScriptStatus.CloseAsync Then
                    'JAN2025 OnNewProcess prompts for Closing DxStatus form
                End If
                'Set the Script DXStatus to link to the New DXStatus
                'This is only required when creating a New Process in a SDWin session
                Return Await MyScript.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(MyProcessKey)
            End If
        Catch ex As Exception
            ' The short message goes in the text and the full exception detail is passed
            ' separately.
            ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("Unable to create New Process - {0}", ex.Message), ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return False
        Finally
            UseWaitCursor = False
        End Try
    End Function

    Private Async Function ExecuteScript(AskForParameters As Boolean) As Task(Of Boolean)
        Try
            ' All substeps of the script are run, and RUNStep's result is returned unchanged.
            If Await RUNStep(MyScript, _BLS_StepType_Interface.EnumSubStep.All) Then
                Return True
            Else
                Return False
            End If
        Catch ex As DXOperationCanceledException
            ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Script execution cancelled", C_Message.InteractionLevel.TechnicalSilent)
        Catch ex As Exception
            ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to execute script", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        ' Reached only after one of the exceptions above has been logged.
        Return False
    End Function

#End Region

End Class
