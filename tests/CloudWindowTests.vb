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

    ''' <summary>
    ''' The tests turn these key texts into SSObjectKey objects through GetObjectKey and compare
    ''' ToKeyString results with them. The customer key repeats its partition as its own object
    ''' part, which matches C5, where a new customer's partition is "Org#" followed by its UID.
    ''' CloudWindowAloneTests reads these constants as well.
    ''' </summary>
    Public Const DemoCustomerKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"
    ''' <summary>
    ''' The seeded scheduled process that appears as "Daily Hello" under the customer's third child
    ''' node. C8 clones it, C7 compares against it, and C13 creates a customer process for it.
    ''' </summary>
    Public Const DailyHelloKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#ScheduledProcess#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a07"
    ''' <summary>
    ''' The script whose tree node reads "Hello Script (M)". Dynamic assignment (DefaultDynamic in
    ''' C12) points a schedule back at this key, and a clone of Daily Hello keeps it as its
    ''' ProcessTypeSSObjectKey.
    ''' </summary>
    Public Const HelloScriptKey As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05"
    ''' <summary>
    ''' The script's version. Freezing the latest version (DefaultNow in C12) points a schedule at
    ''' this key, and GetVersionType reports it as Latest in C12 and C13.
    ''' </summary>
    Public Const HelloVersionKey As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTV#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a06"
    ''' <summary>
    ''' The connection that C8 clones. The clone must carry its three parameters URL, UserName and
    ''' Port, in that order.
    ''' </summary>
    Public Const LocalSftpKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Connection#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a04"
    ''' <summary>
    ''' A user whose "Direct Assigned Roles" node lists "Administrator" as its first child, which C6
    ''' uses to reach a referenced role.
    ''' </summary>
    Public Const DemoUserKey As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#User#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a02"

    ''' <summary>
    ''' A Shared ReadOnly initializer runs Prepare once, on the class's first use, before any test
    ''' body. If an Assert in Prepare throws, the type initializer fails, and each later test fails
    ''' with a TypeInitializationException instead of running against an unprepared seed.
    ''' </summary>
    Private Shared ReadOnly Prepared As Boolean = Prepare()

    ''' <summary>
    ''' Signs in once and saves the seed's script and its version again, so they count as changed
    ''' today by the signed-in user (the views list scripts changed lately by the user).
    ''' </summary>
    Private Shared Function Prepare() As Boolean
        ' The sign-in must succeed before the saves below. Later tests rely on it too: C3 expects
        ' the default user filter to equal CloudUser.
        Assert.True(SignInToCloud())
        ' A background run writes forced messages to the log instead of showing message boxes,
        ' which would block a test host that has no message loop.
        DX.InitialGlobalExecutionParameters.Background = True
        ' Without this, creating a control on a thread with no context installs a
        ' WindowsFormsSynchronizationContext there, and awaits inside Run could then post
        ' continuations to a thread that pumps no messages.
        WindowsFormsSynchronizationContext.AutoInstall = False
        ' The script and its version are each retrieved first (LocalOrCloud), so Save has a local
        ' copy to write back, and then saved unchanged. Save(False) must report OK for both.
        For Each Script In {SSObjectKey.GetObjectKey(HelloScriptKey), SSObjectKey.GetObjectKey(HelloVersionKey)}
            ' Run blocks on the async lambda on a pool thread, so Prepare stays synchronous inside
            ' the type initializer.
            Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Async Function()
                                                         Await Script.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                                         Return Await Script.Save(False)
                                                     End Function))
        Next
        ' The True result only feeds the constructor's check. A failure surfaces as a thrown
        ' assertion, never as False.
        Return True
    End Function

    ''' <summary>
    ''' Each xUnit test gets a new instance, so this constructor forces the shared preparation
    ''' before every test in the class.
    ''' </summary>
    Public Sub New()
        Assert.True(Prepared)
    End Sub

