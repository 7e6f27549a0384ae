Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing

<CollectionDefinition("Script window", DisableParallelization:=True)>
Public Class ScriptWindowCollection
End Class

''' <summary>
''' The script window's jobs (VScriptWorker), each through the window's own menu items and the classes
''' behind them: the window is opened on a script as a protocol URL opens it
''' (CScriptWorker.GetScriptFromExecutionParametersAsync, signed in against the cloud stand-in), its menu
''' items are clicked, and the dialogs they open are answered or closed. The window keeps its script in a
''' Shared field, so these tests run alone.
''' </summary>
<Collection("Script window")>
Public Class ScriptWindowTests
    Implements IDisposable

    Private Const OrgKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"
    Private Const PTMKey As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05"

    Private Window As VScriptWorker
    Private ReadOnly PreviousContext As SynchronizationContext = SynchronizationContext.Current

    Public Sub New()
        Assert.True(SignInToCloud())
        ' A run without a user at the screen: the program's own messages that would ask (MessageBox)
        ' are only logged. The dialogs the window opens itself are answered below.
        DX.InitialGlobalExecutionParameters.Background = True
        ' The window's Async handlers continue on this thread, as on the program's UI thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        DialogWatcher.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DialogWatcher.Stop()
        Watchdog.Dispose()
        If Window IsNot Nothing Then
            Window.TaskRefreshTimer.Enabled = False
            Window.Hide()
            Window.Dispose()
        End If
        VScriptWorker.MyScript = Nothing
        DX.MainForm = Nothing
        SynchronizationContext.SetSynchronizationContext(PreviousContext)
    End Sub

#Region "Driving the window"

    ''' <summary>
    ''' Answers the dialogs the window opens while this thread pumps messages: each answer in turn is
    ''' the text for an InputBox (its OK button is pressed; "" cancels it) or the caption of the button to
    ''' press on a message box. Without an answer the dialog is closed. Every dialog's title and text is
    ''' kept in Dialogs.
    ''' </summary>
    Private WithEvents DialogWatcher As New System.Windows.Forms.Timer With {.Interval = 50}
    Private ReadOnly Answers As New Queue(Of String)
    ' Under Mono a timer does not tick again while its own tick runs: dialogs opened from a dialog being
    ' worked in are answered by this second one.
    Private WithEvents NestedWatcher As New System.Windows.Forms.Timer With {.Interval = 50}
    Private ReadOnly Dialogs As New List(Of String)
    Private OnDialog As Action(Of Form)

    Private ReadOnly Handled As New HashSet(Of Form)

    Private Sub DialogWatcher_Tick(sender As Object, e As EventArgs) Handles DialogWatcher.Tick, NestedWatcher.Tick
        ' The topmost dialog only; one that is being worked in (below a dialog it opened) is left alone.
        Dim Dialog = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.Visible)
        If Dialog Is Nothing OrElse Not Handled.Add(Dialog) Then Exit Sub
        Dim Text = If(TypeOf Dialog Is NiceTextEditorForm, DirectCast(Dialog, NiceTextEditorForm).textbox.Text,
                   If(TypeOf Dialog Is V_DXCollections, String.Join(", ", Listed(DirectCast(Dialog, V_DXCollections))),
                   If(Dialog.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(Dialog),
                   String.Join(" ", Dialog.Controls.OfType(Of Label).Select(Function(x) x.Text)))))
        Dialogs.Add($"{Dialog.Text}: {Text}")
        If OnDialog IsNot Nothing Then
            OnDialog(Dialog)
        ElseIf Answers.Count > 0 Then
            Dim Answer = Answers.Dequeue
            Dim Input = Dialog.Controls.OfType(Of TextBox).FirstOrDefault
            If Input IsNot Nothing Then Input.Text = Answer
            Dim Button = Dialog.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text = If(Input IsNot Nothing, If(Answer = "", "Cancel", "OK"), Answer))
            If Button IsNot Nothing Then Button.PerformClick()
        End If
        If Dialog.Visible Then Dialog.Close()
    End Sub

    ''' <summary>
    ''' Closes every dialog left open after a test failed inside one, so a failure never hangs the run.
    ''' </summary>
    Private ReadOnly Watchdog As New Threading.Timer(Sub() CloseStuckDialogs(), Nothing, 90000, 30000)

    Private Shared Sub CloseStuckDialogs()
        For Each Dialog In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
            Dialog.BeginInvoke(New Action(Sub() Dialog.Close()))
        Next
    End Sub

    ''' <summary>
    ''' Pumps this thread's messages (the window's continuations, timers and dialogs) until Done.
    ''' </summary>
    Private Sub PumpUntil(Done As Func(Of Boolean), Optional Seconds As Integer = 60)
        Dim Until = Date.UtcNow.AddSeconds(Seconds)
        Do Until Done()
            If Date.UtcNow > Until Then Throw New TimeoutException($"The window did not finish in time. Dialogs: {String.Join(" | ", Dialogs)} Messages: {Messages(DX.ScriptWorker)} Script: {If(VScriptWorker.MyScript Is Nothing, "", Messages(VScriptWorker.MyScript))} Tasks: {DX.Count}")
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    Private Function Pump(Of T)(Work As Task(Of T)) As T
        PumpUntil(Function() Work.IsCompleted)
        Return Work.GetAwaiter.GetResult()
    End Function

    Private Sub Pump(Work As Task)
        PumpUntil(Function() Work.IsCompleted)
        Work.GetAwaiter.GetResult()
    End Sub

    ''' <summary>
    ''' Clicks a menu item of the window and pumps until Done, answering its dialogs in turn.
    ''' </summary>
    Private Function ClickForDialog(Item As ToolStripItem) As String
        Dim Before = Dialogs.Count
        Click(Item, Function() Dialogs.Count > Before)
        Return Dialogs(Before)
    End Function

    Private Sub Click(Item As ToolStripItem, Done As Func(Of Boolean), ParamArray DialogAnswers() As String)
        For Each Answer In DialogAnswers
            Answers.Enqueue(Answer)
        Next
        Item.PerformClick()
        PumpUntil(Function() Done() AndAlso Answers.Count = 0)
    End Sub

    ''' <summary>
    ''' Opens the script window as DX.TorvaVioEntry does for a protocol URL: the script comes from the
    ''' execution parameters, then the window is shown and loads it.
    ''' </summary>
    Private Function OpenWindow(EP As ExecutionParameters) As VScriptWorker
        VScriptWorker.MyScript = Pump(DX.ScriptWorker.GetScriptFromExecutionParametersAsync(EP))
        Assert.True(VScriptWorker.MyScript IsNot Nothing, Messages(DX.ScriptWorker))
        Window = New VScriptWorker
        DX.MainForm = Window
        Window.Show()
        PumpUntil(Function() Window.DXProjectTreeView.Nodes.Count > 0 AndAlso Window.ConfigForm IsNot Nothing)
        Return Window
    End Function

    Private Function OpenLocalScript(ScriptPath As String) As VScriptWorker
        Return OpenWindow(New ExecutionParameters With {.LocalScript = ScriptPath, .CustomerSSObjectKeyString = OrgKey, .ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut})
    End Function

    Private Function OpenNewScript() As VScriptWorker
        Return OpenWindow(New ExecutionParameters With {.CustomerSSObjectKeyString = OrgKey, .ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut})
    End Function

    Private Function OpenCloudScript() As VScriptWorker
        Return OpenWindow(New ExecutionParameters With {.ExecutingSSObjectKeyString = PTMKey, .CustomerSSObjectKeyString = OrgKey, .ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut})
    End Function

    Private Function Node(Name As String) As TreeNode
        Return AllNodes(Window.DXProjectTreeView.Nodes).Single(Function(x) DirectCast(x.Tag, _BL_GENERICITem_BaseClass).ObjectName = Name)
    End Function

    Private Shared Function AllNodes(Nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Return Nodes.Cast(Of TreeNode).SelectMany(Function(x) {x}.Concat(AllNodes(x.Nodes)))
    End Function

    ''' <summary>
    ''' Selects a node of the step tree as a mouse click on it does.
    ''' </summary>
    Private Sub SelectNode(TreeNode As TreeNode)
        Pump(Window.SetSelectedNode(TreeNode))
        Window.DisplayHideMenuOptions()
    End Sub

    ''' <summary>
    ''' Adds a step through the Add New menu under the selected node, naming it in the rename prompt
    ''' that follows.
    ''' </summary>
    Private Function AddStep(Item As ToolStripItem, Under As TreeNode, Name As String) As _BL_GENERICITem_BaseClass
        SelectNode(Under)
        Dim Before = VScriptWorker.MyScript.DXObjects.Count
        Click(Item, Function() VScriptWorker.MyScript.ObjectExists(DirectCast(Window.DXProjectTreeView.SelectedNode?.Tag, _BL_GENERICITem_BaseClass)) AndAlso DirectCast(Window.DXProjectTreeView.SelectedNode.Tag, _BL_GENERICITem_BaseClass).ObjectName = Name, Name)
        Return DirectCast(Node(Name).Tag, _BL_GENERICITem_BaseClass)
    End Function

    Private Shared Function Messages(DXO As Object) As String
        Return String.Join(vbLf, CType(If(TypeOf DXO Is CScriptWorker, DXO.DXStatus, DXO.DXstatus), C_DXSTATUS_BaseClass).MyMessages.Select(Function(m) $"{m.Severity} {m.MessageText} {m.TechnicalDetail}"))
    End Function

    ''' <summary>
    ''' Each registered object of a script as JSON, by its registry key.
    ''' </summary>
    Private Shared Function ObjectsAsJson(Script As BL_Project) As Dictionary(Of String, String)
        Return Script.DXObjects.ToDictionary(Function(x) x.Key, Function(x) x.Value.GetType.Name & " " & DXJSON.MSerialize(x.Value))
    End Function

    Private Shared Function TreeText(Nodes As TreeNodeCollection, Optional Indent As String = "") As String
        Return String.Concat(Nodes.Cast(Of TreeNode).Select(Function(x) $"{Indent}{DirectCast(x.Tag, _BL_GENERICITem_BaseClass).ObjectName}{vbLf}{TreeText(x.Nodes, Indent & "  ")}"))
    End Function

#End Region

#Region "W1 Save and restore"

    <Fact>
    Public Sub SaveLocally_ThenRestoreFromThatFile_BringsBackTheScriptAsSaved()
        Dim Folder = NewTempFolder()
        OpenNewScript()
        BuildScriptInWindow(Folder)
        SelectNode(Window.DXProjectTreeView.Nodes(0))
        Click(Window.MENU_Rename, Function() VScriptWorker.MyScript.ObjectName = "Staff Load", "Staff Load")
        Assert.Equal(Color.Yellow, Window.ToolStripButtonBackUpLocallyQuick.BackColor)

        ' The quick backup writes next to the last saved file, named after the script.
        VScriptWorker.MyScript.LastSavedPath = Path.Combine(Folder, "earlier.dxt")
        Dim Saved = ObjectsAsJson(VScriptWorker.MyScript)
        Dim SavedTree = TreeText(Window.DXProjectTreeView.Nodes)
        Click(Window.ToolStripButtonBackUpLocallyQuick, Function() File.Exists(Path.Combine(Folder, "Staff Load.dxt")))
        Dim SavedFile = Path.Combine(Folder, "Staff Load.dxt")
        Assert.Equal(SavedFile, VScriptWorker.MyScript.LastSavedPath)
        Assert.Equal(CloudUser, VScriptWorker.MyScript.LastSavedBy)
        Assert.Equal(SystemColors.Control, Window.ToolStripButtonBackUpLocallyQuick.BackColor)

        ' A change after the save, then Restore > From Local Script with the saved file.
        SelectNode(Node("Tell HR"))
        Click(Window.MENU_Delete, Function() Not VScriptWorker.MyScript.DXObjects.ContainsKey("DX Step:Tell HR"))
        Dim ProcessKey = VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey
        Assert.True(Pump(Window.RestoreScript(Pump(DX.ScriptWorker.LoadDXScriptFromFileAsync(SavedFile)))))

        Assert.Equal(SavedTree, TreeText(Window.DXProjectTreeView.Nodes))
        Dim Restored = ObjectsAsJson(VScriptWorker.MyScript)
        Assert.Equal(Saved.Keys.OrderBy(Function(x) x), Restored.Keys.OrderBy(Function(x) x))
        For Each Item In Saved
            Assert.Equal(Item.Value, Restored(Item.Key))
        Next
        Assert.Same(ProcessKey, VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey)
        Assert.IsType(Of VS_Project)(Window.ConfigForm)

        ' Compare > Script Version on this Device, with the file it was restored from.
        Pump(Window.CompareToLocalScript(SavedFile))
        Assert.EndsWith("Versions are identical", Dialogs.Last)
    End Sub

    <Fact>
    Public Sub SaveToCloud_AutoSave_AndRestoreFromCloudBackup()
        OpenCloudScript()
        Dim FirstVersion = VScriptWorker.MyScript.MyPTVSSKey
        AddStep(Window.MENU_AddNewManualStep, Window.DXProjectTreeView.Nodes(0), "Tell HR")

        ' Quick save: a new default version of the script in the cloud.
        Dim Started = Now.ToUniversalTime
        Click(Window.ToolStripButtonSaveToCloudQuick, Function() If(VScriptWorker.MyScript.LastSavedAt, Date.MinValue) >= Started)
        Dim SavedVersion = VScriptWorker.MyScript.MyPTVSSKey
        Dim PTM = Pump(SSObjectKey.GetObjectKey(PTMKey).ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.CloudOnly))
        Assert.True(SavedVersion.ToKeyString = PTM.DefaultProcessTypeVersionSSObjectKey?.ToKeyString, Messages(DX.ScriptWorker) & String.Join("|", Dialogs))
        Dim Cloud = Pump(Pump(SavedVersion.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)).LoadScript)
        Assert.Equal(ObjectsAsJson(VScriptWorker.MyScript), ObjectsAsJson(Cloud))

        ' Save to cloud as a titled version.
        Started = Now.ToUniversalTime
        Click(Window.SavetoCloudToolStripMenuItem, Function() If(VScriptWorker.MyScript.LastSavedAt, Date.MinValue) >= Started, "Second version")
        Assert.Equal("Second version", Pump(VScriptWorker.MyScript.MyPTVSSKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)).Name)

        ' A change, then the window's 20-second timer saves a cloud backup and a local temporary backup.
        AddStep(Window.MENU_AddNewGroup, Window.DXProjectTreeView.Nodes(0), "Later")
        DX.InitialGlobalExecutionParameters.Background = False
        Try
            C_DXSTATUS_BaseClass.LastStatusActivity = Now
            Window.TaskRefreshTimer.Interval = 50
            PumpUntil(Function() VScriptWorker.MyScript.LastBackedUpAt IsNot Nothing AndAlso File.Exists(VScriptWorker.MyScript.BackUpFileName))
        Finally
            Window.TaskRefreshTimer.Interval = 20000
            DX.InitialGlobalExecutionParameters.Background = True
        End Try
        Assert.Equal("Later", Pump(DX.ScriptWorker.LoadDXScriptFromFileAsync(VScriptWorker.MyScript.BackUpFileName)).GetObjects(GetType(BL_Group)).Single.ObjectName)

        ' The group is deleted again; Restore > From Cloud Backup brings back the script as backed up.
        SelectNode(Node("Later"))
        Click(Window.MENU_Delete, Function() Not VScriptWorker.MyScript.DXObjects.ContainsKey("DX Step:Later"))
        Dim Edited = VScriptWorker.MyScript
        Click(Window.FromCloudBackupToolStripMenuItem, Function() Window.DXProjectTreeView.Nodes(0).Tag IsNot Edited)
        ' It stays the version that was open (not the AutoSave version), so a later save goes where it went before.
        Assert.Equal(Edited.MyPTVSSKey.ToKeyString, VScriptWorker.MyScript.MyPTVSSKey.ToKeyString)
        Assert.Equal({"DX Step:Later", "DX Step:Tell HR"}, VScriptWorker.MyScript.DXObjects.Keys.OrderBy(Function(x) x))
        Assert.Equal(Edited.DXstatus.MyDXScriptStatus.MyProcessKey, VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey)
        Assert.Equal(VScriptWorker.MyScript.ObjectName & vbLf & "  Tell HR" & vbLf & "  Later" & vbLf, TreeText(Window.DXProjectTreeView.Nodes))
    End Sub

    <Fact>
    Public Sub CreateNewMainScript_ThenCompareWithTheLatestCloudVersion()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())
        Dim Started = Now.ToUniversalTime
        Click(Window.CreateNewMainScriptToolStripMenuItem, Function() If(VScriptWorker.MyScript.LastSavedAt, Date.MinValue) >= Started, "Staff Export")
        Dim PTM = Pump(VScriptWorker.MyScript.MyPTVSSKey.PartitionAsObjectKey.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.CloudOnly))
        Assert.True(PTM IsNot Nothing, VScriptWorker.MyScript.MyPTVSSKey.ToKeyString & " | " & VScriptWorker.MyScript.MyPTVSSKey.PartitionAsObjectKey?.ToKeyString & " | " & Messages(DX.ScriptWorker) & String.Join("|", Dialogs))
        Assert.Equal("Staff Export", PTM.Name)
        Assert.True(VScriptWorker.MyScript.MyPTVSSKey.ToKeyString = PTM.DefaultProcessTypeVersionSSObjectKey?.ToKeyString, Messages(DX.ScriptWorker) & String.Join("|", Dialogs))

        ' The copy in the cloud is taken as the save starts: saved once more, it carries this save's stamps.
        Started = Now.ToUniversalTime
        Click(Window.ToolStripButtonSaveToCloudQuick, Function() If(VScriptWorker.MyScript.LastSavedAt, Date.MinValue) >= Started)
        Assert.EndsWith("Versions are identical", ClickForDialog(Window.ShowChangesSinceLastSaveToolStripMenuItem))

        SelectNode(Node("Tell HR"))
        Click(Window.MENU_Rename, Function() VScriptWorker.MyScript.ObjectExists(New BLS_ManualStep With {.ObjectName = "Tell Payroll"}), "Tell Payroll")
        Dim Changes = ClickForDialog(Window.ShowChangesSinceLastSaveToolStripMenuItem)
        Assert.True(Changes.Contains("/childrenJsonKeys/1 (changed):  This Version: ""DX Step:Tell Payroll"" | Latest Cloud Version: ""DX Step:Tell HR"""), Changes)
    End Sub

