' Code for the script editor form that compares the open script (MyScript) with another copy and
' saves it to the cloud. A comparison either fetches the version assigned to the script's process
' in the cloud or loads a script file from this device. Both sides are turned into JSON and diffed
' recursively, entries under /myPTVSSKey are dropped, and the result is shown in a text editor
' window. The save handlers must pass CheckScriptForSave, then call SaveScriptToCloud and refresh
' the title when a result comes back. Creating a new script saves a new SDProcessTypeM record
' first, then saves the version under that record's key.
#Region "Imports"
Imports System.Windows.Forms

#End Region

Partial Public Class VScriptWorker
    Inherits System.Windows.Forms.Form

#Region "Compare Scripts"

    Private Async Sub ToAssignedVersionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToAssignedVersionToolStripMenuItem.Click
        ' The window title below calls MyPTVSSKey.ToString, so a script with no version key is
        ' skipped without any message.
        If MyScript.MyPTVSSKey Is Nothing Then Exit Sub

        Try
            'Get Cloud ssObjectKey
            Dim cProcess = Await MyScript.MyProcess()
            ' With no executing object there is no assigned version to look up, so the user is
            ' told and nothing is compared.
            If cProcess.ExecutingObjectSSObjectKey Is Nothing Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to compare scripts as the current process does not have an assigned Executing Object ", C_Message.InteractionLevel.TechnicalForceInteraction)
                Exit Sub
            End If

            ' Both lookups are cloud-only: first the version key is read from the executing
            ' object, then the version object itself, so the diff is against what the cloud holds.
            Dim cloudSSObjectKey = Await SDProcessTypeVersion.GetPTVFromProcessExecutionObject(cProcess.ExecutingObjectSSObjectKey, SSObjectKey.EnumRetrievalMode.CloudOnly)
            Dim cloudPTV = Await cloudSSObjectKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)
            If cloudPTV Is Nothing Then Throw New Exception("Unable to read cloud object")

#Region "Script"
            ' The cloud side is compared in its decompressed JSON form; Nothing here means it
            ' could not be read, and a message box is shown instead of a status entry.
            Dim currentScriptJSON = Await cloudPTV.GetDeCompressedJSONScript()
            If currentScriptJSON Is Nothing Then
                MessageBox.Show("Cannot access Script in the Cloud! Check the logs.")
                Exit Sub
            End If
