Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports BririNia

''' <summary>
''' The cloud window (VMainCloudWorker) against the cloud API stand-in: each job from its menu item
''' or handler to its result, through the window's own views, keys and API calls. Steps that open a
''' modal dialog (property grid, input box, message box) are left out; the test takes the calls the
''' handler makes after the dialog.
''' </summary>
Public Class CloudWindowTests

    Public Const DemoCustomerKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"
    Public Const DailyHelloKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#ScheduledProcess#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a07"
    Public Const HelloScriptKey As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05"
    Public Const HelloVersionKey As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTV#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a06"
    Public Const LocalSftpKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Connection#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a04"
    Public Const DemoUserKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#User#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a02"

    Private Shared ReadOnly Prepared As Boolean = Prepare()

    ''' <summary>
    ''' Signs in once and saves the seed's script again, so it counts as changed today by the
    ''' signed-in user (the default view lists scripts changed in the last month by the user).
    ''' </summary>
    Private Shared Function Prepare() As Boolean
        Assert.True(SignInToCloud())
        ' A background run writes forced messages to the log instead of showing message boxes,
        ' which would block a test host that has no message loop.
        DX.InitialGlobalExecutionParameters.Background = True
        WindowsFormsSynchronizationContext.AutoInstall = False
        Dim Script = SSObjectKey.GetObjectKey(HelloScriptKey)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Async Function()
                                                     Await Script.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                                     Return Await Script.Save(False)
                                                 End Function))
        Return True
    End Function

    Public Sub New()
        Assert.True(Prepared)
    End Sub

