' Builds a filtered tree of customers, partitions and process types. GetParentChildrenAsync is
' asked for a node's children and picks what to return by the depth of the child level. At the
' customer level it calls GetFilteredScriptVersions, which refills the three private lists with
' active script versions and the scheduled and customer processes that refer to them, and returns
' the partitions holding those processes. Deeper levels build named collections through
' GetCollection and read the filled lists back. A customer node must therefore be expanded before
' its process collections, and each new customer expansion clears and refills the lists.
Imports SmartData.Model
Imports SmartData.Utilities
Public Class SDView_FilteredProcessType
    Inherits View_Base
    ''' <summary>
    ''' Holds every active PTM key from the last customer expansion. It is filled with AddRange
    ''' without a duplicate check and is read only by the loop in GetFilteredScriptVersions.
    ''' </summary>
    Private FilteredScriptVersions As New List(Of SSObjectKey)
    ''' <summary>
    ''' Holds the scheduled and customer processes that passed the partition match in
    ''' GetFilteredScriptVersions. Each add checks Contains first, so a process matched by several
    ''' script versions is kept once. The level 3 branches read these lists back by partition.
    ''' </summary>
    Private FilteredScheduledProcesses As New List(Of SSObjectKey)
    Private FilteredCustomerProcesses As New List(Of SSObjectKey)
    ''' <summary>
    ''' Returns the partition keys of the processes that refer to an active script version's
    ''' partition, and refills the filter lists as a side effect. With the All customer no partition
    ''' list is passed, so processes are fetched across partitions. A missing customer, or one
    ''' without a KeyStatus, returns an empty list before the filters are cleared.
    ''' </summary>
    Private Async Function GetFilteredScriptVersions() As Task(Of List(Of ISDGenericObject))
        Dim ReturnList As New List(Of ISDGenericObject)
        Dim Partitions As List(Of String)
        If SDViewCommon.CurrentCustomer IsNot Nothing AndAlso SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
            Partitions = Nothing
        ElseIf SDViewCommon.CurrentCustomer Is Nothing OrElse SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then
            Return ReturnList
        Else
            Partitions = New List(Of String) From {SDViewCommon.CurrentCustomer.Partition}
        End If
        'get scriptversions of the current customer
        'First empty the filters
        FilteredScriptVersions.Clear()
        FilteredScheduledProcesses.Clear()
        FilteredCustomerProcesses.Clear()
        ' Script versions are fetched without a partition list and in last-modified-descending
        ' order. That order decides which partitions come first in the result.
        Dim ScriptVersions As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, Nothing, New List(Of String) From {"PTM"}, Nothing, EnumOrderBy.ByLastModifiedDescending, Nothing)
        FilteredScriptVersions.AddRange(ScriptVersions.Cast(Of SSObjectKey))
        ' Processes are limited to the chosen partitions and sorted by name. Within one script
        ' version, partitions are therefore added in process-name order, scheduled processes
        ' before customer processes.
        Dim ScheduledProcesses As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False, Partitions, New List(Of String) From {"ScheduledProcess"}, Nothing, EnumOrderBy.ByName, Nothing)
        Dim CustomerProcesses As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False, Partitions, New List(Of String) From {"CPT"}, Nothing, EnumOrderBy.ByName, Nothing)
        Dim SPSKs As List(Of SSObjectKey) = New List(Of SSObjectKey)
        For Each scriptversion As SSObjectKey In FilteredScriptVersions
            ' A process matches when its referenced object key lies in the script version's
            ' partition, and processes with no referenced key are skipped. Example: a script
            ' version in partition P and a scheduled process in partition C that refers to a key
            ' in P. C's partition key is returned once, and the process is kept for level 3.
            For Each ScheduledProcess As SSObjectKey In ScheduledProcesses.Where(Function(x) CType(x, SSObjectKey).KeyReferencedObjects IsNot Nothing AndAlso CType(x, SSObjectKey).KeyReferencedObjects.Partition = scriptversion.Partition)
                If Not ReturnList.Contains(ScheduledProcess.PartitionAsObjectKey) Then
                    ReturnList.Add(ScheduledProcess.PartitionAsObjectKey)
                End If
                If Not FilteredScheduledProcesses.Contains(ScheduledProcess) Then
                    FilteredScheduledProcesses.Add(ScheduledProcess)
                End If
            Next
            For Each CustomerProcess As SSObjectKey In CustomerProcesses.Where(Function(x) CType(x, SSObjectKey).KeyReferencedObjects IsNot Nothing AndAlso CType(x, SSObjectKey).KeyReferencedObjects.Partition = scriptversion.Partition)
                If Not ReturnList.Contains(CustomerProcess.PartitionAsObjectKey) Then
                    ReturnList.Add(CustomerProcess.PartitionAsObjectKey)
                End If
                If Not FilteredCustomerProcesses.Contains(CustomerProcess) Then
                    FilteredCustomerProcesses.Add(CustomerProcess)
                End If
            Next
        Next
        Return ReturnList
    End Function
    ''' <summary>
    ''' Node Is Nothing asks for the roots. Otherwise Level is the depth of the children to produce,
    ''' one more than the node's own depth, so a customer node at depth 0 gets level 1 children.
    ''' </summary>
    Public Overloads Overrides Async Function GetParentChildrenAsync(Node As TreeNode) As Task(Of List(Of ISDGenericObject))
        Dim ReturnList As New List(Of ISDGenericObject)
        Dim Level As Integer
        If Node Is Nothing Then
            Level = 0
        Else
            Level = Node.Level + 1
        End If

        Select Case Level
            Case 0
                'This is the root node of the treeview
                ReturnList.AddRange(GetCollection(Nothing, "Customer", EnumCollectType.SDObjectsByStatus))
            Case 1
                'This is a customer node in the treeview get the script versions, connections, customer default parameters, scheduled process, and customer processes
                Dim MyViewCollection As ViewCollection = CType(Node.Tag, ViewCollection)
                ReturnList.AddRange(Await GetFilteredScriptVersions())
            Case 2
                'This is a scriptversion or connections file or customer default parameters file node in the treeview, get the scripts, input parameters, output parameters
                Dim MySSObjectKey As SSObjectKey = CType(Node.Tag, SSObjectKey)
                ' Each child is a named collection tied to the selected partition key. The
                ' Connections collection only allows adding and is filled at level 3, while the
                ' two process collections allow adding and removing.
                ReturnList.AddRange(GetCollection(MySSObjectKey, "Connections", EnumCollectType.SDObjectsByPartition, Nothing, "Connection", EnumChildrenMaintenance.CanAdd))
                ReturnList.AddRange(GetCollection(MySSObjectKey, "Customer Default Parameters", EnumCollectType.SDObjectInputParameters))
                ReturnList.AddRange(GetCollection(MySSObjectKey, "Scheduled ProcessTypes", EnumCollectType.SDObjectsByPartition, Nothing, "ScheduledProcess", EnumChildrenMaintenance.CanAddAndRemove))
                ReturnList.AddRange(GetCollection(MySSObjectKey, "Customer ProcessTypes", EnumCollectType.SDObjectsByPartition, Nothing, "CPT", EnumChildrenMaintenance.CanAddAndRemove))
            Case 3
                'Special case connection: filtered
                Dim ParentSSObjectKey As ViewCollection = CType(Node.Tag, ViewCollection)
                Select Case ParentSSObjectKey.NewObjectType
                    Case "Connection"
                        Dim MySSObjectKey As SSObjectKey = CType(Node.Parent.Tag, SSObjectKey)
                        ' Connections are read from the partition of the collection's parent key
                        ' and loaded as CustomerConnection objects from local or cloud storage.
                        ' Keys that load as Nothing are dropped before grouping.
                        Dim Connections As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False, New List(Of String) From {MySSObjectKey.Partition}, New List(Of String) From {"Connection"}, Nothing, EnumOrderBy.ByName, Nothing)
                        Dim ConnectionList As New List(Of CustomerConnection)
                        For Each ConnectionObjectKey As SSObjectKey In Connections.Cast(Of SSObjectKey)
                            ConnectionList.Add(Await ConnectionObjectKey.ToSSObjectAsync(Of CustomerConnection)(SSObjectKey.EnumRetrievalMode.LocalOrCloud))
                        Next
                        ' Builds one collection per ConnectionTypeName, sorted by that name. A
                        ' group keyed X becomes a collection titled "X Connections" that carries
                        ' the group's object keys, which level 4 returns without a new fetch.
                        For Each Connection In ConnectionList.Where(Function(x) x IsNot Nothing).GroupBy(Function(x) x.ConnectionTypeName).OrderBy(Function(x) x.Key).ToList
                            ReturnList.AddRange(GetCollection(MySSObjectKey, Connection.Key & " Connections", EnumCollectType.SDObjectsByPartition, Nothing, "Connection", EnumChildrenMaintenance.CanAddAndRemove, Connection.Select(Of ISDGenericObject)(Function(x) x.MyObjectKey).ToList))
                        Next
                    Case "ScheduledProcess"
                        ' Reads the lists filled at level 1 and keeps processes in the same
                        ' partition as the collection's parent key, sorted by KeyName. The lists
                        ' stay empty until a customer node has been expanded.
                        ReturnList.AddRange(FilteredScheduledProcesses.Where(Function(x) x.Partition = ParentSSObjectKey.ParentSSObjectKey.Partition).OrderBy(Function(x) x.KeyName))
                    Case "CPT"
                        ReturnList.AddRange(FilteredCustomerProcesses.Where(Function(x) x.Partition = ParentSSObjectKey.ParentSSObjectKey.Partition).OrderBy(Function(x) x.KeyName))
                    ' VB string comparison treats Nothing and an empty string alike, so
                    ' collections created without an object type land here and expand through
                    ' GetSubObjects.
                    Case Nothing
                        ReturnList.AddRange(Await GetSubObjects(ParentSSObjectKey))
                End Select

            Case 4
                ' For process keys, scheduled process scripts may be added, while customer process
                ' scripts allow no maintenance and also gain an output parameter collection. Keys
                ' of other object types get no children.
                If TypeOf Node.Tag Is SSObjectKey Then
                    Dim MySSObjectKey As SSObjectKey = CType(Node.Tag, SSObjectKey)
                    Select Case MySSObjectKey.ObjectType
                        Case "Connection"
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Parameters", EnumCollectType.SDObjectInputParameters))
                        Case "ScheduledProcess"
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Input Parameters", EnumCollectType.SDObjectInputParameters))
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Script", EnumCollectType.SDScript, Nothing, "PTM", EnumChildrenMaintenance.CanAdd))
                        Case "CPT"
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Input Parameters", EnumCollectType.SDObjectInputParameters))
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Output Parameters", EnumCollectType.SDObjectOutputParameters))
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Script", EnumCollectType.SDScript, Nothing, "PTM", EnumChildrenMaintenance.NoMaintenance))
                    End Select
                Else
                    Dim ParentViewCollection As ViewCollection = CType(Node.Tag, ViewCollection)
                    Select Case ParentViewCollection.NewObjectType
                        Case "Connection"
                            ' Per-type connection collections already hold their keys from level
                            ' 3, so no fetch is needed. Collections of any other type give no
                            ' children at this depth.
                            ReturnList.AddRange(ParentViewCollection.MyLoadedSSObjects)
                            Return ReturnList
                    End Select
                    Return ReturnList
                End If

            Case 5
                ' Collections at this depth expand through GetSubObjects. Keys, such as the
                ' connection keys listed at level 4, get the same per-type collections as keys at
                ' level 4.
                If TypeOf Node.Tag Is ViewCollection Then
                    Dim ParentViewCollection As ViewCollection = CType(Node.Tag, ViewCollection)
                    ReturnList.AddRange(Await GetSubObjects(ParentViewCollection))
                Else
                    'This is a scriptversion or connections file or customer default parameters file node in the treeview, get the scripts, input parameters, output parameters
                    Dim MySSObjectKey As SSObjectKey = CType(Node.Tag, SSObjectKey)
                    Select Case MySSObjectKey.ObjectType
                        Case "Connection"
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Parameters", EnumCollectType.SDObjectInputParameters))
                        Case "ScheduledProcess"
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Input Parameters", EnumCollectType.SDObjectInputParameters))
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Script", EnumCollectType.SDScript, Nothing, "PTM", EnumChildrenMaintenance.CanAdd))
                        Case "CPT"
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Input Parameters", EnumCollectType.SDObjectInputParameters))
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Output Parameters", EnumCollectType.SDObjectOutputParameters))
                            ReturnList.AddRange(GetCollection(MySSObjectKey, "Script", EnumCollectType.SDScript, Nothing, "PTM", EnumChildrenMaintenance.NoMaintenance))
                    End Select
                End If

            ' Only collections still expand at depth 6; keys there, and every deeper level through
            ' Case Else, return an empty list.
            Case 6
                If TypeOf Node.Tag Is ViewCollection Then
                    Dim ParentViewCollection As ViewCollection = CType(Node.Tag, ViewCollection)
                    ReturnList.AddRange(Await GetSubObjects(ParentViewCollection))
                Else
                    Return ReturnList
                End If
            Case Else

        End Select
        Return ReturnList
    End Function

End Class