#Region "Jobs"

    <Fact>
    Public Sub C1_SignIn_FillsTheCustomerListAndTheTree()
        ' With Nothing, no customer is chosen. The load handler alone must enable the tree and
        ' fill the customer box after sign-in.
        Dim W = OpenWindow(Nothing)
        Assert.True(W.TreeViewCustomer.Enabled)
        Assert.Contains(W.CustomerComboBox.Items.Cast(Of Object), Function(x) x.ToString = "Demo Customer")
        Assert.Equal("Customer", W.TreeViewCustomer.Nodes(0).Text)
        ' The authentication text must name CloudUser right after its fixed prefix, which shows
        ' the window signed in with the same account Prepare used.
        Assert.StartsWith("EC2 Signed in as " & CloudUser, SSAPI.AuthenticationStatus())
    End Sub

    <Fact>
    Public Sub C2_EachViewMenuItem_BuildsItsTree()
        Dim W = OpenWindow(DemoCustomerKey)
        ' PerformClick calls Async Sub handlers that return at their first await. RunHandler waits
        ' until they have finished, so the asserts below read the rebuilt tree rather than the old
        ' one.
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Assert.IsType(Of SDView_Admin)(W.CurrentView)
        ' The Admin view shows a single "Customer" root whose only child is the customer chosen in
        ' OpenWindow.
        Assert.Equal({"Customer"}, Texts(W.TreeViewCustomer.Nodes))
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        RunHandler(Sub() W.ToolStripMenuItemSchedulingView.PerformClick())
        Assert.IsType(Of SDView_Scheduling)(W.CurrentView)
        ' The Scheduling view's single root text ends in " - " exactly, so a change to that label
        ' breaks this equality.
        Assert.Equal({"Scheduled Process Types - "}, Texts(W.TreeViewCustomer.Nodes))

        RunHandler(Sub() W.ToolStripMenuItem_ProcessView.PerformClick())
        Assert.IsType(Of SDView_Process)(W.CurrentView)
        ' The Process view builds five root nodes, and "Active Processes" comes first. C10 relies
        ' on that order when it expands Nodes(0).
        Assert.Equal(5, W.TreeViewCustomer.Nodes.Count)
        Assert.Equal("Active Processes", W.TreeViewCustomer.Nodes(0).Text)

        RunHandler(Sub() W.ScriptViewToolStripMenuItem.PerformClick())
        Assert.IsType(Of SDView_Script_by_Name)(W.CurrentView)
        ' The script view groups scripts under an "Integration" root. The Hello script shows there
        ' because Prepare saved it as changed today by this user.
        Assert.Equal({"Integration"}, Texts(W.TreeViewCustomer.Nodes))
        Assert.Contains("Hello Script (M)", Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        RunHandler(Sub() W.ProcessTypesViewToolStripMenuItem.PerformClick())
        Assert.IsType(Of SDView_FilteredProcessType)(W.CurrentView)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        ' "Search Scripts by Name..." asks for the word in an input box, then builds this view.
        W.CurrentView = New SDView_Script_by_Name("Hello")
        ' Setting CurrentView and then awaiting StartMainWindow is the part of the menu item that
        ' runs after its input box. StartMainWindow returns a task, so Run waits for the rebuilt
        ' tree.
        Run(Function() W.StartMainWindow())
        Assert.Contains("Hello Script (M)", Texts(W.TreeViewCustomer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C3_TheOwnershipCustomerAndDateFilters_NarrowTheTree()
        Dim W = OpenWindow(DemoCustomerKey)
        ' A fresh window filters by the signed-in user and by a 30-day window. The ±0.1-day
        ' tolerance (about 2.4 hours) absorbs the time between the load handler and this check.
        Assert.Equal(CloudUser, W.CurrentView.FilterUser)
        Assert.InRange(W.CurrentView.FilterLastModifiedAtFrom.Value, Date.UtcNow.AddDays(-30.1), Date.UtcNow.AddDays(-29.9))

        W.MineCombobox.SelectedItem = W.MineCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "Cloud (SmartDataProd)")
        ' Setting SelectedItem alone is not relied upon. The handler is invoked through
        ' RunPrivate, so the Async Sub it starts is tracked and awaited before the asserts.
        RunPrivate(W, "MineCombobox_SelectedIndexChanged", W.MineCombobox, EventArgs.Empty)
        ' Picking another account switches FilterUser to that account's name.
        Assert.Equal("TorvaVioProd", W.CurrentView.FilterUser)
        ' Only nodes that carry a Tag count as listed objects. Untagged nodes that the view may
        ' still add under the root are ignored.
        Assert.Empty(W.TreeViewCustomer.Nodes(0).Nodes.Cast(Of TreeNode).Where(Function(x) x.Tag IsNot Nothing))

        W.MineCombobox.SelectedItem = W.MineCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "I own Or changed")
        RunPrivate(W, "MineCombobox_SelectedIndexChanged", W.MineCombobox, EventArgs.Empty)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        W.LastModifiedCombobox.SelectedItem = W.LastModifiedCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "Changed last 3 hours")
        RunPrivate(W, "LastModifiedCombobox_SelectedIndexChanged", W.LastModifiedCombobox, EventArgs.Empty)
        ' "Changed last 3 hours" moves the lower bound to three hours ago. The tolerance is 0.1
        ' hours, or six minutes either way.
        Assert.InRange(W.CurrentView.FilterLastModifiedAtFrom.Value, Date.UtcNow.AddHours(-3.1), Date.UtcNow.AddHours(-2.9))
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))

        W.CustomerComboBox.SelectedItem = SDViewCommon.CustomerNotSelected
        ' With CustomerNotSelected, the root keeps no children at all, tagged or not.
        RunPrivate(W, "CustomerComboBox_SelectedIndexChanged", W.CustomerComboBox, EventArgs.Empty)
        Assert.Empty(W.TreeViewCustomer.Nodes(0).Nodes)
        W.CustomerComboBox.SelectedItem = SSObjectKey.GetObjectKey(DemoCustomerKey)
        RunPrivate(W, "CustomerComboBox_SelectedIndexChanged", W.CustomerComboBox, EventArgs.Empty)
        ' Choosing a customer also writes its key text into the LastCustomerKey setting, which
        ' this compares directly with the constant.
        Assert.Equal(DemoCustomerKey, Global.BririNia.My.MySettings.Default.LastCustomerKey)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C3_ByUser_LeftEmpty_AppliesIOwnOrChangedAgain()
        Dim W = OpenWindow(DemoCustomerKey)
        ' The handler is invoked inline rather than through RunPrivate, because "By User ..."
        ' opens an input box. RunPrivate's RunHandler pumps no messages, so the box would never be
        ' answered.
        Dim ChooseByUser = Sub(Typed As String)
                               W.MineCombobox.SelectedItem = W.MineCombobox.Items.Cast(Of Object).First(Function(x) x.ToString = "By User ...")
                               RunHandlerAtTheScreen(W, Sub() W.GetType.GetMethod("MineCombobox_SelectedIndexChanged", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(W, {W.MineCombobox, EventArgs.Empty}), Typed)
                           End Sub
        ' An unknown address becomes the filter user as typed, and the tree keeps no tagged object
        ' under the root.
        ChooseByUser("nobody@example.com")
        Assert.Equal("nobody@example.com", W.CurrentView.FilterUser)
        Assert.Empty(W.TreeViewCustomer.Nodes(0).Nodes.Cast(Of TreeNode).Where(Function(x) x.Tag IsNot Nothing))
        ChooseByUser("")
        Assert.Equal("I own Or changed", W.MineCombobox.SelectedItem.ToString)
        Assert.Equal(CloudUser, W.CurrentView.FilterUser)
        Assert.Equal({"Demo Customer"}, Texts(W.TreeViewCustomer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C3_TheAdminView_DoesNotFilterByDate_AndTheOtherViewsKeepTheirDateFilter()
        Dim W = OpenWindow(DemoCustomerKey)
        ' The Admin view switches the date box to "Do Not filter by date" and clears both date
        ' bounds to Nothing.
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Assert.Equal("Do Not filter by date", W.LastModifiedCombobox.SelectedItem.ToString)
        Assert.Null(W.CurrentView.FilterLastModifiedAtFrom)
        Assert.Null(W.CurrentView.FilterLastModifiedAtTo)
        RunHandler(Sub() W.ToolStripMenuItemSchedulingView.PerformClick())
        ' Leaving the Admin view puts a date filter back: the Scheduling view selects "Changed
        ' last 7 days" with a non-null lower bound.
        Assert.Equal("Changed last 7 days", W.LastModifiedCombobox.SelectedItem.ToString)
        Assert.NotNull(W.CurrentView.FilterLastModifiedAtFrom)
    End Sub

    <Fact>
    Public Sub C4_ExpandingANode_LoadsTheLevelBelowItsChildren()
        Dim W = OpenWindow(DemoCustomerKey)
        ' This is the chosen customer's node, the only child of the root. It starts with four
        ' collection nodes in this order.
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        Assert.Equal({"Connections", "Customer Default Parameters", "Scheduled ProcessTypes", "Customer ProcessTypes"}, Texts(Customer.Nodes))
        Dim Scheduled = Customer.Nodes(2)
        ' Before any expansion, the third collection has no children, so loading is lazy.
        Assert.Empty(Scheduled.Nodes)
        ' Expanding a node loads its children's children. After Customer expands, Scheduled holds
        ' Daily Hello, but Daily Hello is still empty until Scheduled itself expands.
        RunHandler(Sub() Customer.Expand())
        Assert.Contains("Daily Hello", Texts(Scheduled.Nodes))
        Assert.Empty(Scheduled.Nodes(0).Nodes)
        RunHandler(Sub() Scheduled.Expand())
        ' After Scheduled expands, Daily Hello gets its two child nodes, "Input Parameters" then
        ' "Script".
        Assert.Equal({"Input Parameters", "Script"}, Texts(Scheduled.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Daily Hello").Nodes))
        ' The same expansion of Customer also filled Connections with its one grouping node.
        Assert.Equal({"SFTP Connections"}, Texts(Customer.Nodes(0).Nodes))
    End Sub

    <Fact>
    Public Sub C5_AddingToACollectionOfTheAdminView_SavesTheNewObjectInTheCustomersPartition()
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        ' In the Admin view, the customer node has seven collections, where the default view
        ' showed four. The labels differ too ("Scheduled Process Types" here, "Scheduled
        ' ProcessTypes" there), so lookups go by the exact text of each view.
        Assert.Equal({"Connections", "Customer Default Parameters", "Scheduled Process Types", "Customer Process Types", "Roles", "Teams", "Users"}, Texts(Customer.Nodes))
        ' These four collections take new children. Each new object must land in the customer's
        ' partition and be owned by the signed-in user.
        For Each Collection In {"Scheduled Process Types", "Customer Process Types", "Roles", "Teams"}
            Dim Key = AddAndSave(W, Customer.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = Collection))
            Assert.Equal(SSObjectKey.GetObjectKey(DemoCustomerKey).Partition, Key.Partition)
            Assert.Equal(CloudUser, Key.KeyOwner)
            ' Dropping the local copy forces the next retrieval to come from the cloud, which
            ' proves the save reached it. A new object is named "New" there.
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
        ' AddAndSave only saves the new role. The test then adds a node tagged with its key, as
        ' the tree would show it.
        Dim Key = AddAndSave(W, Roles)
        Dim Node As New TreeNode With {.Tag = Key}
        Roles.Nodes.Add(Node)
        ' RunMenuFor rebuilds the context menu for the node and reports True once the menu is
        ' ready. The Available flags below are read from that rebuild.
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
        ' The Save menu item saves the selected node's object. Afterwards the key reports
        ' NoChange, the cloud holds the new name, and the node text is refreshed.
        RunHandler(Sub() W.SaveObjectToolStripMenuItem.PerformClick())
        Assert.Equal(SSObjectKey.SSObjectDirtyStatus.NoChange, Key.Dirty)
        Assert.Equal("Edited Role", Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)).Name)
        Assert.Equal("Edited Role", Node.Text)

        ' A copy retrieved before another save is refused.
        Dim Retrieved = Role.LastRetrievedModifiedAt
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        Role.LastRetrievedModifiedAt = Retrieved
        ' The stale copy is refused with Error_CannotSaveAsCloudChanged. The status name also
        ' starts a message in DXStatus, which the next line checks.
        Assert.Equal(SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged, Run(Function() Key.Save(False)))
        Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages, Function(x) x.MessageText.StartsWith("Error_CannotSaveAsCloudChanged"))

        ' Delete (after the confirmation) removes the object from the cloud.
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Delete(True)))
        ' A key rebuilt from the key text is asked of the API directly, and the object must be
        ' reported as not existing.
        Assert.Equal(SSAPI.EnumAPIStatus.Warning_DoesNotExist, Run(Function() SSAPI.GetSSObjectAsync(SSObjectKey.GetObjectKey(Key.ToKeyString))).APIStatus)

        ' A role listed under a user is a reference: the menu removes it instead of deleting it.
        Dim UserNode As New TreeNode With {.Tag = SSObjectKey.GetObjectKey(DemoUserKey)}
        ' A node tagged with the seeded user is attached under "Users". FinishAddedNodeRecursive
        ' builds its children, and each FinishAddedNodeRecursive call must report True.
        W.TreeViewCustomer.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Users").Nodes.Add(UserNode)
        Assert.True(Run(Function() W.FinishAddedNodeRecursive(UserNode)))
        Dim Direct = UserNode.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Direct Assigned Roles")
        Assert.True(Run(Function() W.FinishAddedNodeRecursive(Direct)))
        ' The first role under "Direct Assigned Roles" is the seeded Administrator, listed there
        ' as a reference to the user's role.
        Dim Referenced = Direct.Nodes(0)
        Assert.Equal("Administrator", Referenced.Text)
        Assert.True(RunMenuFor(W, Referenced))
        ' For a referenced object, the delete item is relabelled "Remove Reference" and editing is
        ' hidden.
        Assert.Equal("Remove Reference", W.DeleteObjectToolStripMenuItem.Text)
        Assert.True(W.DeleteObjectToolStripMenuItem.Available)
        Assert.False(W.EditObjectStripMenuItem.Available)
    End Sub

    <Fact>
    Public Sub C7_ReloadTakesTheCloudVersion_AndTheComparisonsListTheChangedFields()
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Dim Teams = W.TreeViewCustomer.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Teams")
        ' A fresh team is added and given its own node, so the reload below has a node to rename.
        Dim Key = AddAndSave(W, Teams)
        Dim Node As New TreeNode With {.Tag = Key}
        Teams.Nodes.Add(Node)
        ' Someone else saves a newer version; this window still holds the older one.
        Dim Local = Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly))
        Dim Other = Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly))
        Other.Name = "Renamed Elsewhere"
        ' OverrideLocalObject makes the renamed copy the key's local object, so Save sends it to
        ' the cloud as "someone else's" save.
        Key.OverrideLocalObject(Other)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        ' Putting the old local copy back leaves the key holding "New" while the cloud holds the
        ' newer save, so Dirty reports ChangedInCloud.
        Key.OverrideLocalObject(Local)
        Assert.Equal(SSObjectKey.SSObjectDirtyStatus.ChangedInCloud, Key.Dirty)

        ' Show Differences between Local and Cloud: the same serializations and comparison.
        Dim Cloud = DXJSON.SerializeToJSON(Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)))
        Dim Mine = DXJSON.SerializeToJSON(Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)))
        Dim Differences = DXJSON.CompareRecursive("New Local", Mine, "Cloud:", Cloud)
        ' CompareRecursive keys each difference by JSON path plus " (changed)". Its value joins
        ' each label, ": " and the value, separated by " | ". The label "Cloud:" therefore yields
        ' "Cloud::", as in "New Local: ""New"" | Cloud:: ""Renamed Elsewhere""".
        Assert.Contains(Differences, Function(x) x.Key = "/name (changed)" AndAlso x.Value = "New Local: ""New"" | Cloud:: ""Renamed Elsewhere""")

        W.TreeViewCustomer.SelectedNode = Node
        ' Reload replaces the local copy with the cloud version. The node text, the local name and
        ' the NoChange status all follow.
        RunHandler(Sub() W.ReloadObjectFromTheCloudToolStripMenuItem.PerformClick())
        Assert.Equal("Renamed Elsewhere", Node.Text)
        Assert.Equal("Renamed Elsewhere", Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)).Name)
        Assert.Equal(SSObjectKey.SSObjectDirtyStatus.NoChange, Key.Dirty)

        ' Compare to another object: the first click keeps this object and waits for the second.
        RunHandler(Sub() W.CompareToAnotherObjectToolStripMenuItem.PerformClick())
        Assert.Equal("Compare to this object", W.CompareToAnotherObjectToolStripMenuItem.Text)
        ' The outer Run awaits GetComparableObjectWithName, which the inner Run's retrieved object
        ' provides asynchronously.
        Dim Daily = Run(Function() Run(Function() SSObjectKey.GetObjectKey(DailyHelloKey).MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)).GetComparableObjectWithName())
        Dim Mine2 = Run(Function() Run(Function() Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CloudOnly)).GetComparableObjectWithName())
        ' A scheduled process and a team serialize differently, so the comparison must report at
        ' least one difference.
        Assert.NotEmpty(DXJSON.CompareRecursive(Daily.ToString, DXJSON.MSerialize(Daily), Mine2.ToString, DXJSON.MSerialize(Mine2)))
    End Sub

    <Fact>
    Public Sub C8_CloneOfAConnection_IsSavedWithItsParameters_AndCopyAsKeyGivesTheKeyText()
        Dim Source = SSObjectKey.GetObjectKey(LocalSftpKey)
        ' Clone takes the target partition and the new name. Here the copy stays in the source's
        ' partition.
        Dim Clone = Run(Function() Source.Clone(Source.Partition, "Clone Of Local SFTP"))
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Clone.Save(False)))
        ' Discarding the local copy makes the following CloudOnly read show what was actually
        ' saved.
        Clone.DiscardMySSObject(SSObjectKey.EnumCloudReplicationDiscardAction.DiscardLocal)
        Dim Cloned = Run(Function() Clone.ToSSObjectAsync(Of CustomerConnection)(SSObjectKey.EnumRetrievalMode.CloudOnly))
        Assert.Equal("Clone Of Local SFTP", Cloned.Name)
        Assert.Equal("SFTP", Cloned.ConnectionTypeName)
        ' The parameters must arrive in the source's order, since the array comparison is
        ' positional.
        Assert.Equal({"URL=127.0.0.1", "UserName=demo", "Port=22"}, Cloned.Parameters.Select(Function(x) $"{x.Name}={x.Value}").ToArray)
        ' A clone gets a new UID even in the same partition.
        Assert.NotEqual(Source.UID, Clone.UID)

        Dim W = OpenWindow(DemoCustomerKey)
        Dim Node As New TreeNode With {.Tag = Source}
        ' The connection is attached as a root node so the menu can be built for it without
        ' expanding the customer.
        W.TreeViewCustomer.Nodes.Add(Node)
        Assert.True(RunMenuFor(W, Node))
        Assert.True(W.CloneThisObjectAndItsScriptToolStripMenuItem.Available)
        ' The "As Key" item shows the full key text in parentheses, so the menu label reproduces
        ' LocalSftpKey exactly.
        Assert.Equal($"As Key ({LocalSftpKey})", W.AsKeyToolStripMenuItem.Text)
        W.TreeViewCustomer.SelectedNode = Nothing
        ' The click runs with no node selected. The test only requires the handler to finish
        ' within RunHandler's wait.
        RunHandler(Sub() W.AsKeyToolStripMenuItem.PerformClick())
    End Sub

    <Fact>
    Public Sub C8_CloneOfAScheduledProcess_AsksItsName_SavesTheCopyInTheSamePartition_AndShowsItInTheTree()
        Dim W = OpenWindow(DemoCustomerKey)
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        RunHandler(Sub() Customer.Expand())
        ' Daily Hello sits under the customer's third child, which the expansion above loaded.
        W.TreeViewCustomer.SelectedNode = Customer.Nodes(2).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Daily Hello")
        Assert.True(RunMenuFor(W, W.TreeViewCustomer.SelectedNode))
        Assert.True(W.CloneThisObjectAndItsScriptToolStripMenuItem.Available)
        ' The clone handler asks the new name in an input box, which RunHandlerAtTheScreen answers
        ' with the given text.
        RunHandlerAtTheScreen(W, Sub() W.CloneThisObjectAndItsScriptToolStripMenuItem.PerformClick(), "Copy Of Daily Hello")
        ' The customer node is fetched again from the tree and expanded, so the copy's node is
        ' loaded before it is looked for.
        Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        RunHandler(Sub() Customer.Expand())
        ' Single requires exactly one node with the copy's name, so a second clone under the same
        ' name would fail here.
        Dim Copy = CType(Customer.Nodes(2).Nodes.Cast(Of TreeNode).Single(Function(x) x.Text = "Copy Of Daily Hello").Tag, SSObjectKey)
        Assert.Equal(SSObjectKey.GetObjectKey(DailyHelloKey).Partition, Copy.Partition)
        Assert.NotEqual(SSObjectKey.GetObjectKey(DailyHelloKey).UID, Copy.UID)
        ' The copy keeps the source's script assignment, the Hello script key.
        Assert.Equal(HelloScriptKey, Run(Function() Copy.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).ProcessTypeSSObjectKey.ToKeyString)
    End Sub

    <Fact>
    Public Sub C9_AFileParameter_IsUploadedDownloadedAndDeleted()
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Dim Scheduled = W.TreeViewCustomer.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Scheduled Process Types")
        ' A new scheduled process gets one visible parameter of type "File" and is saved, so the
        ' window can build nodes for it.
        Dim Key = AddAndSave(W, Scheduled)
        Dim Process = Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly))
        Process.InputParamaters.Add(New ParameterKeyPair With {.Name = "Upload", .ParameterMetadata = New SDParameterMetadata With {.ParameterType = "File", .Visibility = True}})
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        Dim ProcessNode As New TreeNode With {.Tag = Key}
        Scheduled.Nodes.Add(ProcessNode)
        ' Two rounds of FinishAddedNodeRecursive are needed: the first builds "Input Parameters",
        ' the second builds the parameter node under it.
        Assert.True(Run(Function() W.FinishAddedNodeRecursive(ProcessNode)))
        Dim Inputs = ProcessNode.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Input Parameters")
        Assert.True(Run(Function() W.FinishAddedNodeRecursive(Inputs)))
        Dim ParameterNode = Inputs.Nodes(0)
        ' The parameter node is tagged with the ParameterKeyPair itself, not a key. Its
        ' ParentSSObjectKey leads back to the scheduled process.
        Dim Parameter = CType(ParameterNode.Tag, ParameterKeyPair)
        Assert.True(RunMenuFor(W, ParameterNode))
        Assert.True(W.ToolStripMenuItemUploadFile.Available)
        Assert.True(W.ToolStripMenuItemDownloadFile.Available)
        Assert.True(W.ToolStripMenuItemDeleteFile.Available)
        ' For a File parameter, the menu offers the three file items and hides the plain value
        ' editor.
        Assert.False(W.EditParameterValueToolStripMenuItem1.Available)

        ' Upload File (after the file dialog): the attachment, then the parameter's owner is saved.
        Dim Source = Path.Combine(NewTempFolder(), "rates.csv")
        File.WriteAllText(Source, "from;to;rate" & vbCrLf & "EUR;USD;1.1")
        ' UploadAttachment stores the file for the parameter's owner. Parameter.Save(True) then
        ' saves that owner, which gives the parameter its new value in the cloud.
        Assert.True(Run(Function() Parameter.UploadAttachment(Parameter.ParentSSObjectKey, Source)))
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Parameter.Save(True)))
        ' After the upload, the stored value joins the file name and the parameter name with "#",
        ' as in "rates.csv#Upload".
        Assert.Equal("rates.csv#Upload", Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).InputParamaters.Single.Value)

        ' Download File
        Dim Target = Path.Combine(NewTempFolder(), "copy.csv")
        ' DownloadAttachment returns the path it wrote to, here the target passed in, and the
        ' file's text must match the upload byte for byte as read.
        Assert.Equal(Target, Run(Function() Parameter.DownloadAttachment(Parameter.ParentSSObjectKey, Target)))
        Assert.Equal(File.ReadAllText(Source), File.ReadAllText(Target))

        ' Delete File from Cloud
        W.TreeViewCustomer.SelectedNode = ParameterNode
        ' Delete File clears the value both on the parameter object and in the cloud copy.
        RunHandler(Sub() W.ToolStripMenuItemDeleteFile.PerformClick())
        Assert.Null(Parameter.Value)
        Assert.Null(Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).InputParamaters.Single.Value)
        ' With the attachment gone, a download returns Nothing instead of a path.
        Assert.Null(Run(Function() Parameter.DownloadAttachment(Parameter.ParentSSObjectKey, Path.Combine(NewTempFolder(), "gone.csv"))))
    End Sub

    <Fact>
    Public Sub C9_EditingACustomerDefaultParameter_AsksItsValueAsText_AndSavesItToTheCloud()
        ' A default parameter of the customer as its property grid adds one: without metadata.
        Dim Org = Run(Function() SSObjectKey.GetObjectKey(DemoCustomerKey).ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.LocalOrCloud))
        ' This parameter carries a value but no ParameterMetadata.
        Org.InputParamaters.Add(New ParameterKeyPair With {.Name = "Currency", .Value = "EUR"})
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Org.MyObjectKey.Save(False)))
        Dim W = OpenWindow(DemoCustomerKey)
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        ' Expanding the customer loads the default parameters under its second child.
        RunHandler(Sub() Customer.Expand())
        Dim Defaults = Customer.Nodes(1)
        ' The node is found by its tagged parameter's name, since the view's label for it is not
        ' relied on.
        W.TreeViewCustomer.SelectedNode = Defaults.Nodes.Cast(Of TreeNode).First(Function(x) CType(x.Tag, ParameterKeyPair).Name = "Currency")
        Assert.True(RunMenuFor(W, W.TreeViewCustomer.SelectedNode))
        Assert.True(W.EditParameterValueToolStripMenuItem1.Available)
        ' The single parameter's value is asked for in an input box, which receives "USD".
        RunHandlerAtTheScreen(W, Sub() W.EditParameterValueToolStripMenuItem1.PerformClick(), "USD")
        Dim Saved = Run(Function() Org.MyObjectKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.CloudOnly)).InputParamaters.Single(Function(x) x.Name = "Currency")
        Assert.Equal("USD", Saved.Value)
        ' The saved parameter now has metadata of type "Text", which the edit adds when there was
        ' none.
        Assert.Equal("Text", Saved.ParameterMetadata.ParameterType)
    End Sub

    <Fact>
    Public Sub C9_EditParameterValue_OnCustomerDefaultParameters_SavesBothTypedValues()
        ' A customer has no script to compare its default parameters with: both are asked for as text. Region ends
        ' as the seed has it, which other tests use.
        Dim Org = Run(Function() SSObjectKey.GetObjectKey(DemoCustomerKey).ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.LocalOrCloud))
        ' The whole default list is replaced, so exactly these two parameters exist before the
        ' edit.
        Org.InputParamaters = New List(Of ParameterKeyPair) From {New ParameterKeyPair With {.Name = "Region", .Value = "US"}, New ParameterKeyPair With {.Name = "Language", .Value = "en"}}
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Org.MyObjectKey.Save(False)))
        Dim W = OpenWindow(DemoCustomerKey)
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        RunHandler(Sub() Customer.Expand())
        Dim Defaults = Customer.Nodes(1)
        W.TreeViewCustomer.SelectedNode = Defaults
        Assert.True(RunMenuFor(W, Defaults))
        Assert.True(W.EditParameterValueToolStripMenuItem1.Available)
        Dim NewValues As New Dictionary(Of String, String) From {{"Region", "EU"}, {"Language", "de"}}
        ' The dialog shows the parameters in the tree's order.
        RunHandlerAtTheScreen(W, Sub() W.EditParameterValueToolStripMenuItem1.PerformClick(), Defaults.Nodes.Cast(Of TreeNode).Select(Function(x) NewValues(CType(x.Tag, ParameterKeyPair).Name)).ToArray)
        ' Both the cloud copy and the nodes' tags must hold the new values, so the edit updates
        ' the tree's objects as well as saving.
        Assert.Equal(NewValues, Run(Function() Org.MyObjectKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.CloudOnly)).InputParamaters.ToDictionary(Function(x) x.Name, Function(x) x.Value))
        Assert.Equal(NewValues, Defaults.Nodes.Cast(Of TreeNode).Select(Function(x) CType(x.Tag, ParameterKeyPair)).ToDictionary(Function(x) x.Name, Function(x) x.Value))
    End Sub

    <Fact>
    Public Sub C9_EditParameterValue_OnAScheduleInputParameters_SavesBothTypedValues()
        ' A new scheduled process gets two visible Text parameters, both "old", saved before the
        ' window opens.
        Dim Key = NewScheduledProcess("Two Parameters")
        Dim Process = Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly))
        For Each Name In {"Country", "Year"}
            Process.InputParamaters.Add(New ParameterKeyPair With {.Name = Name, .Value = "old", .ParameterMetadata = New SDParameterMetadata With {.ParameterType = "Text", .Visibility = True}})
        Next
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_AdminView.PerformClick())
        Dim ProcessNode As New TreeNode With {.Tag = Key}
        ' The process node is attached by hand under the Admin view's collection, and two
        ' FinishAddedNodeRecursive rounds build its parameter nodes.
        W.TreeViewCustomer.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Scheduled Process Types").Nodes.Add(ProcessNode)
        Assert.True(Run(Function() W.FinishAddedNodeRecursive(ProcessNode)))
        Dim Inputs = ProcessNode.Nodes.Cast(Of TreeNode).First(Function(x) x.Text = "Input Parameters")
        Assert.True(Run(Function() W.FinishAddedNodeRecursive(Inputs)))

        ' Edit Parameter Value on the Input Parameters node: the customer's default parameter makes the lists differ,
        ' the user goes on (Yes) and types both values.
        W.TreeViewCustomer.SelectedNode = Inputs
        Assert.True(RunMenuFor(W, Inputs))
        Assert.True(W.EditParameterValueToolStripMenuItem1.Available)
        ' The answers are used in order. "Yes" closes the question about differing lists through
        ' the timer's second branch, and the parameter dialog then takes one answer per row.
        RunHandlerAtTheScreen(W, Sub() W.EditParameterValueToolStripMenuItem1.PerformClick(), "Yes", "APAC", "2026")
        ' The values are compared in order, so the cloud copy must keep Country before Year.
        Assert.Equal({"APAC", "2026"}, Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).InputParamaters.Select(Function(x) x.Value))
        Assert.Equal({"APAC", "2026"}, Inputs.Nodes.Cast(Of TreeNode).Select(Function(x) CType(x.Tag, ParameterKeyPair).Value))
    End Sub

    <Fact>
    Public Sub C10_ExecuteInTheCloud_SubmitsAProcess_ThatTheProcessViewListsAndThatCanBeCanceled()
        Dim Key = NewScheduledProcess("Run Hello")
        ' Execute In the Cloud, without the parameter dialog.
        Dim Parameters = Run(Function() ParameterKeyPair.GetMergedParameters(Key, False, Nothing))
        Assert.Contains(Parameters, Function(x) x.Name = "Region" AndAlso x.Value = "EU")
        ' CreateProcessForSSObjectAsync returns a process object key. The process then receives
        ' the merged parameters and is saved before it is executed.
        Dim Created = Run(Function() SSAPI.CreateProcessForSSObjectAsync(Key, Parameters))
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Created.APIStatus)
        Dim Process = Run(Function() Created.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud))
        Process.InputParamaters = Parameters
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Created.ProcessObject.Save(True)))
        Assert.True(Run(Function() SSAPI.ExecuteSSObjectAsync(Process.MyObjectKey, Nothing)))
        ' After execution, the cloud copy's status reads Submitted.
        Assert.Equal(SDCustomerProcess.EnumProcessStatus.Submitted, Run(Function() Created.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).StatusEnum)

        Dim W = OpenWindow(DemoCustomerKey)
        RunHandler(Sub() W.ToolStripMenuItem_ProcessView.PerformClick())
        Dim Active = W.TreeViewCustomer.Nodes(0)
        RunHandler(Sub() Active.Expand())
        ' The process node is found by key equality with its Tag, not by text.
        Dim ProcessNode = Active.Nodes.Cast(Of TreeNode).First(Function(x) Created.ProcessObject.Equals(x.Tag))
        ' The node text begins with the schedule's name followed by " (".
        Assert.StartsWith("Run Hello (", ProcessNode.Text)
        Assert.True(RunMenuFor(W, ProcessNode))
        Assert.True(W.ExecuteToolstripMenuitem.Available)
        Assert.True(W.CancelACloudProcessToolStripMenuItem.Available)
        ' A submitted process offers Execute and Cancel but not ExecuteOnline, the reverse of a
        ' schedule's menu in C12.
        Assert.False(W.ExecuteOnline.Available)
        ' Cancel Cloud Process, answered Yes: the current cloud copy (the key already holds the one
        ' the menu loaded) gets the new status and is saved.
        Process = Run(Function() Created.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud))
        Assert.Equal(SDCustomerProcess.EnumProcessStatus.Submitted, Process.StatusEnum)
        Process.StatusEnum = SDCustomerProcess.EnumProcessStatus.Canceling
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Created.ProcessObject.Save(True)))
        ' The cloud stores the status as the text "Canceling", which Status returns.
        Assert.Equal("Canceling", Run(Function() Created.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).Status)
    End Sub

    <Fact>
    Public Sub C11_ScheduleActions_ReachTheSchedulerAndTheirRepliesRead()
        Dim Key = NewScheduledProcess("Scheduled Hello")
        Dim Process = Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly))
        ' A daily rate expression and a time zone are saved on the schedule before any scheduler
        ' call.
        Process.ScheduleCron = "rate(1 day)"
        Process.TimeZone = "Europe/Berlin"
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        ' Before CreateSchedule, GetSchedule reports Error_Other, since there is no schedule to
        ' read.
        Assert.Equal(SSAPI.EnumAPIStatus.Error_Other, Run(Function() SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule)).APIStatus)
        ' Each step is a tuple of an action and the State that GetSchedule must report after it:
        ' create gives ENABLED, disable gives DISABLED, enable gives ENABLED again.
        For Each Step1 In {(ScheduledProcess.EnumScheduleAction.CreateSchedule, "ENABLED"), (ScheduledProcess.EnumScheduleAction.DisableSchedule, "DISABLED"), (ScheduledProcess.EnumScheduleAction.EnableSchedule, "ENABLED")}
            Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() SSAPI.SaveSchedule(Key, Step1.Item1)).APIStatus)
            Dim Reply = Run(Function() SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule))
            Assert.Equal(Step1.Item2, DXJSON.GetJSONParam(Reply.ResponseString, "State"))
        Next
        ' Check Schedule reads the reply this way.
        Dim Schedule = Run(Function() SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule)).ResponseString
        ' The reply's zone name is turned into a TimeZoneInfo by TZConvert, which accepts zone
        ' names of the kind saved above.
        Dim Zone = TimeZoneConverter.TZConvert.GetTimeZoneInfo(DXJSON.GetJSONParam(Schedule, "ScheduleExpressionTimezone"))
        Dim StartDate = DateTimeOffset.Parse(DXJSON.GetJSONParam(Schedule, "StartDate")).DateTime
        ' The next run is computed from the expression and the start date. For a daily rate, it
        ' must fall within the coming day.
        Dim NextRun = ScheduledProcess.GetNextScheduledDateAndTime(DXJSON.GetJSONParam(Schedule, "ScheduleExpression"), StartDate)
        Assert.InRange(NextRun, Date.UtcNow, Date.UtcNow.AddDays(1))
        ' Converting the UTC next run into the zone must shift it by exactly the zone's offset.
        ' For example, an offset of +1 hour turns 10:00 UTC into 11:00, a difference of one hour.
        Assert.Equal(Zone.GetUtcOffset(NextRun), TimeZoneInfo.ConvertTimeFromUtc(NextRun, Zone) - NextRun)

        ' Check Schedule in the window shows a schedule without a start date as well.
        Process.LocalStartDate = Nothing
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.EnableSchedule)).APIStatus)
        Dim W = OpenWindow(DemoCustomerKey)
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        RunHandler(Sub() Customer.Expand())
        W.TreeViewCustomer.SelectedNode = Customer.Nodes(2).Nodes.Cast(Of TreeNode).First(Function(x) Key.Equals(x.Tag))
        Dim Shown As Boolean
        ' CommonScheduleSub shows the schedule in a message box. The lambda stores its result, and
        ' RunHandlerAtTheScreen confirms the box and waits for the Async Sub to finish.
        RunHandlerAtTheScreen(W, Async Sub() Shown = Await W.CommonScheduleSub(ScheduledProcess.EnumScheduleAction.GetSchedule))
        Assert.True(Shown)
        ' Deleting the schedule removes it from the scheduler, after which GetSchedule reports
        ' Error_Other again.
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.DeleteSchedule)).APIStatus)
        Assert.Equal(SSAPI.EnumAPIStatus.Error_Other, Run(Function() SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule)).APIStatus)
    End Sub

    <Fact>
    Public Sub C12_ScriptAssignment_FreezesTheLatestVersion_FollowsTheLatestAgain_AndDisplaysTheVersions()
        Dim Key = NewScheduledProcess("Assigned Hello")
        Dim W = OpenWindow(DemoCustomerKey)
        Dim Customer = W.TreeViewCustomer.Nodes(0).Nodes(0)
        RunHandler(Sub() Customer.Expand())
        Dim Node = Customer.Nodes(2).Nodes.Cast(Of TreeNode).First(Function(x) Key.Equals(x.Tag))
        W.TreeViewCustomer.SelectedNode = Node
        Assert.True(RunMenuFor(W, Node))
        ' A schedule's menu offers ExecuteOnline and assignment, hides Cancel, and checks
        ' automatic assignment while the schedule points at the script key.
        Assert.True(W.ExecuteOnline.Available)
        Assert.True(W.AssignScheduleToolStripMenuItem.Available)
        Assert.False(W.CancelACloudProcessToolStripMenuItem.Available)
        Assert.True(W.AssignToolStripMenuItem.Available)
        Assert.True(W.AutomaticAssignmentToolStripMenuItem.Checked)

        ' DefaultNow stores the current latest version's key on the schedule, and GetVersionType
        ' reports that version as Latest.
        Assert.True(RunAssign(W, "DefaultNow"))
        Assert.Equal(HelloVersionKey, Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).ProcessTypeSSObjectKey.ToKeyString)
        Assert.Equal(SDProcessTypeVersion.EnumScriptAssignmentType.Latest, Run(Function() SDProcessTypeVersion.GetVersionType(SSObjectKey.GetObjectKey(HelloVersionKey))))
        Assert.True(RunMenuFor(W, Node))
        ' After rebuilding the menu, the check mark moves to the current-latest item.
        Assert.True(W.CurrentLatestAssignmentToolStripMenuItem.Checked)

        ' DefaultDynamic points the schedule back at the script key.
        Assert.True(RunAssign(W, "DefaultDynamic"))
        Assert.Equal(HelloScriptKey, Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)).ProcessTypeSSObjectKey.ToKeyString)

        ' Display Versions
        RunHandler(Sub() W.DisplayVersionsToolStripMenuItem.PerformClick())
        ' Display Versions switches to a view of this one script, with the script as the only
        ' root.
        Assert.IsType(Of SDView_Script_by_ID)(W.CurrentView)
        Assert.Equal({"Hello Script (M)"}, Texts(W.TreeViewCustomer.Nodes))
        Dim Versions = W.TreeViewCustomer.Nodes(0).Nodes(0)
        ' Expanding the root loads its children's children, so the versions node gets its entries.
        RunHandler(Sub() W.TreeViewCustomer.Nodes(0).Expand())
        Assert.Equal(1, Versions.Nodes.Count)
        ' The single version's text begins with "* Version 1 (".
        Assert.StartsWith("* Version 1 (", Versions.Nodes(0).Text)
    End Sub

    <Fact>
    Public Sub C14_TheLogShowsThisSessionsMessages_AndItsFolderIsUnderTheMainDirectory()
        ' A TechnicalSilent message still reaches the log.
        DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Cloud window log check", C_Message.InteractionLevel.TechnicalSilent)
        ' ReadLogs returns a DataTable, disposed by the Using block. Its "Message Short Text"
        ' column holds the text added above.
        Using Messages = CScriptWorker.Log.ReadLogs()
            Assert.Contains(Messages.Rows.Cast(Of DataRow), Function(x) x("Message Short Text").ToString = "Cloud window log check")
        End Using
        Assert.True(Directory.Exists(DX.TorvaVioMainDirectory))
        ' The log directory path must begin with the main directory path, which puts it somewhere
        ' under that folder.
        Assert.StartsWith(DX.TorvaVioMainDirectory, CScriptWorker.Log.MyLogDirectory)
    End Sub

    <Fact>
    Public Sub C16_TheSettingsGrid_ListsTheWorkersSettingsByCategory()
        Using Grid As New VPropertyGrid
            Grid.PropertyGridDX.SelectedObject = DX.ScriptWorker
            ' SelectedGridItem is some item of the grid. Walking Parent upward reaches the root,
            ' whose children are the category entries.
            Dim Root = Grid.PropertyGridDX.SelectedGridItem
            Do While Root.Parent IsNot Nothing
                Root = Root.Parent
            Loop
            ' ToDictionary keys categories by label, so two categories sharing a label would throw
            ' here.
            Dim Categories = Root.GridItems.Cast(Of GridItem).ToDictionary(Function(x) x.Label)
            Assert.Contains("SQL Timeout in Seconds", Categories("Performance").GridItems.Cast(Of GridItem).Select(Function(x) x.Label))
            Assert.Contains("API Gateway Address", Categories("Cloud Settings").GridItems.Cast(Of GridItem).Select(Function(x) x.Label))
        End Using
    End Sub

