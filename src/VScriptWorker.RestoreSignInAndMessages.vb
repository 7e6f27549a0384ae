' Menu and toolbar handlers for the script worker form. They run a group over a loop range the
' user types in, replace the open script with one loaded from a local DX file or from its cloud
' autosave, sign the user in or out, paste a clipboard object into the project tree, and open log
' and parameter views. Both restore paths end in RestoreScript, which carries the old status's
' process key over to the new script. CheckUserSession turns the window's main controls on or off
' to match the sign-in state and is run again after a login. Most handlers return early when there
' is no script or selection.
Option Strict Off
Option Explicit On

Imports DocumentFormat.OpenXml.Office2021.Excel.RichDataWebImage
Imports Azure

Partial Public Class VScriptWorker
    Inherits Form

    ''' <summary>
    ''' Asks for start and end loop indexes for the selected group, then runs its loop-override
    ''' substep. A selection that is not a BL_Group does nothing.
    ''' </summary>
    Private Async Sub Menu_RangeOnly_Click(sender As Object, e As EventArgs) Handles Menu_RangeOnly.Click
        If TypeOf SelectedItem Is BL_Group Then

            Dim aktGroup As BL_Group = SelectedItem
            Dim StartIndex As Long = aktGroup.DXstatus.CurrentRowIndex

            ' The default start is the group's current row, so current row 5 shows "5".
            Dim StartIndexasString = InputBox("Enter Start Index: ", "Starting Loop Index ", StartIndex.ToString)

            ' An end override left from an earlier run is offered again. Otherwise the default is
            ' DataRows, so 120 rows shows "120".
            Dim EndIndex As Long? = DirectCast(aktGroup.DXstatus, C_DXSTATUS_Group).LoopexecutionEndOverride
            If EndIndex Is Nothing Then
                EndIndex = aktGroup.DXstatus.DataRows
            End If

            Dim EndIndexasString = InputBox("Enter End Index: ", "Finishing Loop Index ", EndIndex.ToString)
            ' Both boxes are shown before either answer is checked. InputBox returns an empty
            ' string on Cancel, so cancelling either box exits before any override is written.
            If StartIndexasString = "" Then
                Exit Sub
            End If

            If EndIndexasString = "" Then
                Exit Sub
            End If

            Dim StartIndexAsLong As Long
            ' A non-number such as "5a" shows a message and exits, leaving the previous overrides
            ' in place.
            If Long.TryParse(StartIndexasString, StartIndexAsLong) = False Then
                MessageBox.Show("Invalid Start Index")
                Exit Sub
            End If

            Dim EndIndexAsLong As Long
            If Long.TryParse(EndIndexasString, EndIndexAsLong) = False Then
                MessageBox.Show("Invalid End Index")
                Exit Sub
            End If


            ' The overrides are written only after both values parse, so a half-entered range is
            ' never stored. Nothing here checks that start is at most end or lies within DataRows.
            DirectCast(aktGroup.DXstatus, C_DXSTATUS_Group).LoopexecutionEndOverride = EndIndexAsLong
            DirectCast(aktGroup.DXstatus, C_DXSTATUS_Group).LoopExecutionStartOverride = StartIndexAsLong

            ' The run starts only once both overrides are set on the group's status.
            Await RUNStep(SelectedItem, _BLS_StepType_Interface.EnumSubStep.LoopOverride)
        End If

    End Sub
    Private Async Sub FromLocalScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FromLocalScriptToolStripMenuItem.Click
        If MyScript Is Nothing Then Exit Sub
        Dim LocalScriptPath = V_File_Utility.OpenFileName("Restore DX File", "DX Files|*.DXT;*.DXP;*.DXS;*.DXB;*.DXBT;*.DXB~;", CScriptWorker.ScriptWorkerCurrentDirectory & "\")
        ' NZ turns Nothing into "", so a cancelled dialog and an empty path both stop here.
        If DXC.NZ(LocalScriptPath, "") = "" Then Exit Sub
        ' If loading returns Nothing, RestoreScript returns False and leaves the open script
        ' untouched.
        Await RestoreScript(Await ScriptWorker.LoadDXScriptFromFileAsync(LocalScriptPath))
    End Sub

    Private Async Sub FromCloudBackupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FromCloudBackupToolStripMenuItem.Click
        ' Without a key there is no autosave key to look up.
        If MyScript Is Nothing OrElse MyScript.MyPTVSSKey Is Nothing Then Exit Sub
        Try
            ' The cloud backup is the AutoSave version that the 20-second timer saves.
            Dim CloudBackup = Await MyScript.MyPTVSSKey.AsAutoSaveObjectKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)
            ' A missing object or an API status other than OK is reported as an error, and the
            ' open script stays as it is.
            If CloudBackup Is Nothing OrElse CloudBackup.APIStatus <> SSAPI.EnumAPIStatus.OK Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "No Cloud Backup was found for this Script Version", C_Message.InteractionLevel.TechnicalForceInteraction)
                Exit Sub
            End If
            Dim RestoredScript = Await CloudBackup.LoadScript
            ' The backup's content stays the script version that was open, so later saves go where they went before.
            If RestoredScript IsNot Nothing Then RestoredScript.MyPTVSSKey = MyScript.MyPTVSSKey
            Await RestoreScript(RestoredScript)
        Catch ex As Exception
            ' An exception from the lookup, the load or the restore is reported at abort level
            ' with the full exception text.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Unable to restore script", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try
    End Sub

    ''' <summary>
    ''' The restored script replaces the one in the window and runs on in the same process, whose
    ''' status is closed and opened again as for a new process.
    ''' </summary>
    Friend Async Function RestoreScript(RestoredScript As BL_Project) As Task(Of Boolean)
        If RestoredScript Is Nothing Then Return False
        ' The key is read before CloseAsync so the restored script's new status can open under the
        ' same process. The order is: close the old status, swap the script, then open the new
        ' status.
        Dim MyProcessKey = MyScript.DXstatus.MyDXScriptStatus.MyProcessKey
        Await MyScript.DXstatus.MyDXScriptStatus.CloseAsync
        MyScript = RestoredScript
        Await MyScript.DXstatus.MyDXScriptStatus.NewDXScriptStatusAsync(MyProcessKey)
        MyScript.LastLoadedAt = Now.ToUniversalTime
        DisplayProjectTree()
        MyScript.DXstatus.UpdateControl(CentralStatus)
        ' Clearing the selection leaves no node from the old script's tree selected.
        Await SetSelectedNode(Nothing)
        ShowTitleInformation()
        Return True
    End Function

    Private Sub InformationToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles InformationToolStripMenuItem1.Click
        If MyScript Is Nothing Then Exit Sub
        VPropertyGrid.EditMe(MyScript)
    End Sub

    ''' <summary>
    ''' Turns the split container and all eight main toolbar items on or off together, and returns
    ''' the sign-in state so callers can branch on it.
    ''' </summary>
    Private Async Function CheckUserSession() As Task(Of Boolean)
        If Await SSAPI.IsAuthenticated = False Then
            SplitContainer1.Enabled = False
            ToolStripDropDownButtonScript.Enabled = False
            ToolStripDropDownButtonProcess.Enabled = False
            ToolStripDropDownButtonObjects.Enabled = False
            ToolStripDropDownButtonParameters.Enabled = False
            ToolStripDropDownButtonMonitoring.Enabled = False
            ToolStripButtonSaveToCloudQuick.Enabled = False
            ToolStripButtonBackUpLocallyQuick.Enabled = False

            Return False

        Else
            SplitContainer1.Enabled = True
            ToolStripDropDownButtonScript.Enabled = True
            ToolStripDropDownButtonProcess.Enabled = True
            ToolStripDropDownButtonObjects.Enabled = True
            ToolStripDropDownButtonParameters.Enabled = True
            ToolStripDropDownButtonMonitoring.Enabled = True
            ToolStripButtonSaveToCloudQuick.Enabled = True
            ToolStripButtonBackUpLocallyQuick.Enabled = True
            Return True
        End If


    End Function

    ''' <summary>
    ''' Acts as a toggle. When signed in, it asks before logging off and closes the form on Yes.
    ''' When signed out, it logs in and then updates the controls.
    ''' </summary>
    Private Async Sub SSAuthenticate_Click(sender As Object, e As EventArgs) Handles ToolStripButtonSignIn.Click

        Dim MyResponse As DialogResult

        If Await SSAPI.IsAuthenticated() Then
            MyResponse = MessageBox.Show("You are currently logged into SmartData Cloud. Are you sure you want to log off? This will close the current window and you may lose changes and data as a result!", "Log Off?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

            Select Case MyResponse
                Case Is = DialogResult.Yes

                    SSAPI.LogOff()
                    ' The form closes right after logoff, and this handler does not save open
                    ' changes first.
                    Me.Close()
                Case Else


                    'Do nothing
            End Select


        Else

            Await SSAPI.LogIn()
            ' The result is not used; the call only makes the controls match whether the login
            ' succeeded.
            Await CheckUserSession()
        End If


    End Sub

    Private Async Sub InsertFromClipBoardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsertFromClipBoardToolStripMenuItem.Click

        Try
            If SelectedItem Is Nothing Then

                Exit Sub

            End If

            ' Nothing means the clipboard holds no DX object.
            Dim AktCBoard As String = getClipBoardDXObject()

            If AktCBoard Is Nothing Then
                Exit Sub

            End If

            ' The clipboard JSON wraps a type name and an XML-serialised object. Type.GetType
            ' returns Nothing for a name it cannot resolve, which ends the paste without a
            ' message.
            Dim CBDXobject As ClipBoardDXObject = DXJSON.MDeserialize(Of ClipBoardDXObject)(AktCBoard)

            If CBDXobject Is Nothing Then
                Exit Sub

            End If
            Dim ObjectTYPE As Type = Type.GetType(CBDXobject.MyTypeName)

            If ObjectTYPE Is Nothing Then
                Exit Sub
            End If


            Dim NewObject As _BL_GENERICITem_BaseClass

            NewObject = DXXML.DeSerializeDXObject_from_String(CBDXobject.MySerializedDXObject, ObjectTYPE)

            ' The tree receives the object that AddToRegistry returns, not NewObject itself.
            Dim RegistryResult As _BL_GENERICITem_BaseClass = MyScript.AddToRegistry(NewObject, BL_Project.EnumScenario.NewObject)

            DXProjectTreeView.SelectedNode = Add_new_item_to_TREE(SelectedNode, RegistryResult, True)

            Await After_UserAdded_Control(True)

            MyScript.ConfigLastChanged = Now.ToUniversalTime

            ' After a group is pasted, the whole tree is rebuilt on top of the single-node insert.
            If NewObject.TypeName = BL_Group.ConstTypeName Then
                'Neues Objectx
                DisplayProjectTree()

            End If


        Catch ex As Exception
            ' Any failure lands here, including a deserialised object that cannot be converted to
            ' _BL_GENERICITem_BaseClass, and is shown with the full exception text.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"Unable to add object: {ex.ToString}", C_Message.InteractionLevel.TechnicalForceInteraction)

        End Try
    End Sub

    Private Async Sub OnlyUserMessagesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UserMessagesToolStripMenuItem.Click
        ' The three log views differ only in the filter variant passed to ShowMe.
        Await CScriptWorker.Log.ShowMe(C_DXLog.ShowMeVariant.EndUserMessages)
    End Sub

    Private Async Sub OnlyErrorMessagesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ErrorsToolStripMenuItem.Click
        Await CScriptWorker.Log.ShowMe(C_DXLog.ShowMeVariant.ErrorMessages)
    End Sub

    Private Async Sub AllUserMessagesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AllToolStripMenuItem.Click
        Await CScriptWorker.Log.ShowMe(C_DXLog.ShowMeVariant.AllMessages)
    End Sub

    Private Async Sub DisplayParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DisplayParametersToolStripMenuItem.Click
        ' Connection parameters come first, followed by user constants, in one list. The list is
        ' passed with the local process's partition and the script's status.
        Await BL_UserParameterInput.GetInput(MyScript.MyLocalProcess.MyProcessKey.Partition, (From c As BL_USERConstants In MyScript.ConnectionParameters Select c).Concat(From UC As BL_USERConstants In MyScript.UserConstants Select UC).ToList, True, MyScript.DXstatus)
    End Sub


End Class