#Region "Jobs"

    <Fact>
    Public Sub C1_SignIn_FillsTheCustomerListAndTheTree()
        Dim W = OpenWindow(Nothing)
        Assert.True(W.TreeViewCustomer.Enabled)
        Assert.Contains(W.CustomerComboBox.Items.Cast(Of Object), Function(x) x.ToString = "Demo Customer")
        Assert.Equal("Customer", W.TreeViewCustomer.Nodes(0).Text)
        Assert.StartsWith("EC2 Signed in as " & CloudUser, SSAPI.AuthenticationStatus())
    End Sub

    <Fact>
    Public Sub C2_EachViewMenuItem_BuildsItsTree()
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Assert.IsType(Of SDView_Admin)(W.CurrentView)
        Assert.Equal({"Customer"}, Texts(W.TreeViewCustomer.Nodes))
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        RunHandler(Sub() W.ToolStripMenuItemSchedulingView.PerformClick())
        Assert.IsType(Of SDView_Scheduling)(W.CurrentView)
        Assert.Equal({"Scheduled Process Types - "}, Texts(W.TreeViewCustomer.Nodes))

        RunHandler(Sub() W.ToolStripMenuItem_ProcessView.PerformClick())
        Assert.IsType(Of SDView_Process)(W.CurrentView)
        Assert.Equal(5, W.TreeViewCustomer.Nodes.Count)
        Assert.Equal("Active Processes", W.TreeViewCustomer.Nodes(0).Text)

        RunHandler(Sub() W.ScriptViewToolStripMenuItem.PerformClick())
        Assert.IsType(Of SDView_Script_by_Name)(W.CurrentView)
        Assert.Equal({"Integration"}, Texts(W.TreeViewCustomer.Nodes))
        Assert.Contains("Hello Script (M)", Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        RunHandler(Sub() W.ProcessTypesViewToolStripMenuItem.PerformClick())
        Assert.IsType(Of SDView_FilteredProcessType)(W.CurrentView)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        ' "Search Scripts by Name..." asks for the word in an input box, then builds this view.
        W.CurrentView = New SDView_Script_by_Name("Hello")
        Run(Function() W.StartMainWindow())
        Assert.Contains("Hello Script (M)", Texts(W.TreeViewCustomer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C3_TheOwnershipCustomerAndDateFilters_NarrowTheTree()
        Dim W = OpenWindow(DemoCustomerKey)
        Assert.Equal(CloudUser, W.CurrentView.FilterUser)
        Assert.InRange(W.CurrentView.FilterLastModifiedAtFrom.Value, Date.UtcNow.AddDays(-30.1), Date.UtcNow.AddDays(-29.9))

        W.MineCombobox.SelectedItem = W.MineCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "Cloud (SmartDataProd)")
        RunPrivate(W, "MineCombobox_SelectedIndexChanged", W.MineCombobox, EventArgs.Empty)
        Assert.Equal("TorvaVioProd", W.CurrentView.FilterUser)
        Assert.Empty(W.TreeViewCustomer.Nodes(0).Nodes.Cast(Of TreeNode).Where(Function(x) x.Tag IsNot Nothing))

        W.MineCombobox.SelectedItem = W.MineCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "I own Or changed")
        RunPrivate(W, "MineCombobox_SelectedIndexChanged", W.MineCombobox, EventArgs.Empty)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        W.LastModifiedCombobox.SelectedItem = W.LastModifiedCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "Changed last 3 hours")
        RunPrivate(W, "LastModifiedCombobox_SelectedIndexChanged", W.LastModifiedCombobox, EventArgs.Empty)
        Assert.InRange(W.CurrentView.FilterLastModifiedAtFrom.Value, Date.UtcNow.AddHours(-3.1), Date.UtcNow.AddHours(-2.9))
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        W.CustomerComboBox.SelectedItem = SDViewCommon.CustomerNotSelected
        RunPrivate(W, "CustomerComboBox_SelectedIndexChanged", W.CustomerComboBox, EventArgs.Empty)
        Assert.Empty(W.TreeViewCustomer.Nodes(0).Nodes)
        W.CustomerComboBox.SelectedItem = SSObjectKey.GetObjectKey(DemoCustomerKey)
        RunPrivate(W, "CustomerComboBox_SelectedIndexChanged", W.CustomerComboBox, EventArgs.Empty)
        Assert.Equal(DemoCustomerKey, Global.BririNia.My.MySettings.Default.LastCustomerKey)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C4_ExpandingANode_LoadsTheLevelBelowItsChildren()
        Dim W = OpenWindow(DemoCustomerKey)
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        Assert.Equal({"Connections", "Customer Default Parameters", "Scheduled ProcessTypes", "Customer ProcessTypes"}, Texts(Customer.Nodes))
        Dim Scheduled = Customer.Nodes(2)
        Assert.Empty(Scheduled.Nodes)
        RunHandler(Sub() Customer.Expand())
        Assert.Equal({"Daily Hello"}, Texts(Scheduled.Nodes))
        Assert.Empty(Scheduled.Nodes(0).Nodes)
        RunHandler(Sub() Scheduled.Expand())
        Assert.Equal({"Input Parameters", "Script"}, Texts(Scheduled.Nodes(0).Nodes))
        Assert.Equal({"SFTP Connections"}, Texts(Customer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C5_AddingToACollectionOfTheAdminView_SavesTheNewObjectInTheCustomersPartition()
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        Assert.Equal({"Connections", "Customer Default Parameters", "Scheduled Process Types", "Customer Process Types", "Roles", "Teams", "Users"}, Texts(Customer.Nodes))
        For Each Collection In {"Scheduled Process Types", "Customer Process Types", "Roles", "Teams"}
            Dim Key = AddAndSave(W, Customer.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = Collection))
            Assert.Equal(SSObjectKey.GetObjectKey(DemoCustomerKey).Partition, Key.Partition)
            Assert.Equal(CloudUser, Key.KeyOwner)
            Key.DiscardMySSObject(SSObjectKey.EnumCloudReplicationDiscardAction.DiscardLocal)
            Assert.Equal("New", Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)).Name)
        Next
        ' A new customer (the root collection) is its own partition.
        Dim Org = AddAndSave(W, W.TreeViewCustomer.Nodes(0))
        Assert.Equal("Org#" & Org.UID, Org.Partition)
        ' Collections without maintenance take no new children.
        Assert.Null(Run(Function() W.CurrentView.AddNewChildToParentAsync(Customer.Nodes(1))))
    End Sub

    <Fact>
    Public Sub C6_TheMenuOfAnObject_ItsSave_ARefusedStaleSave_AndItsDelete()
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Dim Roles = W.TreeViewCustomer.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Roles")
        Dim Key = AddAndSave(W, Roles)
        Dim Node As New TreeNode With {.Tag = Key}
        Roles.Nodes.Add(Node)
        Assert.True(RunMenuFor(W, Node))
        Assert.True(W.EditObjectStripMenuItem.Available)
        Assert.True(W.SaveObjectToolStripMenuItem.Available)
        Assert.True(W.DeleteObjectToolStripMenuItem.Available)
        Assert.Equal("Delete", W.DeleteObjectToolStripMenuItem.Text)

        ' What the property grid does after an edit, then Save from the menu.
        Dim Role = Run(Function() Key.ToSSObjectAsync(Of CustomerRole)(SSObjectKey.EnumRetrievalMode.LocalOrCloud))
        Role.Name = "Edited Role"
        Role.LastModifiedAt = Now.ToUniversalTime
        Assert.Equal(SSObjectKey.SSObjectDirtyStatus.ChangedLocally, Key.Dirty)
        W.TreeViewCustomer.SelectedNode = Node
        RunHandler(Sub() W.SaveObjectToolStripMenuItem.PerformClick())
        Assert.Equal(SSObjectKey.SSObjectDirtyStatus.NoChange, Key.Dirty)
        Assert.Equal("Edited Role", Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)).Name)
        Assert.Equal("Edited Role", Node.Text)

        ' A copy retrieved before another save is refused.
        Dim Retrieved = Role.LastRetrievedModifiedAt
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        Role.LastRetrievedModifiedAt = Retrieved
        Assert.Equal(SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged, Run(Function() Key.Save(False)))
        Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages, Function(x) x.MessageText.StartsWith("Error_CannotSaveAsCloudChanged"))

        ' Delete (after the confirmation) removes the object from the cloud.
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Delete(True)))
        Assert.Equal(SSAPI.EnumAPIStatus.Warning_DoesNotExist, Run(Function() SSAPI.GetSSObjectAsync(SSObjectKey.GetObjectKey(Key.ToKeyString))).APIStatus)

        ' A role listed under a user is a reference: the menu removes it instead of deleting it.
        Dim UserNode As New TreeNode With {.Tag = SSObjectKey.GetObjectKey(DemoUserKey)}
        W.TreeViewCustomer.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Users").Nodes.Add(UserNode)
        RunHandler(Sub() Call W.FinishAddedNodeRecursive(UserNode))
        Dim Direct = UserNode.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Direct Assigned Roles")
        RunHandler(Sub() Call W.FinishAddedNodeRecursive(Direct))
        Dim Referenced = Direct.Nodes(0)
        Assert.Equal("Administrator", Referenced.Text)
        Assert.True(RunMenuFor(W, Referenced))
        Assert.Equal("Remove Reference", W.DeleteObjectToolStripMenuItem.Text)
        Assert.True(W.DeleteObjectToolStripMenuItem.Available)
        Assert.False(W.EditObjectStripMenuItem.Available)
    End Sub