#End Region

#Region "Helpers"
    ''' <summary>
    ''' A new window, loaded as when it opens (filters, sign-in follow-up, default view), with the
    ''' customer chosen in the customer box when one is given.
    ''' </summary>
    Friend Shared Function OpenWindow(CustomerKey As String) As VMainCloudWorker
        ' The window is created but never shown, so its Load event never fires and the handlers
        ' are called directly.
        Dim W As New VMainCloudWorker
        ' A window that is not shown gives its tool strip's combo box no binding context of its own.
        W.CustomerComboBox.ComboBox.BindingContext = W.BindingContext
        ' The private load handler runs through RunPrivate, so its Async Sub parts (filters,
        ' sign-in follow-up, default view) finish before the window is returned.
        RunPrivate(W, "V_Customer_Maintenance_Load", W, EventArgs.Empty)
        If CustomerKey IsNot Nothing Then
            ' The key object from GetObjectKey is compared with the combo box items. The handler
            ' then builds the tree for that customer.
            W.CustomerComboBox.SelectedItem = SSObjectKey.GetObjectKey(CustomerKey)
            RunPrivate(W, "CustomerComboBox_SelectedIndexChanged", W.CustomerComboBox, EventArgs.Empty)
        End If
        Return W
    End Function

    ''' <summary>
    ''' The view's half of "Add New" on a collection node, then the save the handler makes.
    ''' </summary>
    Private Shared Function AddAndSave(W As VMainCloudWorker, Collection As TreeNode) As SSObjectKey
        ' The view creates the object without a node or a save. The object must come back as an
        ' SSObjectKey before it is saved.
        Dim NewObject = Run(Function() W.CurrentView.AddNewChildToParentAsync(Collection))
        Assert.IsType(Of SSObjectKey)(NewObject)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() NewObject.Save(False)))
        Return CType(NewObject, SSObjectKey)
    End Function

    ''' <summary>
    ''' The context menu as a right click on the node rebuilds it.
    ''' </summary>
    Private Shared Function RunMenuFor(W As VMainCloudWorker, Node As TreeNode) As Boolean
        ' ChangeMenuItemAsync is private and returns Task(Of Boolean). Invoke starts it on Run's
        ' pool thread, and Run waits for that task's result.
        Return Run(Function() CType(W.GetType.GetMethod("ChangeMenuItemAsync", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(W, {Node}), Task(Of Boolean)))
    End Function

    ''' <summary>
    ''' A new scheduled process of the demo customer that runs the demo script, added and saved as
    ''' the Admin view adds one.
    ''' </summary>
    Private Shared Function NewScheduledProcess(Name As String) As SSObjectKey
        ' A bare Admin view and a hand-built collection node stand in for the tree. The
        ' ViewCollection carries the customer, the partition collection type, the object type and
        ' add/remove maintenance, as the Admin view's collection does.
        Dim View As New SDView_Admin
        Dim Collection As New TreeNode With {.Tag = New ViewCollection With {.ParentSSObjectKey = SSObjectKey.GetObjectKey(DemoCustomerKey), .CollectionType = EnumCollectType.SDObjectsByPartition, .NewObjectType = "ScheduledProcess", .ChildrenMaintenance = EnumChildrenMaintenance.CanAddAndRemove}}
        Dim Key = CType(Run(Function() View.AddNewChildToParentAsync(Collection)), SSObjectKey)
        ' The new key's local copy is named and assigned the Hello script before its first save.
        Dim Process = Run(Function() Key.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly))
        Process.Name = Name
        Process.ProcessTypeSSObjectKey = SSObjectKey.GetObjectKey(HelloScriptKey)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Run(Function() Key.Save(False)))
        Return Key
    End Function

    Private Shared Function RunAssign(W As VMainCloudWorker, AssignType As String) As Boolean
        ' The assignment enum is taken from the method's first parameter, so callers can name the
        ' value as text. Enum.Parse throws on an unknown name.
        Dim Method = W.GetType.GetMethod("AssignLogicAsync", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim Value = [Enum].Parse(Method.GetParameters()(0).ParameterType, AssignType)
        Return Run(Function() CType(Method.Invoke(W, {Value}), Task(Of Boolean)))
    End Function

    Private Shared Function Texts(Nodes As TreeNodeCollection) As String()
        ' Node texts in tree order, so array asserts check order as well as content.
        Return Nodes.Cast(Of TreeNode).Select(Function(x) x.Text).ToArray
    End Function

    Friend Shared Function Run(Of T)(Work As Func(Of Task(Of T))) As T
        ' Task.Run starts the work on a pool thread with no synchronization context, so its awaits
        ' resume on the pool, and blocking here on GetResult cannot wait on a continuation queued
        ' to this thread. GetResult rethrows the task's own exception rather than an
        ' AggregateException.
        Return Task.Run(Work).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Runs a handler and waits until the Async Sub handlers it started have finished.
    ''' </summary>
    Friend Shared Sub RunHandler(Handler As Action)
        ' Async Sub methods report OperationStarted and OperationCompleted to the current context.
        ' Installing the tracker around the handler makes every Async Sub it starts count toward
        ' Idle.
        Dim Tracker As New AsyncSubTracker
        Dim Previous = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(Tracker)
        Try
            Handler()
        Finally
            ' The previous context is restored even when the handler throws, so the test thread is
            ' not left on the tracker.
            SynchronizationContext.SetSynchronizationContext(Previous)
        End Try
        ' If the handler starts no Async Sub, Idle is still set and the wait returns at once.
        ' Otherwise it returns when the count falls back to zero.
        Assert.True(Tracker.Idle.Wait(TimeSpan.FromSeconds(60)), "the handler did not finish")
    End Sub

    ''' <summary>
    ''' RunHandler for a handler that opens dialogs: its continuations come back to this thread, as to the
    ''' program's UI thread with the window as its main form, which pumps messages meanwhile. An input box
    ''' or the parameter dialog takes the next of Typed as its text; every dialog is confirmed with OK.
    ''' </summary>
    Private Shared Sub RunHandlerAtTheScreen(W As VMainCloudWorker, Handler As Action, ParamArray Typed As String())
        ' Answers are used in the order given. Assert.Empty at the end requires that every one of
        ' them was consumed.
        Dim Answers As New Queue(Of String)(Typed)
        ' Seen lets each dialog be answered once, even though it stays open across several timer
        ' ticks.
        Dim Seen As New HashSet(Of Form)
        ' A WinForms timer ticks only while this thread pumps messages, either in DoEvents below
        ' or in a modal dialog's own loop.
        Dim User As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler User.Tick, Sub()
                                  ' The last visible modal form in Application.OpenForms is taken
                                  ' as the dialog on top.
                                  Dim Dialog = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.Visible)
                                  If Dialog Is Nothing OrElse Not Seen.Add(Dialog) Then Return
                                  Dim Parameters = TryCast(Dialog, VUserParameterInput)
                                  If Parameters IsNot Nothing Then
                                      ' Each row of the parameter dialog takes the next answer in
                                      ' the first child of its column-1 cell. OK is then clicked.
                                      For Row = 0 To Parameters.UCs.Count - 1
                                          Parameters.TLP_Main.GetControlFromPosition(1, Row).Controls(0).Text = Answers.Dequeue
                                      Next
                                      Parameters.ToolStripButtonOK.PerformClick()
                                  ElseIf Answers.Count > 0 AndAlso Answers.Peek = "Yes" Then
                                      Answers.Dequeue()
                                      Dialog.DialogResult = DialogResult.Yes
                                  Else
                                      ' Any other dialog gets the next answer in its first
                                      ' TextBox, if it has one, and is closed with OK.
                                      Dim Input = Dialog.Controls.OfType(Of TextBox).FirstOrDefault
                                      If Input IsNot Nothing Then Input.Text = Answers.Dequeue
                                      Dialog.DialogResult = DialogResult.OK
                                  End If
                              End Sub
        ' UiThread makes the tracker BeginInvoke continuations onto the window's thread, which is
        ' this test thread, so they run only while it pumps.
        Dim Tracker As New AsyncSubTracker With {.UiThread = W}
        ' The context and DX.MainForm are saved as a tuple so the Finally block can restore both.
        Dim Previous = (SynchronizationContext.Current, DX.MainForm)
        ' The continuations and the parameter dialog go through the window's handle.
        Dim Handle = W.Handle
        DX.MainForm = W
        SynchronizationContext.SetSynchronizationContext(Tracker)
        Try
            User.Start()
            Handler()
            Dim Until = Date.UtcNow.AddSeconds(60)
            ' The loop waits 5 ms for Idle and then pumps messages, which runs the queued
            ' continuations, any modal dialog and the timer's ticks. After 60 seconds, the Assert
            ' stops the test.
            Do Until Tracker.Idle.Wait(5)
                Assert.True(Date.UtcNow < Until, "the handler did not finish")
                Application.DoEvents()
            Loop
        Finally
            ' The timer is disposed before the context and main form are restored, so no tick
            ' answers a dialog after the handler's wait has ended.
            User.Dispose()
            SynchronizationContext.SetSynchronizationContext(Previous.Current)
            DX.MainForm = Previous.MainForm
        End Try
        ' Unused answers mean the handler opened fewer dialogs or rows than the test expected.
        Assert.Empty(Answers)
    End Sub

    Private Shared Sub RunPrivate(Target As Object, Name As String, ParamArray Arguments As Object())
        ' Nonpublic instance methods are found by name. Exceptions from the handler reach the test
        ' wrapped in a TargetInvocationException.
        RunHandler(Sub() Target.GetType.GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Target, Arguments))
    End Sub

    ''' <summary>
    ''' Counts the Async Sub methods started under it, also those started by its continuations,
    ''' which run on the thread pool under it.
    ''' </summary>
    Private Class AsyncSubTracker
        Inherits SynchronizationContext
        ''' <summary>
        ''' This is the number of tracked Async Sub methods still running, changed only through
        ''' Interlocked because they complete on pool threads.
        ''' </summary>
        Private Running As Integer
        ''' <summary>
        ''' Idle starts set, so nothing counts as running until the first OperationStarted.
        ''' </summary>
        Public ReadOnly Idle As New ManualResetEventSlim(True)
        ''' <summary>When set, the continuations run on the thread of this control instead of the pool.</summary>
        Public UiThread As Control
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' With a UI control, the callback is queued to that control's thread, and the tracker
            ' context there comes from RunHandlerAtTheScreen's setting.
            If UiThread IsNot Nothing Then UiThread.BeginInvoke(d, state) : Return
            ThreadPool.QueueUserWorkItem(Sub(s)
                                             ' The pool thread takes the tracker as its context
                                             ' while the callback runs, so awaits and Async Subs
                                             ' inside it post back here and are counted.
                                             SetSynchronizationContext(Me)
                                             Try
                                                 d(s)
                                             Finally
                                                 ' The pool thread is reused for other work, so the
                                                 ' context is cleared after the callback.
                                                 SetSynchronizationContext(Nothing)
                                             End Try
                                         End Sub, state)
        End Sub
        Public Overrides Sub OperationStarted()
            ' Only the step from 0 to 1 resets Idle. For example, two Async Subs raise the count
            ' to 2, and Idle stays reset until both have completed.
            If Interlocked.Increment(Running) = 1 Then Idle.Reset()
        End Sub
        Public Overrides Sub OperationCompleted()
            ' Only the step back to 0 sets Idle, which releases RunHandler's wait.
            If Interlocked.Decrement(Running) = 0 Then Idle.Set()
        End Sub
    End Class

