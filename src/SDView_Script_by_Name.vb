''' <summary>
''' Builds a four-level tree of scripts whose names match a search word. Level 0 groups the matching
''' active PTM objects by their "Type" tag, level 1 lists the scripts in one group, level 2 gives
''' each script its version and usage folders, and level 3 fills those folders.
''' GetParentChildrenAsync is called with the node being expanded, or Nothing for the root, and
''' chooses the branch from that node's depth. The root call rebuilds ScriptWithTags and Types, and
''' the level 1 call reads them, so the root must be expanded before any group node.
''' </summary>
Public Class SDView_Script_by_Name
    Inherits View_Base

    ''' <summary>
    ''' Maps each matching script key to its Type tag value. It is rebuilt on each root expansion
    ''' and filtered by group name at level 1.
    ''' </summary>
    Private ScriptWithTags As Dictionary(Of ISDGenericObject, String) = New Dictionary(Of ISDGenericObject, String)
    Public Property SearchWord As String
    ''' <summary>
    ''' Holds the distinct Type tag values found in the last root expansion, one per group node.
    ''' </summary>
    Public Property Types As List(Of String) = New List(Of String)

    Public Sub New(pSearchWord As String)
        MyBase.New()
        Me.SearchWord = pSearchWord
    End Sub
    Public Overrides Async Function GetParentChildrenAsync(Node As TreeNode) As Task(Of List(Of ISDGenericObject))

        Dim ChildrenCollection As List(Of ISDGenericObject) = New List(Of ISDGenericObject)

        ' Depth of the children to produce. A Nothing node means the root list (0); otherwise it
        ' is one deeper than the node, so expanding a group node at Level 0 gives 1.
        Dim NodeLevel As Integer = If(Node Is Nothing, 0, Node.Level + 1)
        Select Case NodeLevel
            Case 0
                Dim newSearchWord As String = If(String.IsNullOrEmpty(SearchWord), SearchWord, Char.ToUpper(SearchWord(0)) & SearchWord.Substring(1).ToLower)
                Dim SSObjectKeyCollection As List(Of ISDGenericObject)
                ' "*" lists every active PTM object by name with no filter. Otherwise the filter
                ' matches the word as typed, in upper case or in lower case, and single quotes are
                ' doubled so that O'Neil becomes 'O''Neil' inside the query.
                If SearchWord = "*" Then
                    SSObjectKeyCollection = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, Nothing, New List(Of String) From {"PTM"}, Nothing, EnumOrderBy.ByName, Nothing)
                Else
                    SSObjectKeyCollection = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, Nothing, New List(Of String) From {"PTM"}, Nothing, EnumOrderBy.ByName, $"contains(""name"", '{SearchWord.Replace("'", "''")}') or contains(""name"", '{SearchWord.ToUpper.Replace("'", "''")}') or contains(""name"", '{SearchWord.ToLower.Replace("'", "''")}')")
                End If
                ' Both caches are cleared so a repeated search starts empty; without this,
                ' Dictionary.Add would throw for a script already stored by an earlier root
                ' expansion.
                ScriptWithTags.Clear()
                Types.Clear()
                For Each SSO As SSObjectKey In SSObjectKeyCollection
                    Dim TheSSO As _SSObject = Await SSO.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                    ' Takes the value of the first tag named "Type"; a script without one is
                    ' grouped under "No Type Tag".
                    Dim TypeTagValue As String = TheSSO.Tags.Where(Function(x) x.Name = "Type").Select(Function(x) x.Value).FirstOrDefault("No Type Tag")
                    If Not Types.Contains(TypeTagValue) Then Types.Add(TypeTagValue)
                    ScriptWithTags.Add(SSO, TypeTagValue)
                Next
                ' Creates one group collection per distinct type, in alphabetical order, named
                ' with the type value that level 1 matches against.
                For Each Sort As String In Types.OrderBy(Function(x) x)
                    ChildrenCollection.AddRange(GetCollection(Nothing, Sort, EnumCollectType.SDObjectsByStatus, Nothing, Nothing, EnumChildrenMaintenance.NoMaintenance, Nothing))
                Next

            Case 1
                ' The group node's tag is a collection created at the root level, and its Name is
                ' a Type value, so this picks every cached script with that tag.
                Dim CurrentNodeView As ViewCollection = Node.Tag
                ChildrenCollection.AddRange(ScriptWithTags.Where(Function(x) x.Value = CurrentNodeView.Name).Select(Function(x) x.Key))

            Case 2
                Dim ParentSSObjectKey As SSObjectKey = Node.Tag
                ' Only PTM scripts get a Script Versions folder, which holds PTV objects. Every
                ' script gets the two reference folders below.
                Select Case ParentSSObjectKey.ObjectType
                    Case "PTM"
                        ChildrenCollection.AddRange(GetCollection(ParentSSObjectKey, "Script Versions", EnumCollectType.SDObjectsByPartition, Nothing, "PTV", EnumChildrenMaintenance.NoMaintenance, Nothing))
                End Select
                ChildrenCollection.AddRange(GetCollection(ParentSSObjectKey, "Used By Scheduled ProcessTypes", EnumCollectType.SDObjectReferences, Nothing, "ScheduledProcess", EnumChildrenMaintenance.NoMaintenance, Nothing))
                ChildrenCollection.AddRange(GetCollection(ParentSSObjectKey, "Used By Customer ProcessTypes", EnumCollectType.SDObjectReferences, Nothing, "CPT", EnumChildrenMaintenance.NoMaintenance, Nothing))

            Case 3
                Dim CurrentNodeView As ViewCollection = Node.Tag
                Select Case CurrentNodeView.NewObjectType
                    Case "PTV"
                        ' Versions are read from the parent script's partition, newest
                        ' modification first.
                        Dim ScriptVersions As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, New List(Of String) From {CurrentNodeView.ParentSSObjectKey.Partition}, New List(Of String) From {"PTV"}, Nothing, EnumOrderBy.ByLastModifiedDescending, Nothing)
                        ChildrenCollection.AddRange(ScriptVersions)

                    Case "ScheduledProcess"
                        'Obtain the Customers ScheduledProcess records
                        Dim ProcessTypePartition As String
                        ' With all customers selected, no partition check applies. A specific
                        ' customer with no KeyStatus returns an empty list. Otherwise each record
                        ' is compared with that customer's partition.
                        If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                            ProcessTypePartition = Nothing
                        Else
                            If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then
                                Return ChildrenCollection
                            Else
                                ProcessTypePartition = SDViewCommon.CurrentCustomer.Partition
                            End If
                        End If
                        'Obtain the ScheduledProcess records referring to the script
                        Dim Customers_Scheduled_Processes As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False, Nothing, New List(Of String) From {"ScheduledProcess"}, CurrentNodeView.ParentSSObjectKey.Partition, EnumOrderBy.ByLastModified, Nothing)
                        ' Collects one entry per scheduled process: the record itself, or the
                        ' placeholder key when its partition differs from the current customer's
                        ' partition.
                        Dim Customers_ProcessTypes As List(Of ISDGenericObject) = New List(Of ISDGenericObject)
                        'Some Scheduled Processes may be belonging to a different Customers but the referred ProcessType dows not belongs to the Customer. If so, we should inform
                        Dim InActiveSSOK As SSObjectKey = New SSObjectKey With {.KeyStatus = "InActive", .KeyName = "<ProcessType belongs to a different Customer>"}
                        For Each SSO As SSObjectKey In Customers_Scheduled_Processes
                            If (ProcessTypePartition Is Nothing) Or (ProcessTypePartition = SSO.Partition) Then
                                Customers_ProcessTypes.Add(SSO)
                            Else
                                Customers_ProcessTypes.Add(InActiveSSOK)
                            End If
                        Next
                        ChildrenCollection.AddRange(Customers_ProcessTypes)

                    Case "CPT"
                        Dim CPTPartition As String
                        If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                            CPTPartition = Nothing
                        Else
                            If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then
                                Return ChildrenCollection
                            Else
                                CPTPartition = SDViewCommon.CurrentCustomer.Partition
                            End If
                        End If

                        ' Follows the same partition rule as the ScheduledProcess branch, applied
                        ' to CPT records that refer to the script's partition.
                        Dim Customers_CPTs As List(Of ISDGenericObject) = Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False, Nothing, New List(Of String) From {"CPT"}, CurrentNodeView.ParentSSObjectKey.Partition, EnumOrderBy.ByLastModified, Nothing)
                        Dim Customers_CPoTs As List(Of ISDGenericObject) = New List(Of ISDGenericObject)
                        'Some CPTs may be belonging to a different Customers but the referred CPoT dows not belongs to the Customer. If so, we should inform
                        Dim InActiveSSOK As SSObjectKey = New SSObjectKey With {.KeyStatus = "InActive", .KeyName = "<ProcessType belongs to a different Customer>"}
                        ' For example, with customer partition P, records in partitions P, Q and P
                        ' give the first record, the placeholder and the third record.
                        For Each SSO As SSObjectKey In Customers_CPTs
                            If (CPTPartition Is Nothing) Or (CPTPartition = SSO.Partition) Then
                                Customers_CPoTs.Add(SSO)
                            Else
                                Customers_CPoTs.Add(InActiveSSOK)
                            End If
                        Next
                        ChildrenCollection.AddRange(Customers_CPoTs)

                End Select
        End Select

        ' Depths above 3 and unknown folder types fall through the Select Case and return the
        ' empty list.
        Return ChildrenCollection

    End Function


End Class