#End Region

#Region "Helpers"
    ''' <summary>
    ''' A new window, loaded as when it opens (filters, sign-in follow-up, default view), with the
    ''' customer chosen in the customer box when one is given.
    ''' </summary>
    Private Shared Function OpenWindow(CustomerKey As String) As VMainCloudWorker
        Dim W As New VMainCloudWorker
        ' A window that is not shown gives its tool strip's combo box no binding context of its own.
        W.CustomerComboBox.ComboBox.BindingContext = W.BindingContext
        RunPrivate(W, "V_Customer_Maintenance_Load", W, EventArgs.Empty)
        If CustomerKey IsNot Nothing Then
            W.CustomerComboBox.SelectedItem = SSObjectKey.GetObjectKey(CustomerKey)
            RunPrivate(W, "CustomerComboBox_SelectedIndexChanged", W.CustomerComboBox, EventArgs.Empty)
        End If
        Return W
    End Function

    ''' <summary>
    ''' The view's half of "Add New" on a collection node, then the save the handler makes.
    ''' </summary>
    Private Shared Function AddAndSave(W As VMainCloudWorker, Collection As TreeNode) As SSObjectKey
        Dim NewObject = Run(Function() W.CurrentView.AddNewChildToParentAsync(Collection))
        Assert.IsType(Of SSObjectKey)(NewObject)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() NewObject.Save(False)))
        Return CType(NewObject, SSObjectKey)
    End Function

    ''' <summary>
    ''' The context menu as a right click on the node rebuilds it.
    ''' </summary>
    Private Shared Function RunMenuFor(W As VMainCloudWorker, Node As TreeNode) As Boolean
        Return Run(Function() CType(W.GetType.GetMethod("ChangeMenuItemAsync", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(W, {Node}), Task(Of Boolean)))
    End Function

    Private Shared Function Texts(Nodes As TreeNodeCollection) As String()
        Return Nodes.Cast(Of TreeNode).Select(Function(x) x.Text).ToArray
    End Function

    Private Shared Function Run(Of T)(Work As Func(Of Task(Of T))) As T
        Return Task.Run(Work).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Runs a handler and waits until the Async Sub handlers it started have finished.
    ''' </summary>
    Private Shared Sub RunHandler(Handler As Action)
        Dim Tracker As New AsyncSubTracker
        Dim Previous = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(Tracker)
        Try
            Handler()
        Finally
            SynchronizationContext.SetSynchronizationContext(Previous)
        End Try
        Assert.True(Tracker.Idle.Wait(TimeSpan.FromSeconds(60)), "the handler did not finish")
    End Sub

    Private Shared Sub RunPrivate(Target As Object, Name As String, ParamArray Arguments As Object())
        RunHandler(Sub() Target.GetType.GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Target, Arguments))
    End Sub

    ''' <summary>
    ''' Counts the Async Sub methods started under it; continuations go to the thread pool.
    ''' </summary>
    Private Class AsyncSubTracker
        Inherits SynchronizationContext
        Private Running As Integer
        Public ReadOnly Idle As New ManualResetEventSlim(True)
        Public Overrides Sub OperationStarted()
            If Interlocked.Increment(Running) = 1 Then Idle.Reset()
        End Sub
        Public Overrides Sub OperationCompleted()
            If Interlocked.Decrement(Running) = 0 Then Idle.Set()
        End Sub
    End Class

#End Region

End Class