#End Region

#Region "W5 Step tree"

    ''' <summary>
    ''' Drops a node of the tree on another, as a mouse drag does.
    ''' </summary>
    Private Sub DragNode(Dragged As TreeNode, Target As TreeNode)
        Dim Data As New DataObject("System.Windows.Forms.TreeNode", Dragged)
        Dim At = Window.DXProjectTreeView.PointToScreen(New Point(Target.Bounds.Left + 2, Target.Bounds.Top + Target.Bounds.Height \ 2))
        Dim OnDragDrop = GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        OnDragDrop.Invoke(Window.DXProjectTreeView, {New DragEventArgs(Data, 0, At.X, At.Y, DragDropEffects.Move, DragDropEffects.Move)})
    End Sub

    <Fact>
    Public Sub StepTree_RenameCloneMoveDelete_AndMigrationsWithTheirTargetType()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())

        SelectNode(Node("Zip staff"))
        Click(Window.MENU_Rename, Function() VScriptWorker.MyScript.DXObjects.ContainsKey("Send:Zip list"), "Zip list")
        Assert.True(VScriptWorker.MyScript.DXObjects.ContainsKey("Send:Zip list"))
        Assert.False(VScriptWorker.MyScript.DXObjects.ContainsKey("Send:Zip staff"))

        ' Clone: a copy after the step, in the same group.
        SelectNode(Node("Zip list"))
        Click(Window.MENU_CLONE, Function() VScriptWorker.MyScript.DXObjects.ContainsKey("Send:Zip list 2"), "")
        Dim Group = DirectCast(Node("Load").Tag, BL_Group)
        Assert.Equal({"Read staff", "Zip list", "Zip list 2"}, Group.Children.Select(Function(x) x.ObjectName))
        Assert.Equal(DirectCast(Node("Zip list").Tag, BLS_NewSend_ConvertFile).TargetFilePath, DirectCast(Node("Zip list 2").Tag, BLS_NewSend_ConvertFile).TargetFilePath)

        ' Move: a step dropped on a group becomes its last step.
        DragNode(Node("Put on SFTP"), Node("Load"))
        Assert.Equal({"Read staff", "Zip list", "Zip list 2", "Put on SFTP"}, Group.Children.Select(Function(x) x.ObjectName))
        Assert.Same(Node("Load"), Node("Put on SFTP").Parent)
        Assert.DoesNotContain(VScriptWorker.MyScript.Children, Function(x) x.ObjectName = "Put on SFTP")

        ' Delete.
        SelectNode(Node("Zip list 2"))
        Click(Window.MENU_Delete, Function() Not VScriptWorker.MyScript.DXObjects.ContainsKey("Send:Zip list 2"))
        Assert.Equal({"Read staff", "Zip list", "Put on SFTP"}, Group.Children.Select(Function(x) x.ObjectName))

        ' A migration into new local data, then one appending into that table, then the first one's
        ' target converted to an Excel workbook.
        Dim ToLocalData = Window.MENU_AddNewMigration.DropDownItems.Cast(Of ToolStripItem).Single(Function(x) Equals(x.Tag, GetType(BLTI_SQLLocalDB)))
        Dim Migration = DirectCast(AddStep(ToLocalData, Window.DXProjectTreeView.Nodes(0), "Stage staff"), BLS_Migration)
        Assert.IsType(Of BLTI_SQLLocalDB)(Migration.TargetTable)
        Assert.IsType(Of VS_Migration)(Window.ConfigForm)
        SelectNode(Node("Stage staff"))
        Window.MENU_ADDNEW.ShowDropDown()
        Window.MENU_ADDNEW.HideDropDown()
        Dim IntoExisting = Window.MENU_AddMigrationIntoExisting.DropDownItems.Cast(Of ToolStripItem).Single(Function(x) x.Tag Is Migration.TargetTable)
        Dim Appending = DirectCast(AddStep(IntoExisting, Node("Stage staff"), "Add more staff"), BLS_Migration)
        Assert.Same(Migration.TargetTable, Appending.TargetTable)
        Assert.Equal(BLS_Migration.EnumAppendType.Append_Only, Appending.Append)

        SelectNode(Node("Stage staff"))
        Dim ToExcel = Window.MENU_ConvertTo.DropDownItems.Cast(Of ToolStripItem).Single(Function(x) Equals(x.Tag, GetType(BLT_Excel)))
        Dim Before = Migration.TargetTable, TargetName = Before.ObjectName
        Click(ToExcel, Function() Migration.TargetTable IsNot Before)
        Assert.IsType(Of BLT_Excel)(Migration.TargetTable)
        Assert.Equal(TargetName, Migration.TargetTable.ObjectName)
        Assert.Same(Migration.TargetTable, VScriptWorker.MyScript.DXObjects("DX Table:" & TargetName))
        Assert.Same(Migration.TargetTable, Appending.TargetTable)
        Assert.DoesNotContain(VScriptWorker.MyScript.DXObjects.Keys, Function(x) x.Contains("_CONVERTED_"))
    End Sub

    ''' <summary>
    ''' A script with a step of every kind, a nested group, and source tables whose connections have
    ''' like-named enums (API and SuccessFactors authentication, SFTP and web automation send mode).
    ''' </summary>
    Private Shared Function ScriptWithEveryStep() As BL_Project
        Dim Script = New BL_Project With {.ObjectName = "Every step", .UserConstants = New List(Of BL_USERConstants)}
        Script.AddToRegistry(Script, BL_Project.EnumScenario.MatchObject)
        Dim Add = Sub(Parent As _BL_Group_BaseClass, Item As _BL_GENERICITem_BaseClass)
                      Script.AddToRegistry(Item, BL_Project.EnumScenario.NewObject)
                      Parent.Children.Add(Item)
                      Item.DXParents.Add(Parent)
                  End Sub
        Dim Group = New BL_Group
        Add(Script, Group)
        Add(Group, New BLS_AI)
        Dim Import = New BLS_Import
        Add(Group, Import)
        For Each Table As _BLT_Table_BaseClass In {New BLT_API, New BLT_SuccessFactors_ODATA, New BLT_SuccessFactors_ODATAV4, New BLT_SFTP, New BLT_ODBC}
            Table.GenericConnection = Table.GetNewConnection
            Script.AddToRegistry(Table.GenericConnection, BL_Project.EnumScenario.NewObject)
            Script.AddToRegistry(Table, BL_Project.EnumScenario.NewObject)
            Import.SourceTables.Add(Table)
            Table.DXParents.Add(Import)
        Next
        Dim Migration = New BLS_Migration With {.TargetTable = New BLT_Excel With {.IsTarget = True}}
        Add(Script, Migration)
        Migration.SourceTables.Add(Import.SourceTables(0))
        For Each Item As _BL_GENERICITem_BaseClass In {New BLS_ManualStep, New BLS_SendStep, New BLS_NewSend_SFTPFile, New BLS_NewSend_GraphFile, New BLS_NewSend_ConvertFile, New BLS_NewSend_Automation With {.SendOrReceive = BLS_NewSend_SFTPFile.EnumSendReceive.Receive}}
            Add(Script, Item)
        Next
        Return Script
    End Function

    <Fact>
    Public Sub EveryStepKind_LoadsBackWhole_FromTheCloudAndFromAFile()
        Dim Script = ScriptWithEveryStep()
        Dim Saved = ObjectsAsJson(Script)
        Assert.Equal(10 + 5 * 2 + 1, Saved.Count)

        Dim ScriptFile = Path.Combine(NewTempFolder(), "every step.dxt")
        DX.ScriptWorker.SerializeProject_to_File(Script, ScriptFile, "")
        Dim FromFile = Pump(DX.ScriptWorker.LoadDXScriptFromFileAsync(ScriptFile))
        Assert.Equal(Saved.OrderBy(Function(x) x.Key), ObjectsAsJson(FromFile).OrderBy(Function(x) x.Key))
        Assert.Equal(TypeNames(Script.Children), TypeNames(FromFile.Children))

        Dim PTM = SSObjectKey.GetObjectKey(PTMKey)
        Dim Version = Pump(SDProcessTypeVersion.SaveScriptToCloud(Script, SDProcessTypeVersion.SaveType.SaveNonDefaultVersion, "Every step", PTM))
        Dim FromCloud = Pump(Pump(Version.MyObjectKey.ToSSObjectAsync(Of SDProcessTypeVersion)(SSObjectKey.EnumRetrievalMode.CloudOnly)).LoadScript)
        Assert.Equal(Saved.OrderBy(Function(x) x.Key), ObjectsAsJson(FromCloud).OrderBy(Function(x) x.Key))
        Assert.Equal(TypeNames(Script.Children), TypeNames(FromCloud.Children))
    End Sub

    Private Shared Function TypeNames(Items As IEnumerable(Of _BL_GENERICITem_BaseClass)) As String
        Return String.Join(",", Items.Select(Function(x) x.GetType.Name & If(TypeOf x Is _BL_Group_BaseClass, $"({TypeNames(DirectCast(x, _BL_Group_BaseClass).Children)})", "")))
    End Function

    <Fact>
    Public Sub StepTree_TheAddNewMenuBuildsTheTree_AndEachStepOpensItsConfigForm()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())

        Assert.Equal(
            "NewDX Project" & vbLf & "  Load" & vbLf & "    Read staff" & vbLf & "    Zip staff" & vbLf & "  Tell HR" & vbLf & "  Put on SharePoint" & vbLf & "  Put on SFTP" & vbLf,
            TreeText(Window.DXProjectTreeView.Nodes))
        Dim Group = DirectCast(Node("Load").Tag, BL_Group)
        Assert.Equal({"Read staff", "Zip staff"}, Group.Children.Select(Function(x) x.ObjectName))
        Assert.Same(Group, Group.Children(1).DXParents.Single)

        For Each Expected In {("NewDX Project", GetType(VS_Project)), ("Load", GetType(VS_Group)), ("Read staff", GetType(VS_Import)), ("Zip staff", GetType(VS_GenericStep)),
                              ("Tell HR", GetType(VS_ManualStep)), ("Put on SharePoint", GetType(VS_GenericStep)), ("Put on SFTP", GetType(VS_GenericStep))}
            SelectNode(Node(Expected.Item1))
            Assert.IsType(Expected.Item2, Window.ConfigForm)
            Assert.True(Window.SplitContainer1.Panel2.Controls.Contains(Window.ConfigForm))
        Next
    End Sub

#End Region

#Region "W6 Run"

    ''' <summary>
    ''' Pumps until the runs the window started (tracked by DX) have ended.
    ''' </summary>
    Private Sub WaitForRuns()
        PumpUntil(Function() DX.Count = 0)
    End Sub

    <Fact>
    Public Sub Run_AllStopsOnTheInternalDatabase_OneStepRuns_ANewProcessReplacesTheOld()
        Dim Folder = NewTempFolder()
        OpenNewScript()
        BuildScriptInWindow(Folder)
        Dim Compress = DirectCast(Node("Zip staff").Tag, BLS_NewSend_ConvertFile)

        ' Process > Run: the import reads the file and stops on the internal SQL Server, which cannot
        ' be reached; the error stops the group, so the compress step after it does not run.
        Click(Window.RunToolStripMenuItem, Function() VScriptWorker.MyScript.DXstatus.ExecutedDurationSeconds IsNot Nothing)
        WaitForRuns()
        Assert.InRange(VScriptWorker.MyScript.DXstatus.ExecutedDurationSeconds.Value, 0L, 600L)
        Dim Staff = VScriptWorker.MyScript.GetObjects(GetType(BLT_Text)).Single
        Assert.Contains("Faulty SQL Command: CREATE TABLE dbo.[Staff] ( [Id] NVARCHAR (MAX),[Name] NVARCHAR (MAX)  )", Messages(Staff))
        Assert.Contains("Unable to connect To SQL Server", Messages(DX.ScriptWorker))
        Assert.Contains("Import stopped due to Staff", Messages(Node("Read staff").Tag))
        Assert.Equal(StatusHelper.SLevels.Errors, Staff.DXstatus.StatusEnum)
        Assert.Contains("Group processing stopped due to error in children", Messages(Node("Load").Tag))
        Assert.Equal(StatusHelper.SLevels.Errors, DirectCast(Node("Load").Tag, BL_Group).DXstatus.MyChildrenWorseStatus)
        Assert.False(File.Exists(Compress.TargetFilePath))

        ' Run on one step: the compress step alone.
        SelectNode(Node("Zip staff"))
        Click(Window.MENU_Run, Function() Compress.DXstatus.ExecutedDurationSeconds IsNot Nothing)
        WaitForRuns()
        Assert.True(File.Exists(Compress.TargetFilePath), Messages(Compress))

        ' Process > New: a new cloud process for the same executing object.
        Dim OldProcess = VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey
        Click(Window.NewToolStripMenuItem, Function() VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey IsNot OldProcess)
        Dim NewProcess = Pump(VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly))
        Assert.Equal(Pump(OldProcess.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)).ExecutingObjectSSObjectKey.ToKeyString, NewProcess.ExecutingObjectSSObjectKey.ToKeyString)
    End Sub