#End Region


            'Compare
            Dim thisVersionJSON = DXJSON.MSerialize(MyScript)
            Dim changes = DXJSON.CompareRecursive("This Version", thisVersionJSON, "Assigned Cloud Version", currentScriptJSON)
            ' The script's own version-key path is removed from the result, so only other
            ' differences are listed.
            changes.RemoveAll(Function(x) x.Key.StartsWith("/myPTVSSKey"))
            ' Each change becomes one "key:  value" line, so two changes give two lines joined by
            ' CRLF; an empty list joins to "", which is replaced by the "identical" text.
            Dim output = String.Join(vbCrLf, changes.Select(Function(x) $"{x.Key}:  {x.Value}"))
            If String.IsNullOrEmpty(output) Then output = $"Versions are identical"
            NiceTextEditorForm.ShowMe(output, $"Compare This Script Version({MyScript.MyPTVSSKey.ToString()}) to the Assigned Executing Version in the Cloud({cloudSSObjectKey.ToString()})", True, New DXLanguageRawText(), Nothing)
        Catch ex As Exception
            ' Any failure ends here, including the "Unable to read cloud object" exception thrown
            ' above; it is logged at abort level with the full exception text.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to compare scripts: {ex.ToString}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try

    End Sub

    Private Async Sub CompareToLocalScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CompareToLocalScriptToolStripMenuItem.Click
        If MyScript Is Nothing Then Exit Sub
        ' The filter lists the DX script extensions and the dialog opens in the worker's current
        ' directory; NZ turns a cancelled dialog into "", which exits.
        Dim LocalScriptPath = V_File_Utility.OpenFileName("Compare with DX File", "DX Files|*.DXT;*.DXP;*.DXS;*.DXB;*.DXBT;*.DXB~;", CScriptWorker.ScriptWorkerCurrentDirectory & "\")
        If DXC.NZ(LocalScriptPath, "") = "" Then Exit Sub
        Await CompareToLocalScript(LocalScriptPath)
    End Sub

    ''' <summary>
    ''' Compares this script with a script file on this device as the cloud comparisons do: both as
    ''' JSON, differences under the script's own version key left out.
    ''' </summary>
    Friend Async Function CompareToLocalScript(LocalScriptPath As String) As Task
        Try
            ' If loading returns Nothing the function ends silently; both scripts are serialized
            ' the same way, so like is compared with like.
            Dim LocalScript = Await ScriptWorker.LoadDXScriptFromFileAsync(LocalScriptPath)
            If LocalScript Is Nothing Then Exit Function
            Dim changes = DXJSON.CompareRecursive("This Version", DXJSON.MSerialize(MyScript), "Script on this Device", DXJSON.MSerialize(LocalScript))
            changes.RemoveAll(Function(x) x.Key.StartsWith("/myPTVSSKey"))
            Dim output = String.Join(vbCrLf, changes.Select(Function(x) $"{x.Key}:  {x.Value}"))
            If String.IsNullOrEmpty(output) Then output = $"Versions are identical"
            NiceTextEditorForm.ShowMe(output, $"Compare This Script Version to the Script on this Device ({LocalScriptPath})", True, New DXLanguageRawText(), Nothing)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to compare scripts: {ex.ToString}", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Function
#End Region

    Private Async Sub QuickSaveToCloud_Click(sender As Object, e As EventArgs) Handles ToolStripButtonSaveToCloudQuick.Click
        ' A quick save passes Nothing for both the title and the parent key.
        If Not Me.CheckScriptForSave(True) Then Exit Sub
        Dim result = Await SDProcessTypeVersion.SaveScriptToCloud(MyScript, SDProcessTypeVersion.SaveType.SaveDefaultVersion, Nothing, Nothing)
        If result IsNot Nothing Then Me.ShowTitleInformation()
    End Sub

    Private Async Sub SaveToCloud_Click(sender As Object, e As EventArgs) Handles SavetoCloudToolStripMenuItem.Click
        If Not Me.CheckScriptForSave(True) Then Exit Sub
        ' The title defaults to the script's object name; an empty entry, as InputBox gives on
        ' Cancel, stops the save.
        Dim msg = InputBox("Enter a title for this Version", "Save Script Version", MyScript.ObjectName)
        If msg = "" Then Exit Sub
        Dim result = Await SDProcessTypeVersion.SaveScriptToCloud(MyScript, SDProcessTypeVersion.SaveType.SaveDefaultVersion, msg, Nothing)
        If result IsNot Nothing Then Me.ShowTitleInformation()
    End Sub

    ''' <summary>
    ''' Same steps as SaveToCloud_Click, except that the version is saved as a non-default version.
    ''' </summary>
    Private Async Sub DoNotUpdateToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If Not Me.CheckScriptForSave(True) Then Exit Sub
        Dim msg = InputBox("Enter a title for this Version", "Save Script Version", MyScript.ObjectName)
        If msg = "" Then Exit Sub
        Dim result = Await SDProcessTypeVersion.SaveScriptToCloud(MyScript, SDProcessTypeVersion.SaveType.SaveNonDefaultVersion, msg, Nothing)
        If result IsNot Nothing Then Me.ShowTitleInformation()
    End Sub

    Private Async Sub CreateNewScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateNewMainScriptToolStripMenuItem.Click
        Try
            ' This check is passed False, unlike the other save handlers, which pass True.
            If Not Me.CheckScriptForSave(False) Then Exit Sub
            Dim msg = InputBox("New SmartData Script Name (or leave empty to cancel)")
            ' Trim makes a name of spaces count as a cancel.
            If DXC.NZ(msg, "").Trim = "" Then Exit Sub
            Dim mNew = New SDProcessTypeM
            mNew.Name = msg
            ' The timestamp is stored in UTC, and the owner and last modifier are the signed-in
            ' Cognito user.
            mNew.LastModifiedAt = Now.ToUniversalTime
            mNew.Owner = SSAPI.CurrentCognitoUser.Username
            mNew.LastModifiedBy = SSAPI.CurrentCognitoUser.Username
            mNew.StatusEnum = _SSObject.EnumGenericStatus.Active
            Dim mNewSave As SDProcessTypeM = mNew
            Dim sskey = SSObjectKey.NewObjectKey(mNewSave, Nothing)
            ' The new record is saved before any version; a status other than OK stops here, so no
            ' version is written without its parent record.
            Dim apistatus = Await sskey.Save(False)
            If apistatus <> SSAPI.EnumAPIStatus.OK Then
                MessageBox.Show("Unable to Create SmartData Script " & apistatus.ToString)
                Exit Sub
            End If
            ' The version is saved as the default under the new key, using the script name as its
            ' title.
            Dim result = Await SDProcessTypeVersion.SaveScriptToCloud(MyScript, SDProcessTypeVersion.SaveType.SaveDefaultVersion, msg, sskey)
            If result Is Nothing Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to save SmartData Script", C_Message.InteractionLevel.TechnicalSilent)
                Exit Sub
            End If
            'back into screen
            MyScript.MyPTVSSKey = result.MyObjectKey
            Me.ShowTitleInformation()
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to create new script", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub

End Class
