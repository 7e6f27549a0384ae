' Menu handlers on the customer tree change which script a selected scheduled process or customer
' process type points at, and run schedule actions. Each assignment handler calls AssignLogicAsync
' with a mode, and then repaints the selected node whatever the outcome. AssignLogicAsync reads
' the key stored in the node's Tag and loads the object. It then finds the new script key either
' by asking the user or by looking up a default. Finally it saves the object and reloads the node.
' The schedule handlers pass an action to CommonScheduleSub.
Imports Microsoft.Graph
Imports Microsoft.Graph.Models

Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Main mode lets the user choose any active PTM script by name.
    ''' </summary>
    Private Async Sub AssignMainScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AssignMainScriptToolStripMenuItem.Click
        Dim AssignmentResult As Boolean = Await AssignLogicAsync(EnumAssignType.Main)
        RePaintNode(TreeViewCustomer.SelectedNode)
    End Sub
    ''' <summary>
    ''' Returns False when nothing is selected, the Tag is not an SSObjectKey, the object type is
    ''' unsupported, no new key is found, or the key is unchanged; returns True only after the save
    ''' and the node reload.
    ''' </summary>
    Private Async Function AssignLogicAsync(AssignType As EnumAssignType) As Task(Of Boolean)
        Dim SelectedNode As TreeNode = TreeViewCustomer.SelectedNode
        If SelectedNode Is Nothing Then Return False
        Dim NodeTag As Object = SelectedNode.Tag
        If TypeOf NodeTag Is SSObjectKey = False Then Return False
        ' CheckIfCloudChanged mode is used so the object is compared against the cloud copy before
        ' it is edited.
        Dim SSObject As _SSObject = Await CType(NodeTag, SSObjectKey).MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
        Dim ObjectType As String = SSObject.ObjectType
        Dim CurrentProcessTypeVersionSSObjectKey As SSObjectKey
        Dim TitleSearch As String
        Select Case ObjectType
            Case "ScheduledProcess"
                CurrentProcessTypeVersionSSObjectKey = CType(SSObject, ScheduledProcess).ProcessTypeSSObjectKey
            Case "CPT"
                CurrentProcessTypeVersionSSObjectKey = CType(SSObject, CustomerProcessType).ProcessTypeSSObjectKey
            Case Else
                Return False
        End Select
        ' The current key's key string is passed to both pickers as their title search argument.
        If CurrentProcessTypeVersionSSObjectKey Is Nothing Then TitleSearch = Nothing Else TitleSearch = CurrentProcessTypeVersionSSObjectKey.ToKeyString
        ' The Specific, DefaultNow and DefaultDynamic modes read Partition or ObjectType from the
        ' current key, so an object with no key yet is forced into Main mode to avoid
        ' dereferencing Nothing.
        If CurrentProcessTypeVersionSSObjectKey Is Nothing Then AssignType = EnumAssignType.Main
        Dim NewSelectedPTVersionKey As SSObjectKey = Nothing
        Select Case AssignType
            Case EnumAssignType.Main
                NewSelectedPTVersionKey = Await SDViewCommon.GetSSObjectFromUserAsync("Choose Script",
                                                                                    EnumCollectType.SDObjectsByStatus,
                                                                                    Nothing,
                                                                                    New List(Of String) From {"Active"},
                                                                                    New List(Of String) From {"PTM"},
                                                                                    EnumOrderBy.ByName,
                                                                                    TitleSearch)
            Case EnumAssignType.Specific
                ' Offers only active PTV versions within the current key's partition, listed by
                ' last modification.
                NewSelectedPTVersionKey = Await SDViewCommon.GetSSObjectFromUserAsync("Choose Script Version",
                                                                                    EnumCollectType.SDObjectsByPartition,
                                                                                    New List(Of String) From {CurrentProcessTypeVersionSSObjectKey.Partition},
                                                                                    New List(Of String) From {"Active"},
                                                                                    New List(Of String) From {"PTV"},
                                                                                    EnumOrderBy.ByLastModified,
                                                                                    TitleSearch)
            ' Reloads the PTM from the cloud, overwriting the local copy, and assigns the default
            ' version it names at this moment. When the current key is a PTV, its partition is
            ' treated as the owning PTM's key.
            Case EnumAssignType.DefaultNow
                If CurrentProcessTypeVersionSSObjectKey.ObjectType = "PTM" Then
                    Dim SDProcessTypeM As SDProcessTypeM = Await CurrentProcessTypeVersionSSObjectKey.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
                    NewSelectedPTVersionKey = SDProcessTypeM.DefaultProcessTypeVersionSSObjectKey
                Else
                    Dim SDProcessTypeM As SDProcessTypeM = Await CurrentProcessTypeVersionSSObjectKey.PartitionAsObjectKey.ToSSObjectAsync(Of SDProcessTypeM)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
                    NewSelectedPTVersionKey = SDProcessTypeM.DefaultProcessTypeVersionSSObjectKey
                End If
            ' Assigns the PTM key itself rather than a version. For example, a current PTV key in
            ' partition P becomes P's object key.
            Case EnumAssignType.DefaultDynamic
                If CurrentProcessTypeVersionSSObjectKey.ObjectType = "PTM" Then
                    NewSelectedPTVersionKey = CurrentProcessTypeVersionSSObjectKey
                Else
                    NewSelectedPTVersionKey = CurrentProcessTypeVersionSSObjectKey.PartitionAsObjectKey
                End If
        End Select
        ' The picker returning nothing, or a PTM with no default version, ends the operation
        ' without saving.
        If NewSelectedPTVersionKey Is Nothing Then Return False
        Select Case SSObject.ObjectType
            Case "ScheduledProcess"
                ' An identical key only shows a message, so no save or timestamp change happens;
                ' otherwise the new key and a UTC modification time are set before Save(False).
                If NewSelectedPTVersionKey.Equals(CurrentProcessTypeVersionSSObjectKey) Then MessageBox.Show("No changes") : Return False
                CType(SSObject, ScheduledProcess).ProcessTypeSSObjectKey = NewSelectedPTVersionKey
                SSObject.LastModifiedAt = Now.ToUniversalTime
                Await SSObject.MyObjectKey.Save(False)
            Case "CPT"
                If NewSelectedPTVersionKey.Equals(CurrentProcessTypeVersionSSObjectKey) Then MessageBox.Show("No changes") : Return False
                CType(SSObject, CustomerProcessType).ProcessTypeSSObjectKey = NewSelectedPTVersionKey
                SSObject.LastModifiedAt = Now.ToUniversalTime
                Await SSObject.MyObjectKey.Save(False)
            Case Else
                Return False
        End Select
        ' Reloads the node so the tree shows the saved assignment.
        Await ReloadNode(SelectedNode)
        Return True
    End Function

    ''' <summary>
    ''' DefaultNow mode pins the default version that is current right now.
    ''' </summary>
    Private Async Sub CurrentLatestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CurrentLatestAssignmentToolStripMenuItem.Click
        Dim AssignmentResult As Boolean = Await AssignLogicAsync(EnumAssignType.DefaultNow)
        RePaintNode(TreeViewCustomer.SelectedNode)
    End Sub

    ''' <summary>
    ''' DefaultDynamic mode assigns the PTM itself instead of a fixed version.
    ''' </summary>
    Private Async Sub LatestPTVersionDynamicallyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutomaticAssignmentToolStripMenuItem.Click
        Dim AssignmentResult As Boolean = Await AssignLogicAsync(EnumAssignType.DefaultDynamic)
        RePaintNode(TreeViewCustomer.SelectedNode)
    End Sub

    ''' <summary>
    ''' The Boolean result from CommonScheduleSub is not used by either schedule handler.
    ''' </summary>
    Private Async Sub CheckScheduleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckScheduleToolStripMenuItem.Click
        Dim Result As Boolean = Await CommonScheduleSub(ScheduledProcess.EnumScheduleAction.GetSchedule)
    End Sub

    Private Async Sub DeleteSchedulerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteSchedulerToolStripMenuItem.Click
        Dim Result As Boolean = Await CommonScheduleSub(ScheduledProcess.EnumScheduleAction.DeleteSchedule)
    End Sub

End Class