#End Region

#Region "W9 Manual step"

    <Fact>
    Public Sub ManualStep_TheMessageTextTypedIsKeptInTheStep_AndIsTheMailBody()
        OpenNewScript()
        Dim Subject = $"Manual step {Guid.NewGuid:N}"
        Dim Manual = DirectCast(AddStep(Window.MENU_AddNewManualStep, Window.DXProjectTreeView.Nodes(0), "Tell HR"), BLS_ManualStep)
        Manual.EmailServer = "localhost" : Manual.SEC___UserName = "mailer@example.test" : Manual.PWDDXSTatement = "MailPass-1"
        Manual.EmailAddress = "ops@example.test" : Manual.EmailSubject = Subject
        Manual.MessageLevel = C_Message.Level.xCompleted : Manual.MessageType = C_Message.InteractionLevel.EndUser

        VScriptWorker.MyScript.UserConstants.Add(New BL_USERConstants With {.Key = "Month", .InputType = BL_USERConstants.EnumInputType.Text, ._RunTimeValue = "June"})

        ' A click into the step's message text gives it the focus; typed there, then the focus moves on to the step tree.
        Dim Form = DirectCast(Window.ConfigForm, VS_ManualStep)
        Window.Activate()
        RaiseMouse(Form.RichTextBox_description, "OnMouseDown", 5, 5)
        Assert.True(Form.RichTextBox_description.Focused)
        Form.RichTextBox_description.Text = "Please send the payroll for #DX(Month)"
        Window.DXProjectTreeView.Focus()
        Assert.Equal("Please send the payroll for #DX(Month)", Manual.Instructions)

        ' Run on the step: the local SMTP server receives the text as the mail's body.
        Click(Window.MENU_Run, Function() Manual.DXstatus.ExecutedDurationSeconds IsNot Nothing)
        WaitForRuns()
        Dim MailFolder = Path.Combine(If(Environment.GetEnvironmentVariable("CI_SERVERS_DIR"), "/tmp/ci-servers"), "mail", "Maildir", "new")
        Dim Mail As String = Nothing
        PumpUntil(Function()
                      Mail = Directory.GetFiles(MailFolder).Select(Function(x) File.ReadAllText(x)).FirstOrDefault(Function(x) x.Contains("Subject: " & Subject))
                      Return Mail IsNot Nothing
                  End Function, 15)
        Assert.EndsWith(vbLf & vbLf & "Please send the payroll for June", Mail.TrimEnd())
        Dim Process = Pump(VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly))
        Assert.Equal(SDCustomerProcess.EnumProcessStatus.Completed, Process.StatusEnum)
    End Sub

