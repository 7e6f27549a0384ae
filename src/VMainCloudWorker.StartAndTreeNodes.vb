' Builds and maintains the customer tree view. On startup it checks authentication, asks the
' current view for the root objects and adds one node for each. It then fills each root node's
' children through FinishAddedNodeRecursive, starting all of these calls before awaiting them
' together. Child loading goes only one level deep: children are added and repainted, but their
' own children are not fetched. Adding an object from the context menu saves it, inserts it under
' the selected collection node, repaints nearby ancestors and may open it for editing. A
' right-click selects the node under the cursor and rebuilds the context menu before it is used.
Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns False only when not authenticated, leaving the tree empty, grey and disabled.
    ''' Otherwise it returns True, even when loading throws, because the exception is logged and not
    ''' rethrown.
    ''' </summary>
    Public Async Function StartMainWindow() As Task(Of Boolean)

        NormalizeTreeViewFonts(TreeViewCustomer)
        Text = "SmartData"
        DX.ScriptWorker.DXStatus.Analyze()


        ' The tree is cleared before the authentication check, so an unauthenticated window shows
        ' no stale nodes.
        TreeViewCustomer.Nodes.Clear()

        If Await SSAPI.IsAuthenticated() = False Then
            'before proceeding it is understood that we are authenticated.
            Me.TreeViewCustomer.BackColor = Color.Gray
            Me.TreeViewCustomer.Enabled = False
            Return False
        Else
            Me.TreeViewCustomer.BackColor = Color.White
            Me.TreeViewCustomer.Enabled = True
        End If


        ' BusyState is set outside the Try, but the Finally always resets it and calls EndUpdate,
        ' so an exception cannot leave the form busy or frozen.
        BusyState(True)


        Try


            TreeViewCustomer.BeginUpdate() ' Suspend UI updates
            'Async in/out structure.


            'This operation depends on the current View.
            'the current view determines the objects that are stored as root level objects..
            'We can not create any root level objects if the Current view is not set.


            ' Prepare our async calls
            Dim TaskList As New List(Of Task(Of Boolean))

            ' Load top level nodes on startup.
            Dim Contents As List(Of ISDGenericObject) = Await CurrentView.GetParentChildrenAsync(Nothing)

            ' A Nothing or an empty result both produce a single placeholder node with Tag
            ' Nothing. FinishAddedNodeRecursive still queries the view for that node, so it may
            ' gain status children such as "Login required".
            If Contents IsNot Nothing AndAlso Contents.Count > 0 Then

                For Each item As ISDGenericObject In Contents
                    Dim TopLevelNode As New TreeNode
                    TopLevelNode.Text = item.ToString
                    TopLevelNode.Tag = item
                    TreeViewCustomer.Nodes.Add(TopLevelNode)
                    ' Each task is started without being awaited here, so all root nodes load
                    ' their children before the single Task.WhenAll below.
                    TaskList.Add(FinishAddedNodeRecursive(TopLevelNode))
                Next

            Else
                Dim TopLevelNode As New TreeNode
                TopLevelNode.Text = "No objects are available to display in the current view. Check your View Filters!"
                TopLevelNode.Tag = Nothing
                TreeViewCustomer.Nodes.Add(TopLevelNode)
                TaskList.Add(FinishAddedNodeRecursive(TopLevelNode))
            End If

            ' Wait for all async calls to complete
            Dim CreateNodeList As Boolean() = Await Task.WhenAll(TaskList)

            If CreateNodeList.Length = 0 Then
                'No items are available: 
                '1. Login Information is not available
                '2. SmartData is in offline mode.
                'Show SmartData status.
            End If


            ' A lone root node, including the placeholder, is expanded automatically so its
            ' children or status text show at once.
            If TreeViewCustomer.Nodes.Count = 1 Then TreeViewCustomer.Nodes(0).Expand()
            CompareToAnotherObjectToolStripMenuItem.Text = "Compare To another Object"
        Catch ex As Exception
            Dim TestingException As Exception = ex
            ' Logged at TechnicalSilent level; the caller still receives True.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Internal Error", TestingException.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
            BusyState(False)
            TreeViewCustomer.EndUpdate() ' Resume UI updates
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Repaints the node, then, unless DoNotProcessChildren is set, replaces its children with
    ''' those the view returns. Each child is processed with DoNotProcessChildren True, so it is
    ''' only repainted and the recursion stops after one level. Returns False when the view returns
    ''' Nothing.
    ''' </summary>
    Public Async Function FinishAddedNodeRecursive(ByVal NewNode As TreeNode, Optional ByVal DoNotProcessChildren As Boolean = False) As Task(Of Boolean)


        RePaintNode(NewNode)
        If DoNotProcessChildren = True Then
            'Not processing child nodes
            Return True
        End If

        Dim ChildNodes As TreeNodeCollection = NewNode.Nodes

        ' Clearing first means that calling this again on a loaded node rebuilds its children
        ' instead of duplicating them.
        ChildNodes.Clear()

        Dim Contents As List(Of ISDGenericObject) = Await CurrentView.GetParentChildrenAsync(NewNode)


        ' Only Nothing counts as an error; an empty list leaves the node without children and
        ' returns True.
        If Contents Is Nothing Then
            'An error occured or there are no objects to be retrieved. 
            'Check for error conditions.
            Select Case SSAPI.AuthenticationMode
                ' The status text depends on SSAPI.AuthenticationMode at this moment. Every status
                ' node has Tag Nothing, so code that reads Tag must allow Nothing.
                Case SSAPI.EnumAuthenticationMode.WorkingOffLine
                    Dim TextNode As New TreeNode
                    TextNode.Text = $"SmartData Is Set To work off-line"
                    TextNode.Tag = Nothing
                    TextNode.BackColor = Me.OffLineColor
                    ChildNodes.Add(TextNode)
                Case SSAPI.EnumAuthenticationMode.LoginRequired
                    Dim TextNode As New TreeNode
                    TextNode.Text = $"Login required"
                    TextNode.Tag = Nothing
                    TextNode.BackColor = Me.OffLineColor
                    ChildNodes.Add(TextNode)
                Case Else
                    Dim TextNode As New TreeNode
                    TextNode.Text = $"SmartData connection Error"
                    TextNode.Tag = Nothing
                    TextNode.BackColor = Me.OffLineColor
                    ChildNodes.Add(TextNode)
            End Select



            Return False
        End If


        ' Create child nodes
        For Each child As ISDGenericObject In Contents
            Dim ChildNode As New TreeNode
            ChildNode.Text = child.ToString
            ChildNode.Tag = child
            ChildNodes.Add(ChildNode)
            ' Each child is awaited in turn, so children are repainted in list order.
            Await FinishAddedNodeRecursive(ChildNode, True)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Acts only when the selected node's Tag is a ViewCollection; any other selection does
    ''' nothing.
    ''' </summary>
    Private Async Sub AddNewChildNode(sender As Object, e As EventArgs) Handles AddNewObjectToolStripMenuItem.Click
        'This fails when attempting to add a new type of object that is not yet supported.

        Dim TheNode As TreeNode = TreeViewCustomer.SelectedNode
        Dim TheChildNodes As TreeNodeCollection = If(TheNode IsNot Nothing, TheNode.Nodes, Nothing)
        If TheNode IsNot Nothing AndAlso TheNode.Tag IsNot Nothing _
            AndAlso TypeOf (TheNode.Tag) Is ViewCollection Then


            Dim SelectedViewCollection As ViewCollection = TheNode.Tag
            ' The view receives the tree node itself. A Nothing result is reported and ends the
            ' handler before anything is inserted.
            Dim NewObject As ISDGenericObject = Await CurrentView.AddNewChildToParentAsync(TheNode, Nothing)

            If NewObject Is Nothing Then

                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Object was not added", C_Message.InteractionLevel.TechnicalForceInteraction)
                Exit Sub
            End If

            Dim SaveStatus As SSAPI.EnumAPIStatus
            ' Reference collections skip Save here and are treated as OK.
            If (SelectedViewCollection.CollectionType = EnumCollectType.SDObjectReferences) Then
                SaveStatus = SSAPI.EnumAPIStatus.OK
            Else
                SaveStatus = Await NewObject.Save(False)
            End If


            ' Warning_SavedWithErrors passes this check and is reported as a warning below. Any
            ' other non-OK status stops the handler before a node is added.
            If (SaveStatus <> SSAPI.EnumAPIStatus.OK) AndAlso (SaveStatus <> SSAPI.EnumAPIStatus.Warning_SavedWithErrors) Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, String.Format("Unable To save new object: {0}", SaveStatus), C_Message.InteractionLevel.TechnicalForceInteraction)
                Exit Sub
            End If

            If SaveStatus = SSAPI.EnumAPIStatus.Warning_SavedWithErrors Then
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xWarning, String.Format("{0} was saved but had errors. Please check the error log", NewObject.ToString), C_Message.InteractionLevel.TechnicalForceInteraction)
            End If

            Dim NewChild As New TreeNode
            NewChild.Text = NewObject.ToString
            NewChild.Tag = NewObject
            Dim NewNode As TreeNode = NewChild
            TheChildNodes.Add(NewNode)

            RePaintNode(NewNode)

            '03/01/25 Just Update the Parent and The Grandparent
            If TheNode.Parent IsNot Nothing Then
                ' Runs only when the selected node has a parent. If that parent is a root node,
                ' its Parent is Nothing, and RePaintNode receives Nothing.
                RePaintNode(TheNode.Parent)
                RePaintNode(TheNode.Parent.Parent)
            End If

            ' Loads one level of the new object's children, the same way as at startup.
            Dim Result As Boolean = Await FinishAddedNodeRecursive(NewNode)

            If Result = True Then
            End If

            NewNode.EnsureVisible()

            Dim EditEnabled As Boolean = True

            ' EditEnabled is True, so each case compares True with a type test. For example,
            ' SDObjectInputParameters makes the second case True = True, which matches and skips
            ' editing. Only types outside the three listed ones reach EditObjectOfNode.
            Select Case True
                Case EditEnabled = (SelectedViewCollection.CollectionType = EnumCollectType.SDObjectReferences)
                Case EditEnabled = (SelectedViewCollection.CollectionType = EnumCollectType.SDObjectInputParameters)
                Case EditEnabled = (SelectedViewCollection.CollectionType = EnumCollectType.SDObjectOutputParameters)
                Case Else
                    Await EditObjectOfNode(NewNode, True)
            End Select


            If TheNode IsNot Nothing AndAlso TheNode.Tag IsNot Nothing _
                    AndAlso TypeOf (TheNode.Tag) Is ViewCollection _
                    AndAlso DirectCast(TheNode.Tag, ViewCollection).CollectionType = EnumCollectType.SDObjectReferences Then


            Else


            End If
        End If

    End Sub

    Private Async Sub treeviewcustomer_mouseup(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TreeViewCustomer.MouseUp
        Try

            If e.Button = MouseButtons.Right Then

                Dim node As TreeNode = TreeViewCustomer.GetNodeAt(e.Location)
                If node IsNot Nothing Then
                    ' Selecting the clicked node matters because AddNewChildNode and the other
                    ' menu handlers read SelectedNode.
                    TreeViewCustomer.SelectedNode = node

                    ' The menu is disabled while ChangeMenuItemAsync runs so its items cannot be
                    ' used half-updated. The Catch re-enables it so a failure does not leave it
                    ' disabled.
                    ContextMenuStripCustomer.Enabled = False
                    Await ChangeMenuItemAsync(node)
                    ContextMenuStripCustomer.Enabled = True

                    RePaintNode(node)
                End If

            End If
        Catch ex As Exception
            Dim TestingException As Exception = ex
            ContextMenuStripCustomer.Enabled = True
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, TestingException.ToString, TestingException.InnerException, C_Message.InteractionLevel.TechnicalSilent)

        End Try
    End Sub


End Class