#End Region

End Class

''' <summary>
''' Cloud window jobs that sign out or change the program's start parameters: they run alone,
''' after the other tests, and leave the session signed in again.
''' </summary>
<Collection(CloudWindowAloneTests.Name)>
Public Class CloudWindowAloneTests

    ''' <summary>
    ''' The collection's name ties the class to its definition below.
    ''' </summary>
    Public Const Name As String = "Cloud window, alone"

    ''' <summary>
    ''' DisableParallelization keeps this collection from running in parallel with the others, since
    ''' its tests change the program's start parameters, settings and environment.
    ''' </summary>
    <CollectionDefinition(Name, DisableParallelization:=True)>
    Public Class Definition
    End Class

    Public Sub New()
        ' Each test signs in again and restores the background mode, so it does not depend on
        ' state left by an earlier test.
        Assert.True(SignInToCloud())
        DX.InitialGlobalExecutionParameters.Background = True
    End Sub

    <Fact>
    Public Sub C13_MaintainScript_SavesAProcessForTheScript_WhoseLaunchUrlStartsTheScriptWindow()
        Dim Customer = SSObjectKey.GetObjectKey(CloudWindowTests.DemoCustomerKey)
        Dim Scheduled = SSObjectKey.GetObjectKey(CloudWindowTests.DailyHelloKey)
        ' Maintain Script: a process of the customer for the scheduled process, saved before the launch.
        Dim ProcessKey = CloudWindowTests.Run(Function() SDCustomerProcess.CreateProcess(Scheduled, Customer))
        Dim Process = CloudWindowTests.Run(Function() ProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly))
        Assert.Equal(CloudWindowTests.HelloVersionKey, Process.ProcessTypeVersionSSObjectKey.ToKeyString)
        Assert.Equal(SDProcessTypeVersion.EnumScriptAssignmentType.Latest, CloudWindowTests.Run(Function() SDProcessTypeVersion.GetVersionType(Process.ProcessTypeVersionSSObjectKey)))
        ' The process is saved before its launch URL is built.
        Assert.Equal(SSAPI.EnumAPIStatus.OK, CloudWindowTests.Run(Function() ProcessKey.Save(True)))
        ' The launch URL, as LaunchWorker builds it, read by the program's start.
        Dim Started = StartFrom(V_File_Utility.GetParameters(ProcessKey, Customer, Nothing, "Local", False))
        Assert.Equal(ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut, Started.ExecutionMode)
        Assert.Equal(ProcessKey.ToKeyString, Started.ExecutingSSObjectKeyString)
        Assert.Equal(CloudWindowTests.DemoCustomerKey, Started.CustomerSSObjectKeyString)
        ' Background is False in the resulting parameters. StartFrom starts from a fresh
        ' ExecutionParameters, not from the shared one this class sets to True.
        Assert.False(Started.Background)
        ' New Script: no process, an empty local script.
        Started = StartFrom(V_File_Utility.GetParameters(Nothing, Customer, "", "Local", False))
        Assert.Equal(ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut, Started.ExecutionMode)
        Assert.Equal("", Started.LocalScript)
    End Sub

    <Fact>
    Public Sub C15_TheInstanceIsCheckedCreatedCleanedAndRemoved_ThroughTheLocalDBTool_AndAFailedConnectionIsReported()
        ' The LocalDB tool's stand-in on PATH, with its own list of instances.
        Dim Tool = Path.Combine(RepoRoot, "stubs", "SqlLocalDB", "bin", "Debug", "net48")
        ' The instance list lives in a new temporary folder, so every run starts without earlier
        ' instances.
        Dim Instances = Path.Combine(NewTempFolder(), "instances.txt")
        ' The tool's folder goes first on PATH, so it is found before any other copy of the tool.
        Environment.SetEnvironmentVariable("PATH", Tool & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("DX_SQLLOCALDB_INSTANCES", Instances)
        ' The settings are set without saving them (the settings' own setters save at once).
        Dim Settings = Global.BririNia.My.MySettings.Default
        ' Both settings are captured together, and the Finally block puts them back.
        Dim Saved = (Settings.SQLInstanceName, Settings.InternalDBConn)
        ' The random eight-character suffix keeps the name apart from any instance already listed.
        Dim Name = $"DX_{Guid.NewGuid.ToString("N").Substring(0, 8)}"
        Settings.SQLInstanceName = Name
        Settings.InternalDBConn = "(localdb)\<DX_LOCAL>;Integrated Security=True;MultipleActiveResultSets=True;"
        Try
            ' An instance not yet in the list is reported as missing or unavailable.
            Assert.Equal(BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_InstanceMissingOrUnavailable, CloudWindowTests.Run(Function() BLC_SQLLocalDB.CheckMyInternalSQLServer()))
            ' Create New
            Assert.True(CloudWindowTests.Run(Function() BLC_SQLLocalDB.CreateLocalDbInstance()))
            ' Creating the instance adds its name to the list file.
            Assert.Contains(Name, File.ReadAllLines(Instances))
            ' Check: the instance is listed, but no SQL Server answers here.
            Assert.Equal(BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_UnableToConnectToInstance, CloudWindowTests.Run(Function() BLC_SQLLocalDB.CheckMyInternalSQLServer()))
            Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages, Function(x) x.MessageText = $"Unable to connect to LocalDB Instance {Name} ")
            ' Clean
            Assert.False(CloudWindowTests.Run(Function() BLC_SQLLocalDB.RemoveDXSQlServerDatabases()))
            Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages, Function(x) x.MessageText = $"Unable to remove Internal Databases from Instance {Name}")
            ' Remove
            Assert.True(CloudWindowTests.Run(Function() BLC_SQLLocalDB.RemoveDXSQlServerInstance()))
            ' Removal may show up in the list file later, so the file is polled every 200 ms for
            ' up to 20 seconds before the final check.
            Dim Until = Date.UtcNow.AddSeconds(20)
            Do While File.ReadAllLines(Instances).Contains(Name) AndAlso Date.UtcNow < Until
                Threading.Thread.Sleep(200)
            Loop
            Assert.DoesNotContain(Name, File.ReadAllLines(Instances))
        Finally
            ' Restoring through the setters puts back the values saved before the test.
            Settings.SQLInstanceName = Saved.SQLInstanceName
            Settings.InternalDBConn = Saved.InternalDBConn
        End Try
    End Sub

    ''' <summary>
    ''' The start parameters the program takes from a protocol URL with these parameters.
    ''' </summary>
    Private Shared Function StartFrom(Parameters As Dictionary(Of String, String)) As ExecutionParameters
        ' Each key and value is escaped separately and the pairs are joined with "&". For example,
        ' a key "a b" with the value "c&d" becomes "a%20b=c%26d".
        Dim Url = $"SMARTDATA://open?{String.Join("&", Parameters.Select(Function(kv) $"{Uri.EscapeDataString(kv.Key)}={Uri.EscapeDataString(kv.Value)}"))}"
        Dim Saved = DX.InitialGlobalExecutionParameters
        ' The start handler writes into the shared parameters, so a fresh object is installed and
        ' read back afterwards.
        DX.InitialGlobalExecutionParameters = New ExecutionParameters
        Try
            ' HandleProtocolActivation is a private shared method of the application class and is
            ' reached by reflection with the built URL.
            GetType(VMainCloudWorker).Assembly.GetType("BririNia.My.MyApplication").GetMethod("HandleProtocolActivation", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {New Uri(Url)})
            Return DX.InitialGlobalExecutionParameters
        Finally
            ' The saved parameters return even if the handler throws, so later tests keep their
            ' background mode.
            DX.InitialGlobalExecutionParameters = Saved
        End Try
    End Function

End Class