#End Region

#Region "W10 Group"

    <Fact>
    Public Sub Group_ConditionAndLoopTableNeedTheInternalDatabase_AndTheGroupFormShowsThem()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())
        Dim Group = DirectCast(Node("Load").Tag, BL_Group), Compress = Node("Zip staff").Tag
        Dim Staff = DirectCast(VScriptWorker.MyScript.GetObjects(GetType(BLT_Text)).Single, _BLT_Table_BaseClass)

        ' A condition is evaluated in the internal database: it cannot be read, so the steps do not run.
        Group.Condition = "1 = 1"
        SelectNode(Node("Load"))
        Dim Form = DirectCast(Window.ConfigForm, VS_Group)
        Assert.Equal("1 = 1", Form.TextBox_Condition.Text)
        Click(Window.MENU_Run, Function() Group.DXstatus.ExecutedDurationSeconds IsNot Nothing)
        WaitForRuns()
        Assert.Contains("Could not interpret Condition", Messages(Group))
        Assert.Null(Compress.DXstatus.ExecutedDurationSeconds)

        ' A loop table: Execute Group with Loop takes the place of Run; the loop records come from the
        ' internal database, which cannot be read: the table reports it and no record runs.
        Group.Condition = Nothing
        Group.LoopTable = Staff
        SelectNode(Node("Load"))
        Assert.True(Window.MENU_ExecuteGroupwithLoop.Available)
        Assert.False(Window.MENU_Run.Available)
        Assert.Same(Staff, DirectCast(DirectCast(Window.ConfigForm, VS_Group).ComboBox_LoopTable.SelectedItem, CBI).ComboObject)
        Group.DXstatus.ExecutedDurationSeconds = Nothing
        Click(Window.AllRecordsToolStripMenuItem, Function() Group.DXstatus.ExecutedDurationSeconds IsNot Nothing)
        WaitForRuns()
        Assert.Contains("Internal Table Error", Messages(Staff))
        Assert.Null(Compress.DXstatus.ExecutedDurationSeconds)

        ' Execute Range Only: the range is kept on the group's status for the run.
        Group.DXstatus.ExecutedDurationSeconds = Nothing
        Click(Window.Menu_RangeOnly, Function() Group.DXstatus.ExecutedDurationSeconds IsNot Nothing, "2", "3")
        WaitForRuns()
        Dim GroupStatus = DirectCast(Group.DXstatus, C_DXSTATUS_Group)
        Assert.Equal(2L, GroupStatus.LoopExecutionStartOverride)
        Assert.Equal(3L, GroupStatus.LoopexecutionEndOverride)
        Assert.Null(Compress.DXstatus.ExecutedDurationSeconds)
    End Sub

    <Fact>
    Public Sub Group_CheckCondition_ShowsTheConditionsResult()
        OpenNewScript()
        Dim Group = DirectCast(AddStep(Window.MENU_AddNewGroup, Window.DXProjectTreeView.Nodes(0), "Load"), BL_Group)
        Group.Condition = "1 = 1"
        SelectNode(Node("Load"))
        ' The condition is evaluated in the internal database, which cannot be reached: no result,
        ' and the group reports the SQL error.
        Dim Before = Dialogs.Count
        DirectCast(Window.ConfigForm, VS_Group).Button_CheckCondition.PerformClick()
        PumpUntil(Function() Dialogs.Count > Before)
        Assert.Equal(": Condition is ", Dialogs(Before))
        Assert.Contains("SQL error", Messages(Group))
    End Sub

