' Builds a lazily expanded tree around one script and returns the children of a given node. The
' level is derived from the node's depth, and Node.Tag carries the context: at level 1 it is the
' script's SSObjectKey, and at level 2 it is a ViewCollection created one level up. Level 0 lists
' the PTM keys in the search key's partition. Level 1 adds three collection nodes under a script.
' Level 2 fills a collection according to its NewObjectType, and the two reference lists are
' filtered by the customer currently selected in SDViewCommon.
Partial Public Class SDView_Script_by_ID
    Inherits View_Base

    ''' <summary>
    ''' Only the Partition of the key parsed from this search word is used, at level 0, so it must
    ''' be in a form SSObjectKey.GetObjectKey can parse.
    ''' </summary>
    Public Property ScriptPTMorPTV As String
    Private ScriptWithTags As New Dictionary(Of ISDGenericObject, String)
    Public Property Types As New List(Of String)
    Public Sub New(ByVal pSearchWord As String)
        ScriptPTMorPTV = pSearchWord
    End Sub

    Public Overrides Async Function GetParentChildrenAsync(ByVal Node As TreeNode) As Task(Of List(Of ISDGenericObject))
        Dim CurrentLevelChildren As New List(Of ISDGenericObject)
        Dim MyChildren As List(Of ISDGenericObject)
        ' For example, Nothing (the root) gives 0, a script node at Level 0 gives 1, and a
        ' collection node at Level 1 gives 2; deeper nodes match no Case and get an empty list.
        Dim MyLevel = If(Node Is Nothing, 0, Node.Level + 1) ' this function will be called for every node

        Select Case MyLevel
            Case Is = 0
                ' A single partition is passed, so the root lists only the scripts that share the
                ' search key's partition.
                Dim MyPartitions As New List(Of String) From {SSObjectKey.GetObjectKey(ScriptPTMorPTV).Partition}
                MyChildren = Await GetSSObjectKeysAsync(Nothing, False, MyPartitions, New List(Of String) From {"PTM"}, Nothing, EnumOrderBy.ByName, Nothing)
                CurrentLevelChildren.AddRange(MyChildren)
            Case Is = 1

                ' The cast relies on level 0 having returned SSObjectKey items as node tags.
                Dim MyScriptSSObjectKey As SSObjectKey = Node.Tag
                ' The NewObjectType values given here ("PTV", "ScheduledProcess", "CPT") are what
                ' the level 2 Select Case branches on, so they must match exactly.
                CurrentLevelChildren.AddRange(GetCollection(MyScriptSSObjectKey, "Script Versions", EnumCollectType.SDObjectsByPartition, Nothing, "PTV", EnumChildrenMaintenance.NoMaintenance, Nothing))
                CurrentLevelChildren.AddRange(GetCollection(MyScriptSSObjectKey, "Used By Scheduled ProcessTypes", EnumCollectType.SDObjectReferences, Nothing, "ScheduledProcess", EnumChildrenMaintenance.NoMaintenance, Nothing))
                CurrentLevelChildren.AddRange(GetCollection(MyScriptSSObjectKey, "Used By Customer ProcessTypes", EnumCollectType.SDObjectReferences, Nothing, "CPT", EnumChildrenMaintenance.NoMaintenance, Nothing))

            Case Is = 2
                ' ParentSSObjectKey on this collection supplies the script's partition for every
                ' level 2 query.
                Dim MyChildrenViewCollection As ViewCollection = Node.Tag
                Select Case MyChildrenViewCollection.NewObjectType
                    Case "PTV"
                        ' Versions are the Active PTV keys in the script's own partition, ordered
                        ' with the most recently modified first.
                        MyChildren = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True,
                                                                                    New List(Of String) From {MyChildrenViewCollection.ParentSSObjectKey.Partition},
                                                                                    New List(Of String) From {"PTV"}, Nothing, EnumOrderBy.ByLastModifiedDescending, Nothing)
                        CurrentLevelChildren.AddRange(MyChildren)

                    Case Is = "ScheduledProcess"
                        Dim MyCustomerSSObjectKeyPartition As String
                        ' When all customers are selected, the partition stays Nothing, and the
                        ' loop below then keeps every key unchanged.
                        If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                            MyCustomerSSObjectKeyPartition = Nothing ' we do not need the customer
                        Else
                            ' If the current customer has no KeyStatus, an empty list is returned
                            ' before any keys are fetched.
                            If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then ' means Select Customer is selected
                                Return CurrentLevelChildren
                            End If
                            MyCustomerSSObjectKeyPartition = SDViewCommon.CurrentCustomer.Partition
                        End If
                        ' Unlike the versions query, this passes no partition list and gives the
                        ' script's partition as the fifth argument.
                        MyChildren = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False,
                                                                                    Nothing,
                                                                                    New List(Of String) From {"ScheduledProcess"}, MyChildrenViewCollection.ParentSSObjectKey.Partition, EnumOrderBy.ByLastModified, Nothing)
                        Dim MyCustomerSSObjects = New List(Of ISDGenericObject)
                        'do not forget to filter out the scripts with other customer partition
                        Dim MyCustomerSSObjectInActiveSSObjectkey As New SSObjectKey With {.KeyStatus = "InActive", .KeyName = "<ProcessType belongs to a different Customer>"}

                        For Each SSObjectKey As SSObjectKey In MyChildren
                            If MyCustomerSSObjectKeyPartition Is Nothing Or MyCustomerSSObjectKeyPartition = SSObjectKey.Partition Then
                                MyCustomerSSObjects.Add(SSObjectKey)
                            Else
                                MyCustomerSSObjects.Add(MyCustomerSSObjectInActiveSSObjectkey)
                            End If
                        Next

                        CurrentLevelChildren.AddRange(MyCustomerSSObjects)
                    ' This branch repeats the ScheduledProcess logic with type "CPT", so any
                    ' change to customer filtering has to be made in both branches.
                    Case Is = "CPT"
                        Dim MyCustomerSSObjectKeyPartition As String
                        If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                            MyCustomerSSObjectKeyPartition = Nothing ' we do not need the customer
                        Else
                            If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then ' means Select Customer is selected
                                Return CurrentLevelChildren
                            End If
                            MyCustomerSSObjectKeyPartition = SDViewCommon.CurrentCustomer.Partition
                        End If
                        MyChildren = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False,
                                                                                    Nothing,
                                                                                    New List(Of String) From {"CPT"}, MyChildrenViewCollection.ParentSSObjectKey.Partition, EnumOrderBy.ByLastModified, Nothing)
                        Dim MyCustomerSSObjects = New List(Of ISDGenericObject)
                        'do not forget to filter out the scripts with other customer partition
                        Dim MyCustomerSSObjectInActiveSSObjectkey As New SSObjectKey With {.KeyStatus = "InActive", .KeyName = "<ProcessType belongs to a different Customer>"}

                        For Each SSObjectKey As SSObjectKey In MyChildren
                            If MyCustomerSSObjectKeyPartition Is Nothing Or MyCustomerSSObjectKeyPartition = SSObjectKey.Partition Then
                                MyCustomerSSObjects.Add(SSObjectKey)
                            Else
                                MyCustomerSSObjects.Add(MyCustomerSSObjectInActiveSSObjectkey)
                            End If
                        Next

                        CurrentLevelChildren.AddRange(MyCustomerSSObjects)

                End Select

        End Select

        ' Unmatched levels and unmatched NewObjectType values reach this point with the list still
        ' empty.
        Return CurrentLevelChildren

    End Function

End Class
