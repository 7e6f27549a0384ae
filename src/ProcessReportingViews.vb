''' <summary>
''' Two tree views over stored process objects build the children of an expanded node on demand,
''' each overriding GetParentChildrenAsync from View_Base. The depth of the node picks the branch,
''' and each branch casts Node.Tag to the kind of object the branch one level up returned: a
''' ViewCollection, an SSObjectKey or a MiniMessage. Both views read SDViewCommon.CurrentCustomer to
''' limit key lookups to one partition, or to none when all customers are selected. SDView_Process
''' groups processes by status and age, while SDView_Scheduling starts from scheduled process keys
''' and walks down to the processes they started.
''' </summary>
Public Class SDView_Process
    Inherits View_Base

    Public Async Overrides Function GetParentChildrenAsync(ByVal Node As TreeNode) As Task(Of List(Of ISDGenericObject))
        Dim L As New List(Of ISDGenericObject)
        ' A Nothing node means the tree root is being filled, so Level is 0; otherwise Level is
        ' one deeper than the node, e.g. a process key node at Node.Level 1 yields Level 2.
        Dim Level As Integer = If(Node Is Nothing, 0, Node.Level + 1)
        Select Case Level
            Case 0  '  root
                ' The codes "1" to "5" passed here are the values the level-1 branch switches on
                ' through wCV.Partition.
                L.AddRange(GetCollection(Nothing, "Active Processes", EnumCollectType.SDObjectsByStatus, "1", "Process",
                                         EnumChildrenMaintenance.NoMaintenance, Nothing))
                ' Idle and Active share one status list below and are told apart only by the
                ' 15-minute age filter after the key lookup.
                L.AddRange(GetCollection(Nothing, "Idle Processes (unchanged for more than a minute)", EnumCollectType.SDObjectsByStatus, "5", "Process",
                                         EnumChildrenMaintenance.CanRemove, Nothing))
                L.AddRange(GetCollection(Nothing, "Completed Processes", EnumCollectType.SDObjectsByStatus, "2", "Process",
                                         EnumChildrenMaintenance.CanRemove, Nothing))
                L.AddRange(GetCollection(Nothing, "Exited Processes", EnumCollectType.SDObjectsByStatus, "3", "Process",
                                         EnumChildrenMaintenance.CanRemove, Nothing))
                L.AddRange(GetCollection(Nothing, "Failed Processes", EnumCollectType.SDObjectsByStatus, "4", "Process",
                                         EnumChildrenMaintenance.CanRemove, Nothing))
            Case 1  '  partitions
                Dim wCV As ViewCollection = Node.Tag
                ' Starts True and is only ever set True again, so every code passes True to
                ' GetSSObjectKeysAsync.
                Dim partitionAll As Boolean = True
                Dim wPartition As String = wCV.Partition
                Dim ObjectStatusList As List(Of String)
                Select Case wPartition
                    Case "1"
                        ObjectStatusList = New List(Of String)
                        ObjectStatusList.Add("Processing")
                        ObjectStatusList.Add("Submitted")
                        ObjectStatusList.Add("New_")
                        ObjectStatusList.Add("Canceling")
                        ObjectStatusList.Add("Missing")
                        partitionAll = True
                    Case "2"
                        ObjectStatusList = New List(Of String)
                        ObjectStatusList.Add("Completed")
                    Case "3"
                        ObjectStatusList = New List(Of String)
                        ObjectStatusList.Add("Exited")
                    Case "4"
                        ObjectStatusList = New List(Of String)
                        ObjectStatusList.Add("Failed")
                        ObjectStatusList.Add("Canceled")
                    Case "5"
                        ObjectStatusList = New List(Of String)
                        ObjectStatusList.Add("Processing")
                        ObjectStatusList.Add("Submitted")
                        ObjectStatusList.Add("New_")
                        ObjectStatusList.Add("Canceling")
                        ObjectStatusList.Add("Missing")
                        partitionAll = True
                    ' An unknown code still gets a one-item status list, so the lookup below
                    ' always receives a non-empty list.
                    Case Else
                        ObjectStatusList = New List(Of String)
                        ObjectStatusList.Add("X")
                End Select
                Dim PartitionList As List(Of String)
                ' With all customers selected the lookup gets Nothing for partitions; with one
                ' customer but no KeyStatus the method returns an empty list and skips the lookup
                ' entirely.
                If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                    PartitionList = Nothing
                Else
                    If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then
                        Return L
                    Else
                        PartitionList = New List(Of String)
                        PartitionList.Add(SDViewCommon.CurrentCustomer.Partition)
                    End If
                End If
                '  Get keys only here
                Dim NewL As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(ObjectStatusList, partitionAll, PartitionList, New List(Of String) From {"Process"}, Nothing, EnumOrderBy.ByLastModified, Nothing)
                wPartition = wCV.Partition
                Select Case wPartition
                    Case "1"    '   create new keys instead of new objects to hold the list
                        ' DateDiff with DateInterval.Minute truncates elapsed minutes, e.g.
                        ' modified 10:00:30 and now 10:15:10 gives 14, so the key stays Active;
                        ' KeyLastModifiedAt must be UTC to compare with ToUniversalTime. Every
                        ' item must be an SSObjectKey or the cast throws.
                        L.AddRange(From x As ISDGenericObject In NewL Where DateDiff(DateInterval.Minute, CType(x, SSObjectKey).KeyLastModifiedAt, Date.Now.ToUniversalTime()) < 15 _
                                   Select CType(x, SSObjectKey))
                    Case "5"    '   create new keys instead of new objects to hold the list
                        ' The complement of the Active filter, so each key from the same status
                        ' list lands in exactly one of the two groups.
                        L.AddRange(From x As ISDGenericObject In NewL Where DateDiff(DateInterval.Minute, CType(x, SSObjectKey).KeyLastModifiedAt, Date.Now.ToUniversalTime()) >= 15 _
                                   Select CType(x, SSObjectKey))
                    Case Else
                        ' Completed, Exited, Failed and unknown codes keep every key returned,
                        ' with no age filter.
                        L.AddRange(From x As ISDGenericObject In NewL Select CType(x, SSObjectKey))
                End Select
            Case 2 '   For a specific process, display categories of objects that belong to the process
                ' At this depth the tag is one of the process keys returned by the level-1 branch.
                Dim ProcessKey As SSObjectKey = Node.Tag
                ' Each category is a collection whose parent is the process key; the level-3
                ' branch loads its contents.
                L.AddRange(GetCollection(ProcessKey, "Input Parameters", EnumCollectType.SDObjectInputParameters, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Output Parameters", EnumCollectType.SDObjectOutputParameters, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Status", EnumCollectType.SDObjectStatus, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Messages", EnumCollectType.SDObjectMessages, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Log", EnumCollectType.Log, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
            Case 3 '   Get the objects of the selected category for the selected process
                ' The tag is one of the five category collections from level 2, and GetSubObjects
                ' fetches its objects.
                Dim TVCV As ViewCollection = Node.Tag
                L.AddRange(Await GetSubObjects(TVCV))
        End Select
        Return L
    End Function
End Class
''' <summary>
''' Same pattern as SDView_Process but two levels deeper: scheduled process keys, a single "Counts
''' over time" collection, status messages of the processes a schedule started, then the usual five
''' categories and their objects.
''' </summary>
Public Class SDView_Scheduling
    Inherits View_Base

    Public Async Overrides Function GetParentChildrenAsync(ByVal Node As TreeNode) As Task(Of List(Of ISDGenericObject))
        Dim L As New List(Of ISDGenericObject)
        Dim Level As Integer = If(Node Is Nothing, 0, Node.Level + 1)
        Select Case Level
            Case 0  '  root
                ' Only one root collection is built, and the level-1 branch does not read its
                ' partition code.
                L.AddRange(GetCollection(Nothing, "Scheduled Process Types - ", EnumCollectType.SDObjectsByStatus, "1", Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
            Case 1  '  partitions
                Dim PartitionList As List(Of String)
                If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                    PartitionList = Nothing
                Else
                    If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then
                        Return L
                    Else
                        PartitionList = New List(Of String)
                        PartitionList.Add(SDViewCommon.CurrentCustomer.Partition)
                    End If
                End If

                Dim wCV As ViewCollection = Node.Tag
                Dim ObjectStatusList As List(Of String) = New List(Of String)
                ObjectStatusList.Add("Active")
                '  only scheduled processes
                Dim wSelectString As String = """scheduleCron""  > '@' AND ""scheduleCron"" <> 'One Time'"
                ' Unlike the process view this passes False for partitionAll, orders by name and
                ' adds the select string as the final filter argument.
                Dim NewL = Await GetSSObjectKeysAsync(ObjectStatusList, False, PartitionList, _
                                                      New List(Of String) From {"ScheduledProcess"}, Nothing, EnumOrderBy.ByName, wSelectString)
                ' Replaces L instead of appending, converting the key list to the interface type
                ' the tree expects.
                L = NewL.Cast(Of ISDGenericObject)().ToList()

            Case 2
                '   Get the process types
                Dim ProcessKey As SSObjectKey = Node.Tag
                ' The scheduled key becomes this collection's parent; level 3 reads it back as
                ' ParentSSObjectKey.
                L.AddRange(GetCollection(ProcessKey, "Counts over time", EnumCollectType.SDObjectInputParameters, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
            Case 3
                '   Last X processes started
                Dim MMList As New List(Of MiniMessage)
                Dim wCV As ViewCollection = Node.Tag
                ' Looks up "Process" keys in the scheduled key's own partition, passing the
                ' scheduled key string as a filter and Nothing as the status list.
                Dim NewL = Await GetSSObjectKeysAsync(Nothing, True, New List(Of String) From {wCV.ParentSSObjectKey.Partition}, New List(Of String) From {"Process"}, wCV.ParentSSObjectKey.ToKeyString(), EnumOrderBy.ByLastModified, Nothing)
                ' A Nothing result leaves MMList empty, so the node gets no children rather than
                ' failing.
                If NewL IsNot Nothing Then
                    For Each SSOK As SSObjectKey In NewL.Cast(Of SSObjectKey)()
                        '   Show status messages
                        Dim Process As SDCustomerProcess = Await SSOK.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        MMList.AddRange(Process.StatusMiniMessageList())
                    Next
                End If
                ' The children at this depth are MiniMessages, which is why the level-4 branch
                ' casts Node.Tag to MiniMessage.
                L = MMList.Cast(Of ISDGenericObject)().ToList()
            Case 4
                Dim MM As MiniMessage = Node.Tag
                ' The message's parent key identifies its process, giving the same five categories
                ' SDView_Process shows at level 2.
                Dim ProcessKey As SSObjectKey = MM.ParentSSObjectKey
                L.AddRange(GetCollection(ProcessKey, "Input Parameters", EnumCollectType.SDObjectInputParameters, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Output Parameters", EnumCollectType.SDObjectOutputParameters, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Status", EnumCollectType.SDObjectStatus, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Messages", EnumCollectType.SDObjectMessages, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                L.AddRange(GetCollection(ProcessKey, "Log", EnumCollectType.Log, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
            Case 5 '   Get the objects of the selected category for the selected process
                ' Mirrors level 3 of SDView_Process: the tag is a category collection and
                ' GetSubObjects returns its objects.
                Dim TVCV As ViewCollection = Node.Tag
                L.AddRange(Await GetSubObjects(TVCV))
        End Select
        Return L
    End Function
End Class