#End Region

#Region "W3 Object lists"

    ''' <summary>
    ''' Clicks a menu item that opens a dialog, works in the dialog while it is open, then closes it.
    ''' </summary>
    Private Sub InDialog(Of T As Form)(Item As ToolStripItem, Work As Action(Of T))
        Dim Done As Boolean
        ' A failed assert inside the dialog would end in the dialog's message loop: it is kept and thrown here.
        Dim Failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        OnDialog = Sub(Dialog)
                       OnDialog = Nothing
                       NestedWatcher.Start()
                       Try
                           Work(DirectCast(Dialog, T))
                       Catch ex As Exception
                           Failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                       Finally
                           NestedWatcher.Stop()
                           Done = True
                       End Try
                   End Sub
        Click(Item, Function() Done)
        Failure?.Throw()
    End Sub

    Private Shared Function Listed(Dialog As V_DXCollections) As String()
        Return Dialog.ListViewDXObjects.Items.Cast(Of ListViewItem).Select(Function(x) x.Text).ToArray
    End Function

    Private Sub SelectListed(Dialog As V_DXCollections, Name As String)
        Dialog.ListViewDXObjects.Items.Cast(Of ListViewItem).Single(Function(x) x.Text = Name).Selected = True
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ObjectLists_ShowTheScriptsObjects_AndCloneAddDeleteAndWhereUsedWork()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())

        InDialog(Of V_DXCollections)(Window.StepsToolStripMenuItem1,
            Sub(Dialog) Assert.Equal({"Load", "Read staff", "Put on SFTP", "Put on SharePoint", "Tell HR", "Zip staff"}.OrderBy(Function(x) x), Listed(Dialog).OrderBy(Function(x) x)))

        InDialog(Of V_DXCollections)(Window.SourceTablesToolStripMenuItem1,
            Sub(Dialog)
                Assert.Equal({"Staff"}, Listed(Dialog))
                ' Where used lists the steps that use the table.
                SelectListed(Dialog, "Staff")
                Dim Before = Dialogs.Count
                Dialog.ToolStripMenuItemWhereUsed.PerformClick()
                Assert.Equal("DX Objects using Staff: Read staff", Dialogs(Before))
                ' Clone, then delete the unused clone; the table in use cannot be deleted.
                Dialog.MENU_CLONE.PerformClick()
                Assert.Equal({"Staff", "Staff 2"}, Listed(Dialog).OrderBy(Function(x) x))
                SelectListed(Dialog, "Staff 2")
                Dialog.MENU_DELETE.PerformClick()
                PumpUntil(Function() Listed(Dialog).Length = 1)
                Assert.False(VScriptWorker.MyScript.DXObjects.ContainsKey("DX Table:Staff 2"))
                SelectListed(Dialog, "Staff")
                Before = Dialogs.Count
                Dialog.MENU_DELETE.PerformClick()
                Assert.Equal(": This object is still used and cannot be deleted", Dialogs(Before))
                Assert.True(VScriptWorker.MyScript.DXObjects.ContainsKey("DX Table:Staff"))
            End Sub)

        InDialog(Of V_DXCollections)(Window.ConnectionsToolStripMenuItem1,
            Sub(Dialog)
                Assert.Empty(Listed(Dialog))
                ' Add offers one entry per connection type.
                Dialog.AddToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).Single(Function(x) Equals(x.Tag, GetType(BLC_SFTP))).PerformClick()
                Assert.Equal({"New SFTP"}, Listed(Dialog))
            End Sub)
        Assert.IsType(Of BLC_SFTP)(VScriptWorker.MyScript.DXObjects("DX Connection:New SFTP"))
    End Sub

    <Fact>
    Public Sub Connections_HoldTheirParametersOnceAsSaved_AfterARestoreFromAFileAndAClone()
        Dim SavedFile = Path.Combine(NewTempFolder(), "Sftp.dxt")
        OpenNewScript()
        Dim Send = DirectCast(AddStep(Window.MENU_AddNewSendSFTPStep, Window.DXProjectTreeView.Nodes(0), "Put on SFTP"), BLS_NewSend_SFTPFile)
        Send.SFTPConn = DirectCast(VScriptWorker.MyScript.AddToRegistry(New BLC_SFTP With {.SFTPServer = "127.0.0.1", .SEC___UserName = "sftpuser"}, BL_Project.EnumScenario.NewObject), BLC_SFTP)
        Dim Saved = DXJSON.MSerialize(Send.SFTPConn.UserParameterList)
        DX.ScriptWorker.SerializeProject_to_File(VScriptWorker.MyScript, SavedFile, "")
        Assert.True(Pump(Window.RestoreScript(Pump(DX.ScriptWorker.LoadDXScriptFromFileAsync(SavedFile)))))
        Assert.Equal(Saved, DXJSON.MSerialize(DirectCast(VScriptWorker.MyScript.DXObjects("DX Connection:New SFTP"), BLC_SFTP).UserParameterList))

        ' Objects > Connections > Clone.
        InDialog(Of V_DXCollections)(Window.ConnectionsToolStripMenuItem1,
            Sub(Dialog)
                SelectListed(Dialog, "New SFTP")
                Dialog.MENU_CLONE.PerformClick()
            End Sub)
        Assert.Equal(Saved, DXJSON.MSerialize(DirectCast(VScriptWorker.MyScript.DXObjects("DX Connection:New SFTP 2"), BLC_SFTP).UserParameterList))
    End Sub

#End Region

#Region "W4 Parameters"

    <Fact>
    Public Sub Parameters_DesignEnterDisplayResetAndInitializeFromTheProcess()
        OpenNewScript()
        Dim Changed = VScriptWorker.MyScript.ConfigLastChanged

        ' Parameters > Design: the grid edits the script's own parameters.
        VScriptWorker.MyScript.UserConstants.Add(New BL_USERConstants With {.Key = "Region", .InputType = BL_USERConstants.EnumInputType.Text, .Required = True})
        InDialog(Of V_EditConstants)(Window.DesignParametersToolStripMenuItem,
            Sub(Dialog)
                Assert.Equal("Region", Dialog.DataGridViewDXConstants.Rows(0).Cells(Dialog.ConstantName.Index).Value)
                Dialog.DataGridViewDXConstants.Rows(0).Cells(Dialog.Caption.Index).Value = "Sales region"
            End Sub)
        Dim Region = VScriptWorker.MyScript.UserConstants.Single
        Assert.Equal("Sales region", Region.Caption)
        Assert.True(VScriptWorker.MyScript.ConfigLastChanged > Changed)
        Window.ShowTitleInformation()
        Assert.Equal(Color.Yellow, Window.ToolStripMenuItem_EnterParameters.BackColor)

        ' Parameters > Enter: one row per input parameter; OK keeps the value entered.
        InDialog(Of VUserParameterInput)(Window.EnterParametersToolStripMenuItem,
            Sub(Dialog)
                Assert.Equal("Sales region", Dialog.TLP_Main.GetControlFromPosition(0, 0).Text)
                Dialog.TLP_Main.GetControlFromPosition(1, 0).Controls(0).Text = "EMEA"
                Dialog.ToolStripButtonOK.PerformClick()
            End Sub)
        PumpUntil(Function() Region._RunTimeValue = "EMEA")
        Assert.Equal(SystemColors.Control, Window.ToolStripMenuItem_EnterParameters.BackColor)

        ' Parameters > Display shows the value entered.
        InDialog(Of VUserParameterInput)(Window.DisplayParametersToolStripMenuItem,
            Sub(Dialog) Assert.Equal("EMEA", Dialog.TLP_Main.GetControlFromPosition(1, 0).Controls(0).Text))

        ' Reset clears it; Initialize takes it again from the script's process in the cloud.
        Click(Window.ResetParametersToolStripMenuItem, Function() Region._RunTimeValue Is Nothing)
        Dim Process = Pump(VScriptWorker.MyScript.MyProcess)
        Process.InputParamaters = New List(Of ParameterKeyPair) From {New ParameterKeyPair With {.Name = "Region", .Value = "APAC"}}
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Pump(Process.MyObjectKey.Save(True)))
        Click(Window.ToolStripMenuItemResetFromExecutionObject, Function() Region._RunTimeValue = "APAC")

        ' A local-folder connection is entered in a path field as the first row.
        Dim Inbox = DirectCast(VScriptWorker.MyScript.AddToRegistry(New BLC_Text With {.ObjectName = "Inbox"}, BL_Project.EnumScenario.NewObject), BLC_Text)
        InDialog(Of VUserParameterInput)(Window.EnterParametersToolStripMenuItem,
            Sub(Dialog)
                Dialog.TLP_Main.GetControlFromPosition(1, 0).Controls(0).Text = "/tmp/In"
                Dialog.ToolStripButtonOK.PerformClick()
            End Sub)
        PumpUntil(Function() Inbox.RunTimeParameterValue = "/tmp/In")
    End Sub

    <Fact>
    Public Sub Parameters_DesignTwoNewParametersWithReturn_ThenDisplayThem()
        OpenNewScript()

        ' Parameters > Design: in the grid's new row, type a name and press Return, twice.
        InDialog(Of V_EditConstants)(Window.DesignParametersToolStripMenuItem,
            Sub(Dialog) TypeIntoNewRow(Dialog.DataGridViewDXConstants, Dialog.ConstantName.Index, Keys.Enter, "Region", "Year"))
        Assert.Equal({"Region", "Year"}, VScriptWorker.MyScript.UserConstants.Select(Function(x) x.Key))

        InDialog(Of VUserParameterInput)(Window.DisplayParametersToolStripMenuItem,
            Sub(Dialog) Assert.Equal({"Region", "Year"}, {Dialog.TLP_Main.GetControlFromPosition(0, 0).Text, Dialog.TLP_Main.GetControlFromPosition(0, 1).Text}))
    End Sub

    <Fact>
    Public Sub Parameters_DesignRefusesADuplicateNameAndAHashName_AndKeepsAValidOne()
        OpenNewScript()
        VScriptWorker.MyScript.UserConstants.Add(New BL_USERConstants With {.Key = "Region", .InputType = BL_USERConstants.EnumInputType.Text})
        InDialog(Of V_EditConstants)(Window.DesignParametersToolStripMenuItem,
            Sub(Dialog) TypeIntoNewRow(Dialog.DataGridViewDXConstants, Dialog.ConstantName.Index, Keys.Tab, "Region", "#Year", "Year"))
        Assert.Contains(Dialogs, Function(x) x.EndsWith("Cannot insert duplicate constant names"))
        Assert.Contains(Dialogs, Function(x) x.EndsWith("Incorrect Constant Name (it may not start with @ or #)"))
        Assert.Equal({"Region", "Year"}, VScriptWorker.MyScript.UserConstants.Select(Function(x) x.Key))
    End Sub

    <Fact>
    Public Sub Parameters_DesignDeletesTwoParametersOneAfterTheOther()
        OpenNewScript()
        For Each Name In {"Region", "Year", "Country"}
            VScriptWorker.MyScript.UserConstants.Add(New BL_USERConstants With {.Key = Name, .InputType = BL_USERConstants.EnumInputType.Text})
        Next
        ' Right-click a parameter, Delete Parameter, Yes: first Region, then Country.
        InDialog(Of V_EditConstants)(Window.DesignParametersToolStripMenuItem,
            Sub(Dialog)
                For Each Row In {0, 1}
                    ClickCell(Dialog.DataGridViewDXConstants, 0, Row, MouseButtons.Right)
                    Answers.Enqueue("Yes")
                    Dialog.DeleteToolStripMenuItem.PerformClick()
                Next
            End Sub)
        Assert.Equal({"Year"}, VScriptWorker.MyScript.UserConstants.Select(Function(x) x.Key))
    End Sub

    <Fact>
    Public Sub Parameters_Enter_ResetSetsEachInputBackToItsDefault()
        OpenNewScript()
        VScriptWorker.MyScript.UserConstants.Add(New BL_USERConstants With {.Key = "Region", .InputType = BL_USERConstants.EnumInputType.Text, .Value = "EMEA", ._RunTimeValue = "APAC"})
        VScriptWorker.MyScript.UserConstants.Add(New BL_USERConstants With {.Key = "Full", .InputType = BL_USERConstants.EnumInputType.CheckBox, .Value = "X", ._RunTimeValue = " "})
        Dim Shown As String = Nothing, Full As CheckState
        InDialog(Of VUserParameterInput)(Window.EnterParametersToolStripMenuItem,
            Sub(Dialog)
                Dialog.ToolStripButton_reset.PerformClick()
                Shown = Dialog.TLP_Main.GetControlFromPosition(1, 0).Controls(0).Text
                Full = DirectCast(Dialog.TLP_Main.GetControlFromPosition(1, 1).Controls(0), CheckBox).CheckState
            End Sub)
        Assert.Equal("EMEA", Shown)
        Assert.Equal(CheckState.Checked, Full)
    End Sub

#End Region

#Region "W12 Table data"

    <Fact>
    Public Sub TableData_ExportToExcel_WritesTheVisibleRowsOfAnUnsortedFilteredView()
        OpenNewScript()
        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Not an error", C_Message.InteractionLevel.TechnicalSilent)
        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "An error to export", C_Message.InteractionLevel.TechnicalSilent)
        Dim ExcelFile = Path.Combine(NewTempFolder(), "errors.xlsx")
        ' Monitoring > Messages > Errors, then Export > Excel; the file dialog is given the file name.
        InDialog(Of VD_TABLEDATA_DISPLAY)(Window.ErrorsToolStripMenuItem,
            Sub(Dialog)
                OnDialog = Sub(Save)
                               OnDialog = Nothing
                               Save.Controls.OfType(Of ComboBox).Single(Function(x) x.Text = "Messages (filtered)").Text = ExcelFile
                               Save.Controls.OfType(Of Button).Single(Function(x) x.Text.Contains("Save")).PerformClick()
                           End Sub
                Dialog.ExcelToolStripMenuItem.PerformClick()
            End Sub)
        Using Workbook = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(ExcelFile, False)
            Dim Rows = Workbook.WorkbookPart.WorksheetParts.Single.Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row).Select(Function(r) r.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell).Select(Function(c) c.CellValue?.Text).ToList).ToList
            Dim Severity = Rows(0).IndexOf("Severity")
            Assert.Contains(Rows, Function(r) r.Contains("An error to export"))
            Assert.All(Rows.Skip(1), Sub(r) Assert.Contains(r(Severity), {"xError", "xAbort", "xExit"}))
        End Using
    End Sub

#End Region

#Region "W11 Table editing"

    ''' <summary>
    ''' Selects the import step "Read staff" that BuildScriptInWindow adds and, in its form, the source table Staff, as
    ''' its Table > Edit item needs; the step's form is returned.
    ''' </summary>
    Private Function SelectStaffTable() As VS_Import
        SelectNode(Node("Read staff"))
        Dim ImportForm = DirectCast(Window.ConfigForm, VS_Import)
        ImportForm.ListViewSourceTables.Items.Cast(Of ListViewItem).Single(Function(x) x.Text = "Staff").Selected = True
        Application.DoEvents()
        Return ImportForm
    End Function

    <Fact>
    Public Sub TableEditing_FromTheImportStep_UpdatesMovesAndIncludesFields()
        Dim Folder = NewTempFolder()
        OpenNewScript()
        BuildScriptInWindow(Folder)
        Dim Staff = DirectCast(VScriptWorker.MyScript.GetObjects(GetType(BLT_Text)).Single, BLT_Text)
        Dim ImportForm = SelectStaffTable()
        Dim Changed = Staff.ConfigLastChanged
        File.WriteAllText(Staff.FileName, "Id,Name,Dept" & vbLf & "1,Ann,HR" & vbLf)

        InDialog(Of VT_Edit_Table)(ImportForm.MENU_SourceTable_Edit,
            Sub(Dialog)
                Assert.Equal({"Id", "Name"}, Staff.Fields.Select(Function(x) x.FieldName))
                ' Update fields reads the file's header again.
                Dialog.UpdateFieldsToolStripMenuItem.PerformClick()
                PumpUntil(Function() Staff.Fields.Count = 3)
                ' The first field moved down; then no field included.
                Dialog.BS.Position = 0
                Dialog.ToolStripMenuItem_MoveDown.PerformClick()
                Dialog.IncludeNoFieldsToolStripMenuItem.PerformClick()
            End Sub)

        Assert.Equal({"Name", "Id", "Dept"}, Staff.Fields.Select(Function(x) x.FieldName))
        Assert.All(Staff.Fields, Sub(x) Assert.False(x.Include))
        Assert.True(Staff.ConfigLastChanged > Changed)
    End Sub

    <Fact>
    Public Sub TableEditing_FieldsReadIntoANewTable_StayAsRead()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())
        Dim Staff = DirectCast(VScriptWorker.MyScript.GetObjects(GetType(BLT_Text)).Single, BLT_Text)
        Staff.Fields.Clear()
        Dim ImportForm = SelectStaffTable()

        ' Table > Get Fields > Update Fields reads the fields and shows them on the Table Fields tab.
        InDialog(Of VT_Edit_Table)(ImportForm.MENU_SourceTable_Edit,
            Sub(Dialog)
                Dialog.UpdateFieldsToolStripMenuItem.PerformClick()
                PumpUntil(Function() Staff.Fields.Count > 0)
            End Sub)
        Assert.Equal({"Id", "Name"}, Staff.Fields.Select(Function(x) x.FieldName))
    End Sub

    <Fact>
    Public Sub TableEditing_TwoFieldsTypedIntoAnEmptyTable_AreKept()
        OpenNewScript()
        BuildScriptInWindow(NewTempFolder())
        Dim Staff = DirectCast(VScriptWorker.MyScript.GetObjects(GetType(BLT_Text)).Single, BLT_Text)
        Staff.Fields.Clear()
        Dim ImportForm = SelectStaffTable()

        ' Table Fields: in the grid's new row, type a field name and press Return, twice.
        InDialog(Of VT_Edit_Table)(ImportForm.MENU_SourceTable_Edit,
            Sub(Dialog) TypeIntoNewRow(Dialog.DataGridViewFields, Dialog.FieldName.Index, Keys.Enter, "Dept", "Email"))
        Assert.Equal({"Dept", "Email"}, Staff.Fields.Select(Function(x) x.FieldName))
    End Sub

#End Region

#Region "W14 Internal database, W16 Settings and chat, a bad local script"

    <Fact>
    Public Sub TheScriptsInternalDatabase_IsCreatedAsFarAsTheSqlServer()
        OpenNewScript()
        Dim Connection = VScriptWorker.MyScript.MyIntDataConn
        Assert.False(Pump(Connection.CreateDB()))
        Assert.Contains($"Could not create Internal Database ( {Connection.DatabaseName} )", Messages(DX.ScriptWorker))
    End Sub

    <Fact>
    Public Sub ApplicationSettings_OpensTheGridOnTheApplicationsSettings()
        OpenNewScript()
        InDialog(Of VPropertyGrid)(Window.ApplicationSettingsToolStripMenuItem,
            Sub(Dialog) Assert.Same(DX.ScriptWorker, Dialog.PropertyGridDX.SelectedObject))
    End Sub

    ''' <summary>
    ''' Here the shell can't open the chat link: the program's own executable starts with it.
    ''' </summary>
    <Fact>
    Public Sub ChatWithAhri_StartsTheProgramOnTheChatLink()
        OpenNewScript()
        Dim Before = Process.GetProcesses.Select(Function(x) x.Id).ToList
        Window.ToolStripButtonAI.PerformClick()
        Dim Started As List(Of Process) = Nothing
        PumpUntil(Function()
                      Started = Process.GetProcesses.Where(Function(x) Not Before.Contains(x.Id) AndAlso CommandLine(x.Id).Contains("SMARTDATA://open?FRG8=AIChat")).ToList
                      Return Started.Count > 0
                  End Function, 10)
        Try
            Assert.Contains(GetType(VScriptWorker).Assembly.Location, CommandLine(Assert.Single(Started).Id))
        Finally
            Started.ForEach(Sub(x) x.Kill())
        End Try
    End Sub

    Private Shared Function CommandLine(Id As Integer) As String
        Try
            Return File.ReadAllText($"/proc/{Id}/cmdline").Replace(vbNullChar, " ")
        Catch ex As IOException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A local script that can't be loaded is reported; the script window opened without a script then closes and
    ''' ends the program once (Application.Exit raises its FormClosing again).
    ''' </summary>
    <Fact>
    Public Sub ABadLocalScript_IsReported_AndTheWindowWithoutAScriptClosesOnce()
        VScriptWorker.MyScript = Pump(DX.ScriptWorker.GetScriptFromExecutionParametersAsync(New ExecutionParameters With {.LocalScript = "/no/such/file.dxt", .CustomerSSObjectKeyString = OrgKey, .ExecutionMode = ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut}))
        Assert.Null(VScriptWorker.MyScript)
        Assert.Contains("Unable To load file", Messages(DX.ScriptWorker))
        Dim Closing As New VScriptWorker
        Closing.Show()
        PumpUntil(Function() Closing.IsDisposed)
    End Sub

    ''' <summary>
    ''' Closing the window with a script closes the script's process in the cloud before the window goes (a run without
    ''' a user at the screen marks it Failed).
    ''' </summary>
    <Fact>
    Public Sub Closing_WithAScript_ClosesItsProcessBeforeTheWindowGoes()
        OpenCloudScript()
        Dim ProcessKey = VScriptWorker.MyScript.DXstatus.MyDXScriptStatus.MyProcessKey
        Answers.Enqueue("Yes")
        Window.Close()
        PumpUntil(Function() Window.IsDisposed)
        ' Read without pumping, so that a close still under way does not go on meanwhile.
        Assert.Equal("Failed", Task.Run(Function() ProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).GetAwaiter.GetResult().Status)
    End Sub

