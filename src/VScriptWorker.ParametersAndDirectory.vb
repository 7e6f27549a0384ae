' Menu handlers that let the user reset script parameters from the stored customer process and
' change the working directory, then refresh the window's title, directory view and config form.
' Both reset handlers load the process by key, from local or cloud, and differ only in the Boolean
' passed to ResetParameters.
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports Renci.SshNet
Imports BririNia.CXElements
Imports BririNia.DataLoader
Imports System.Windows.Forms

Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form



    Private Async Sub InitializeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemResetFromExecutionObject.Click 'get status back from database saved status object
        Await MyScript.DXstatus.MyDXScriptStatus.ResetParameters(Await MyScript.DXstatus.MyDXScriptStatus.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud), True)
        ShowTitleInformation()
    End Sub ' reset parameters from execution object
    Private Async Sub ResetParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetParametersToolStripMenuItem.Click
        Await MyScript.DXstatus.MyDXScriptStatus.ResetParameters(Await MyScript.DXstatus.MyDXScriptStatus.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud), False)
        ShowTitleInformation()
    End Sub 'reset all parameters

    Private Async Sub ChangeWorkingDirectoryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripButton_changedirectory.Click

        Dim DefaultDirectory As String
        ' The script's own directory is offered only if it is set, lies under the application main
        ' directory (ignoring case) and still exists; otherwise the CScriptWorker current
        ' directory is the starting point.
        If MyScript IsNot Nothing AndAlso MyScript.MainDirectory IsNot Nothing AndAlso MyScript.MainDirectory.StartsWith(DX.ApplicationMainDirectory, StringComparison.InvariantCultureIgnoreCase) AndAlso IO.Directory.Exists(MyScript.MainDirectory) Then
            DefaultDirectory = MyScript.MainDirectory
        Else
            DefaultDirectory = CScriptWorker.ScriptWorkerCurrentDirectory
        End If
        Dim NewDirectory As String = V_File_Utility.LocateDirectory("Main Process Directory", DefaultDirectory)
        ' An empty result leaves both directories unchanged, but the displays below are still
        ' refreshed.
        If NewDirectory <> "" Then
            CScriptWorker.ScriptWorkerCurrentDirectory = NewDirectory
            If MyScript IsNot Nothing Then MyScript.MainDirectory = NewDirectory
        End If
        ShowTitleInformation()
        ShowDirectorySmart()
        Await ShowConfigForm()

    End Sub
End Class
