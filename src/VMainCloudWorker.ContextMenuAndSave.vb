' Builds the tree view's context menu for whichever node is selected, and saves the object behind
' a node. ChangeMenuItemAsync works in two stages. First it derives a set of permission flags from
' the type of the node's Tag, from local authorization checks and, for executable objects, from
' the script assignment type. Then it maps those flags onto the visibility and checked state of
' the menu items. SaveNode saves an object-key node through its key, reports failed save statuses
' in message boxes and repaints the node, holding the form's busy state for the whole operation.
Option Explicit On

Imports System.Reflection
Imports Amazon.DynamoDBv2.Model
Imports BririNia.SDProcessTypeVersion
Imports System.Configuration.ConfigurationManager
Imports System.Windows.Forms
Imports System.Reflection.Metadata
Imports System.Drawing.Printing
Imports System.Xml.Serialization
Imports Amazon.DynamoDBv2
Imports Amazon.DynamoDBv2.DataModel
Imports System.ServiceModel
Imports BririNia.SSAPI
Imports BririNia.SSAPI.AWS
Imports BririNia.CloudWorkerHelper


Partial Public Class VMainCloudWorker
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Returns True once the menu has been updated, or False after showing the error message. All
    ''' twelve flags start False. If the node is Nothing, or its Tag matches no case, every flag
    ''' stays False and the flag-driven items end up hidden.
    ''' </summary>
    Private Async Function ChangeMenuItemAsync(MyNode As TreeNode) As Task(Of Boolean)
        Dim MyNodeTag = MyNode?.Tag

        Dim CanView As Boolean = False
        Dim Edit As Boolean = False
        Dim Add As Boolean = False
        Dim Delete As Boolean = False
        Dim IsExecutable As Boolean = False
        Dim CloneThisObjectAndScript As Boolean = False
        Dim CanCancel As Boolean = False
        Dim Save As Boolean = False
        Dim Assignment As Boolean = False
        Dim Execution As Boolean = False
        Dim EditParam As Boolean = False
        Dim IsFile As Boolean = False

        Try
            ' Resets the label on every call, because a node under a references collection renames
            ' this item to "Remove Reference". Without the reset, that label would carry over to
            ' other nodes.
            Me.DeleteObjectToolStripMenuItem.Text = "Delete"
            Select Case True
                ' Only input-parameter collections can be viewed or edited. Add is allowed only
                ' when the collection's ChildrenMaintenance is CanAdd or CanAddAndRemove.
                Case TypeOf MyNodeTag Is ViewCollection
                    Dim ViewCol As ViewCollection = CType(MyNodeTag, ViewCollection)
                    Edit = (ViewCol.CollectionType = EnumCollectType.SDObjectInputParameters)
                    CanView = (ViewCol.CollectionType = EnumCollectType.SDObjectInputParameters)
                    EditParam = Edit
                    Delete = False
                    IsExecutable = False
                    CloneThisObjectAndScript = False
                    Execution = False
                    Select Case ViewCol.ChildrenMaintenance
                        Case EnumChildrenMaintenance.CanAdd
                            Add = True
                        Case EnumChildrenMaintenance.CanAddAndRemove
                            Add = True
                        Case EnumChildrenMaintenance.CanRemove
                            Add = False
                        Case EnumChildrenMaintenance.NoMaintenance
                            Add = False
                    End Select
                ' Object keys are never added to. Their view, delete and save rights come from
                ' authorization checks on the key itself.
                Case TypeOf MyNodeTag Is SSObjectKey
                    Dim MyTagAsKey As SSObjectKey = CType(MyNodeTag, SSObjectKey)
                    Add = False
                    CanView = CheckAuthorizationLocal(MyTagAsKey, "Get")
                    Delete = CheckAuthorizationLocal(MyTagAsKey, "Delete")
                    ' Delete needs both the permission and a parent collection that allows
                    ' removal. For example, a key the user may delete under a CanAdd collection
                    ' ends with Delete False. A key whose parent is not a ViewCollection can never
                    ' be deleted.
                    If Delete AndAlso MyNode.Parent IsNot Nothing AndAlso TypeOf MyNode.Parent.Tag Is ViewCollection Then
                        Dim ParentCollection As ViewCollection = CType(MyNode.Parent.Tag, ViewCollection)

                        Select Case ParentCollection.ChildrenMaintenance
                            Case EnumChildrenMaintenance.CanAdd
                                Delete = False
                            Case EnumChildrenMaintenance.CanAddAndRemove
                                Delete = True
                            Case EnumChildrenMaintenance.CanRemove
                                Delete = True
                            Case EnumChildrenMaintenance.NoMaintenance
                                Delete = False
                        End Select
                    Else
                        Delete = False
                    End If
                    ' The loaded object is used only for the type test below, which decides
                    ' whether the script-related items can appear.
                    Dim SSObject As _SSObject = Await CType(MyNodeTag, SSObjectKey).MySSObjectAsync(SSObjectKey.EnumRetrievalMode.CheckIfCloudChanged)
                    IsExecutable = TypeOf SSObject Is IExecutableSSObject
                    Execution = False
                    ' The cancel option depends only on the object type being "Process", with no
                    ' authorization check.
                    CanCancel = (MyTagAsKey.ObjectType = "Process")
                    Save = CheckAuthorizationLocal(MyTagAsKey, "Save")
                    ' Edit mirrors the Save permission. Clone starts equal to Edit and is
                    ' overridden below for each object type.
                    Edit = Save
                    CloneThisObjectAndScript = Edit
                    If CanView Then Me.AsKeyToolStripMenuItem.Text = String.Format("As Key ({0})", MyTagAsKey.ToKeyString)
                    If IsExecutable And Edit Then
                        Assignment = False
                        Dim ObjectType As String = MyTagAsKey.ObjectType
                        Select Case ObjectType
                            ' For scheduled processes and CPTs, the Execute permission controls
                            ' both execution and cloning. The process type key taken from the
                            ' loaded object is used to look up how its script version is assigned.
                            Case "ScheduledProcess", "CPT"
                                Execution = CheckAuthorizationLocal(MyTagAsKey, "Execute")
                                CloneThisObjectAndScript = Execution
                                Dim VersionKey As SSObjectKey = Nothing
                                Select Case MyTagAsKey.ObjectType
                                    Case "ScheduledProcess"
                                        Dim TheScpr As ScheduledProcess = Await MyTagAsKey.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)

                                        VersionKey = TheScpr.ProcessTypeSSObjectKey
                                    Case "CPT"
                                        Dim TheCPT As CustomerProcessType = Await MyTagAsKey.ToSSObjectAsync(Of CustomerProcessType)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)

                                        VersionKey = TheCPT.ProcessTypeSSObjectKey
                                    Case Else
                                        VersionKey = Nothing
                                End Select
                                Dim AssignmentType As SDProcessTypeVersion.EnumScriptAssignmentType = Await SDProcessTypeVersion.GetVersionType(VersionKey)
                                ' The assignment type checks at most one of the three assignment
                                ' items. Missing clears all three and also removes executability,
                                ' which later hides the special edit items.
                                Select Case AssignmentType
                                    Case SDProcessTypeVersion.EnumScriptAssignmentType.Missing
                                        IsExecutable = False
                                        Execution = False
                                        Me.AutomaticAssignmentToolStripMenuItem.Checked = False
                                        Me.SpecificAssignmentToolStripMenuItem.Checked = False
                                        Me.CurrentLatestAssignmentToolStripMenuItem.Checked = False
                                    Case SDProcessTypeVersion.EnumScriptAssignmentType.Dynamic
                                        Me.AutomaticAssignmentToolStripMenuItem.Checked = True
                                        Me.SpecificAssignmentToolStripMenuItem.Checked = False
                                        Me.CurrentLatestAssignmentToolStripMenuItem.Checked = False
                                    Case SDProcessTypeVersion.EnumScriptAssignmentType.Latest
                                        Me.AutomaticAssignmentToolStripMenuItem.Checked = False
                                        Me.SpecificAssignmentToolStripMenuItem.Checked = False
                                        Me.CurrentLatestAssignmentToolStripMenuItem.Checked = True
                                    Case SDProcessTypeVersion.EnumScriptAssignmentType.Specific
                                        Me.AutomaticAssignmentToolStripMenuItem.Checked = False
                                        Me.SpecificAssignmentToolStripMenuItem.Checked = True
                                        Me.CurrentLatestAssignmentToolStripMenuItem.Checked = False
                                End Select
                                ' Set for every assignment type, including Missing, so the Assign
                                ' submenu stays reachable to choose an assignment.
                                Assignment = True
                            ' Executable "Process" objects offer neither cloning nor assignment,
                            ' even when they are editable.
                            Case "Process"
                                CloneThisObjectAndScript = False
                                Assignment = False
                            Case Else
                                Assignment = False
                                CloneThisObjectAndScript = True
                        End Select
                    Else
                        ' This branch covers objects that are either not executable or not
                        ' editable. Only "Connection" can be cloned here, and this overrides the
                        ' earlier Clone = Edit, so a connection is clonable even without Save
                        ' permission.
                        Dim objType As String = MyTagAsKey.ObjectType

                        Select Case objType
                            Case "Connection"
                                CloneThisObjectAndScript = True
                            Case Else
                                CloneThisObjectAndScript = False
                        End Select
                        Assignment = False
                    End If

                    ' A key listed under a references collection is relabeled for removal and
                    ' loses edit and save. The Delete flag computed above is kept.
                    If MyNode.Parent IsNot Nothing AndAlso
                    TypeOf MyNode.Parent.Tag Is ViewCollection AndAlso
                    CType(MyNode.Parent.Tag, ViewCollection).CollectionType = EnumCollectType.SDObjectReferences Then
                        Me.DeleteObjectToolStripMenuItem.Text = "Remove Reference"
                        Edit = False
                        Save = False
                    End If
                ' Parameters are authorized against their parent object's key. Without a parent
                ' key, delete and save are both denied. The file items follow IsFile regardless of
                ' permissions, and only non-file parameters get the value editor.
                Case TypeOf MyNodeTag Is ParameterKeyPair
                    Dim KP As ParameterKeyPair = CType(MyNodeTag, ParameterKeyPair)
                    Dim ParentKey As SSObjectKey = KP.ParentSSObjectKey
                    If ParentKey IsNot Nothing Then
                        Delete = CheckAuthorizationLocal(ParentKey, "Delete")
                    Else
                        Delete = False
                    End If
                    If Delete AndAlso MyNode.Parent IsNot Nothing AndAlso TypeOf MyNode.Parent.Tag Is ViewCollection Then
                        Dim ParentCollection As ViewCollection = CType(MyNode.Parent.Tag, ViewCollection)

                        Select Case ParentCollection.ChildrenMaintenance
                            Case EnumChildrenMaintenance.CanAdd
                                Delete = False
                            Case EnumChildrenMaintenance.CanAddAndRemove
                                Delete = True
                            Case EnumChildrenMaintenance.CanRemove
                                Delete = True
                            Case EnumChildrenMaintenance.NoMaintenance
                                Delete = False
                        End Select
                    Else
                        Delete = False
                    End If
                    IsFile = KP.IsFile
                    If ParentKey IsNot Nothing Then
                        Save = CheckAuthorizationLocal(ParentKey, "Save")
                    Else
                        Save = False
                    End If
                    Edit = Save
                    EditParam = Not KP.IsFile AndAlso Edit
                Case TypeOf MyNodeTag Is ISDGenericObject
                    Select Case True
                        ' Mini messages are view-only.
                        Case TypeOf MyNodeTag Is MiniMessage
                            Delete = False
                            Save = False
                            Edit = False
                            CanView = True
                        Case Else
                            ' Other generic objects take delete and save rights from their parent
                            ' object's key. CanView stays False, so their display and copy items
                            ' appear only when Edit is True.
                            Dim MyMiniObject As ISDGenericObject = CType(MyNodeTag, ISDGenericObject)
                            Delete = CheckAuthorizationLocal(MyMiniObject.ParentSSObjectKey, "Delete")
                            If Delete AndAlso MyNode.Parent IsNot Nothing AndAlso TypeOf MyNode.Parent.Tag Is ViewCollection Then
                                Dim ParentCollection As ViewCollection = CType(MyNode.Parent.Tag, ViewCollection)

                                Select Case ParentCollection.ChildrenMaintenance
                                    Case EnumChildrenMaintenance.CanAdd
                                        Delete = False
                                    Case EnumChildrenMaintenance.CanAddAndRemove
                                        Delete = True
                                    Case EnumChildrenMaintenance.CanRemove
                                        Delete = True
                                    Case EnumChildrenMaintenance.NoMaintenance
                                        Delete = False
                                End Select
                            Else
                                Delete = False
                            End If

                            Save = CheckAuthorizationLocal(MyMiniObject.ParentSSObjectKey, "Save")
                            Edit = Save
                    End Select
            End Select
            ' From here on, the flags are only applied to the menu items. Items not named below
            ' keep whatever state they already had.
            If Add Then
                Me.AddNewObjectToolStripMenuItem.Visible = True
            Else
                Me.AddNewObjectToolStripMenuItem.Visible = False
            End If
            If Edit Then
                ' Editable executables also get the special edit item and the script separator.
                If IsExecutable Then
                    Me.EditObjectStripMenuItem.Visible = True
                    Me.SpecialEditMenuItem.Visible = True
                    Me.ToolStripSeparator_MaintainScript.Visible = True
                Else
                    Me.SpecialEditMenuItem.Visible = False
                    Me.EditObjectStripMenuItem.Visible = True
                    Me.ToolStripSeparator_MaintainScript.Visible = False
                End If
            Else
                Me.ToolStripSeparator_MaintainScript.Visible = False
                Me.SpecialEditMenuItem.Visible = False
                Me.EditObjectStripMenuItem.Visible = False
            End If
            Me.EditParameterValueToolStripMenuItem1.Visible = EditParam
            ' Later steps only switch the script separator on, never off. For example, a parameter
            ' with Edit False but EditParam True still shows it, and so does a file parameter.
            If EditParam Then Me.ToolStripSeparator_MaintainScript.Visible = True
            If Assignment Then
                Me.AssignToolStripMenuItem.Visible = True
            Else
                Me.AssignToolStripMenuItem.Visible = False
            End If
            Me.ToolStripMenuItemDownloadFile.Visible = IsFile
            Me.ToolStripMenuItemUploadFile.Visible = IsFile
            Me.ToolStripMenuItemDeleteFile.Visible = IsFile
            Me.ToolStripSeparator_MaintainScript.Visible = Me.ToolStripSeparator_MaintainScript.Visible Or IsFile


            ' Viewing or editing rights unlock the display, copy and compare items. Paste stays
            ' hidden in both branches.
            If CanView Or Edit Then
                Me.ToolStripMenuDisplay.Visible = True
                Me.ToolStripMenuItemCopy.Visible = True
                Me.ToolStripMenuItemPaste.Visible = False 'Always false for the moment
                Me.CompareToAnotherObjectToolStripMenuItem.Visible = True
                Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem.Visible = True
            Else
                Me.ToolStripMenuDisplay.Visible = False
                Me.ToolStripMenuItemCopy.Visible = False
                Me.ToolStripMenuItemPaste.Visible = False 'Always false for the moment
                Me.CompareToAnotherObjectToolStripMenuItem.Visible = False
                Me.ShowDifferencesBetweenLocalAndCloudToolStripMenuItem.Visible = False
            End If
            If Save Then
                Me.SaveObjectToolStripMenuItem.Visible = True
            Else
                Me.SaveObjectToolStripMenuItem.Visible = False
            End If
            If Delete Then
                Me.DeleteObjectToolStripMenuItem.Visible = True
            Else
                Me.DeleteObjectToolStripMenuItem.Visible = False
            End If
            ' The delete separator is hidden only when the node can be neither edited nor deleted.
            If (Edit = False And Delete = False) Then
                Me.ToolStripSeparatorDelete.Visible = False
            Else
                Me.ToolStripSeparatorDelete.Visible = True
            End If
            If Execution Then
                ' The execute item also hosts the execution-related entries made visible below.
                Me.ExecuteToolstripMenuitem.Visible = True
                Me.FileAsShortCutToolStripMenuItem.Visible = True
            Else
                ' A process is not executed here, but its Cancel Cloud Process item sits in this menu.
                Me.ExecuteToolstripMenuitem.Visible = CanCancel
                Me.FileAsShortCutToolStripMenuItem.Visible = False
            End If
            ' Online execution and schedule assignment appear only when execution is allowed,
            ' which needs an editable, executable scheduled process or CPT with an assigned script
            ' version.
            Me.ExecuteOnline.Visible = Execution
            Me.AssignScheduleToolStripMenuItem.Visible = Execution
            If CloneThisObjectAndScript Then
                Me.CloneThisObjectAndItsScriptToolStripMenuItem.Visible = True
            Else
                Me.CloneThisObjectAndItsScriptToolStripMenuItem.Visible = False
            End If
            ' The cancel item appears for any "Process" key, independent of the edit and execute
            ' rights.
            If CanCancel Then
                Me.CancelACloudProcessToolStripMenuItem.Visible = True
            Else
                Me.CancelACloudProcessToolStripMenuItem.Visible = False
            End If
            ' The reload item's visibility is not set in this method, so the save separator
            ' combines its current state with the Save flag.
            Me.ToolStripSeparatorSave.Visible = Me.ReloadObjectFromTheCloudToolStripMenuItem.Visible Or Save
            Return True
        Catch ex As Exception
            ' Any exception from an authorization check or an object load ends the update early.
            ' Menu items changed before the exception keep their new state.
            MessageBox.Show("Error " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' As an Async Sub, this method cannot be awaited, so callers continue before the save
    ''' finishes. The busy state is cleared in Finally, even when the save throws. Nodes whose Tag
    ''' is not an object key are not saved but still toggle the busy state.
    ''' </summary>
    Private Async Sub SaveNode(selectedNode As TreeNode)
        Me.BusyState(True)
        Try

            If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing AndAlso TypeOf selectedNode.Tag Is SSObjectKey Then
                Dim ssoKey As SSObjectKey = CType(selectedNode.Tag, SSObjectKey)
                Dim SaveOK As SSAPI.EnumAPIStatus = Await ssoKey.Save(False)
                ' OK, NotAuthorized, Error_SSObject and any status not listed here show no
                ' message. Only off-line, cloud-changed and other errors are reported to the user.
                Select Case SaveOK
                    Case SSAPI.EnumAPIStatus.OK
                    Case SSAPI.EnumAPIStatus.Error_OffLine
                        MessageBox.Show("Unable to save object as SmartData is off-line")
                    Case SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged
                        MessageBox.Show("Unable to save object as it has been changed by another person/process while editing")
                    Case SSAPI.EnumAPIStatus.Error_Other
                        MessageBox.Show("Unable to save Object due to an error. Please check the Logs")
                    Case SSAPI.EnumAPIStatus.Error_NotAuthorized
                    Case SSAPI.EnumAPIStatus.Error_SSObject
                End Select
                ' Repaints after every save attempt, including failed ones, so the node reflects
                ' the object's current state.
                Me.RePaintNode(selectedNode)
            End If
        Catch ex As Exception
            ' Unexpected exceptions are logged as silent technical status messages instead of
            ' being shown in a dialog.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Internal Error", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        Finally
            Me.BusyState(False)
        End Try

    End Sub

End Class