#End Region

#Region "W8 Migration step"

    <Fact>
    Public Sub Joins_TypedInTheTranslationEditor_AreShownThereAndFromTheMigration()
        Dim Folder = NewTempFolder()
        OpenNewScript()
        Dim ToLocalData = Window.MENU_AddNewMigration.DropDownItems.Cast(Of ToolStripItem).Single(Function(x) Equals(x.Tag, GetType(BLTI_SQLLocalDB)))
        Dim Migration = DirectCast(AddStep(ToLocalData, Window.DXProjectTreeView.Nodes(0), "Pay staff"), BLS_Migration)
        For Each Source In {"Staff:Id,Name", "Pay:StaffId,Amount"}
            Dim Table = New BLT_Text With {.ObjectName = Source.Split(":")(0), .FileName = Path.Combine(Folder, Source.Split(":")(0) & ".csv"), .HeaderType = BLT_Text.EnumHeaderType.SingleHeader, .Delimiter = BLT_Text.EnumDelimiters.Comma}
            File.WriteAllText(Table.FileName, Source.Split(":")(1) & vbLf)
            VScriptWorker.MyScript.AddToRegistry(Table, BL_Project.EnumScenario.NewObject)
            Assert.True(Pump(Table.GetFields(CancellationToken.None)))
            Migration.AddSourceTable(Table, CancellationToken.None)
        Next
        SelectNode(Node("Pay staff"))
        Dim Form = DirectCast(Window.ConfigForm, VS_Migration)
        Form.LeftJoinToolStripMenuItem.PerformClick()

        ' The join typed into the empty Joins cell of the second table's field, then Translations > Show Joins.
        Dim Shown As String = Nothing
        InDialog(Of VS_FieldTranslation)(Form.MENU_TRANSLATIONS_EDIT,
            Sub(Dialog)
                Dialog.TabControl_tablefilter.SelectedIndex = 1
                Dialog.DataGridViewSourceView.CurrentCell = Dialog.DataGridViewSourceView.Rows(2).Cells(2)
                Dialog.DataGridViewSourceView.EditingControl.Text = "= [Staff].[Id]"
                Shown = ClickForDialog(Dialog.ToolStripMenuItem2)
            End Sub)
        Assert.Equal("LeftJoin Joins: [Pay].[StaffId] = [Staff].[Id]", Shown)
        ' Join Source tables > Display Joins of the migration shows the same.
        Assert.Equal(Shown, ClickForDialog(Form.DisplayCurrentJoinsToolStripMenuItem))

        ' A cloned source table can be renamed in place.
        Form.ListViewSourceTables.Items.Cast(Of ListViewItem).Single(Function(x) x.Text = "Pay").Selected = True
        Form.MENU_CLONE.PerformClick()
        Form.MENU_SourceTable_RENAME.PerformClick()
        Assert.True(Form.ListViewSourceTables.LabelEdit)
    End Sub

#End Region

#Region "W13 Running tasks, W14 Internal database, W15 Clipboard"

    <Fact>
    Public Sub RunningTasks_FollowTheTasksAsTheyStartAndEnd()
        OpenNewScript()
        Dim Done As Boolean
        OnDialog = Sub(Dialog)
                       OnDialog = Nothing
                       Dim Jobs = Function() String.Join(", ", DirectCast(Dialog, V_APP_STATUS).ListBoxJobRunning.Items.Cast(Of Object))
                       Dim Id = DX.Start(Function(Token) Task.Delay(-1, Token), "Waiting")
                       PumpUntil(Function() Jobs().StartsWith("Waiting"), 10)
                       DX.Cancel(Id)
                       PumpUntil(Function() Jobs() = "No jobs currently running", 10)
                       Done = True
                   End Sub
        ' A click on the status bar opens the running tasks.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Window.CentralStatus, {EventArgs.Empty})
        Assert.True(Done)
    End Sub

    <Fact>
    Public Sub DatabaseCheck_ReadsTheInternalDatabase()
        OpenNewScript()
        ' Process > Database > Check: the check reads the database's tables, which stops at the SQL Server here.
        Click(Window.CheckToolStripMenuItem, Function() Messages(VScriptWorker.MyScript.MyIntDataConn).Contains("Unable to read table names"))
        Assert.Contains("Unable to connect To SQL Server", Messages(DX.ScriptWorker))
    End Sub

    <Fact>
    Public Sub CopiedStep_IsOfferedAndDisplayedFromTheClipboard()
        OpenNewScript()
        AddStep(Window.MENU_AddNewManualStep, Window.DXProjectTreeView.Nodes(0), "Tell HR")
        Window.CopyToClipBoardToolStripMenuItem.PerformClick()
        SelectNode(Node("Tell HR"))
        Assert.True(Window.DisplayObjectInClipBardToolStripMenuItem.Available)
        Assert.Contains("Tell HR", ClickForDialog(Window.DisplayObjectInClipBardToolStripMenuItem))
    End Sub

#End Region

#Region "A script built in the window"

    ''' <summary>
    ''' A script made through the window's Add New menu: a group holding an import of a text file and
    ''' a compress step, a migration into an Excel target, a manual step and the SharePoint and SFTP send
    ''' steps.
    ''' </summary>
    Private Sub BuildScriptInWindow(Folder As String)
        Dim Root = Window.DXProjectTreeView.Nodes(0)
        Dim Group = AddStep(Window.MENU_AddNewGroup, Root, "Load")
        Dim Import = DirectCast(AddStep(Window.MENU_ADDNEW_IMPORT, Node("Load"), "Read staff"), BLS_Import)
        Dim Source = New BLT_Text With {.ObjectName = "Staff", .FileName = Path.Combine(Folder, "staff.csv"), .HeaderType = BLT_Text.EnumHeaderType.SingleHeader, .Delimiter = BLT_Text.EnumDelimiters.Comma}
        File.WriteAllText(Source.FileName, "Id,Name" & vbLf & "1,Ann" & vbLf & "2,Bob" & vbLf)
        VScriptWorker.MyScript.AddToRegistry(Source, BL_Project.EnumScenario.NewObject)
        Import.AddSourceTable(Source, CancellationToken.None)
        Dim Compress = DirectCast(AddStep(Window.ToolStripMenuItem_COnvertFile, Node("Read staff"), "Zip staff"), BLS_NewSend_ConvertFile)
        Compress.SourceFilePath = Source.FileName
        Compress.TargetFilePath = Path.Combine(Folder, "staff.zip")
        Compress.TargetCompressionMethod = DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword
        Compress.TargetCompressionPassword = "Zip-Passw0rd"
        AddStep(Window.MENU_AddNewManualStep, Root, "Tell HR")
        AddStep(Window.MENU_AddNewSendGraphStep, Node("Tell HR"), "Put on SharePoint")
        AddStep(Window.MENU_AddNewSendSFTPStep, Node("Put on SharePoint"), "Put on SFTP")
        Assert.True(Pump(Source.GetFields(CancellationToken.None)))
    End Sub

#End Region

End Class
