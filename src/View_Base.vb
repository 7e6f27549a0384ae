''' <summary>
''' Serves a tree view of cloud-stored objects: it builds filtered key queries, expands collection
''' nodes into their child items, and adds or removes children behind a maintenance gate.
''' GetCollection creates ViewCollection placeholders. Those placeholders come back as TreeNode.Tag
''' values, and GetSubObjects, AddNewChildToParentAsync and RemoveChildFromParentAsync read their
''' CollectionType, ParentSSObjectKey, NewObjectType and ChildrenMaintenance to decide what to do.
''' Children produced by GetSubObjects or AddNewChildToParentAsync get ParentSSObjectKey set to the
''' collection's parent, and the remove path reads that key to find the owning object. The Filter
''' properties take effect only when GetSSObjectKeysAsync is called with UserFilterActive True, and
''' subclasses must supply GetParentChildrenAsync.
''' </summary>
Public MustInherit Class View_Base : Implements ISDView

    ''' <summary>
    ''' Single shared instance returned by GetSSObjectKeysAsync and GetSubObjects for every empty
    ''' result. Callers must treat returned lists as read-only, because adding to this one would
    ''' make later empty results non-empty for every view.
    ''' </summary>
    Private Shared EmptyList As New List(Of ISDGenericObject)
    Protected Sub New()
        MyBase.new
        ' Derived views start non-admin. Admin is Overridable, so a subclass may compute it
        ' instead of storing it.
        Admin = False
    End Sub
    Public Overridable Property Admin As Boolean
    ''' <summary>
    ''' The four filter properties are read only by GetSSObjectKeysAsync, and only when its
    ''' UserFilterActive argument is True. Nothing in any of them adds no clause.
    ''' </summary>
    Property FilterStatus As String Implements ISDView.FilterStatus
    ''' <summary>
    ''' Holds comma-separated user names, split without trimming: "ann, bob" yields 'ann' and '
    ''' bob', and the second keeps its leading space inside the quotes.
    ''' </summary>
    Property FilterUser As String Implements ISDView.FilterUser
    ''' <summary>
    ''' Both bounds are inclusive and are converted to UTC before serialization. Either may be set
    ''' alone for an open-ended range.
    ''' </summary>
    Property FilterLastModifiedAtFrom As DateTime? Implements ISDView.FilterLastModifiedAtFrom
    Property FilterLastModifiedAtTo As DateTime? Implements ISDView.FilterLastModifiedAtTo


    ''' <summary>
    ''' Builds one ViewCollection describing a child collection of MyParent and returns it as a
    ''' single-item list, the same List(Of ISDGenericObject) shape the other loaders return. The
    ''' defaults matter later: NoMaintenance makes both AddNewChildToParentAsync and
    ''' RemoveChildFromParentAsync refuse, and NewObjectType is what AddNewChildToParentAsync
    ''' switches on to choose what to create.
    ''' </summary>
    Protected Function GetCollection(MyParent As SSObjectKey, Name As String, CollectionType As EnumCollectType, Optional Partition As String = Nothing,
                                            Optional NewObjectType As String = Nothing, Optional ChildrenMaintenance As EnumChildrenMaintenance = EnumChildrenMaintenance.NoMaintenance, Optional ChildrenSSObjects As List(Of ISDGenericObject) = Nothing) As List(Of ISDGenericObject)
        Dim Result As New List(Of ISDGenericObject)
        ' ChildrenSSObjects is stored as MyLoadedSSObjects as given, Nothing included.
        Result.Add(New ViewCollection With {.ParentSSObjectKey = MyParent, .Name = Name, .CollectionType = CollectionType, .Partition = Partition, .NewObjectType = NewObjectType, .ChildrenMaintenance = ChildrenMaintenance, .MyLoadedSSObjects = ChildrenSSObjects})
        Return Result
    End Function

    ''' <summary>
    ''' Each view implements this to produce the children of a tree node.
    ''' </summary>
    Public MustOverride Function GetParentChildrenAsync(Node As TreeNode) As Task(Of List(Of ISDGenericObject)) Implements ISDView.GetParentChildrenAsync
    ''' <summary>
    ''' Queries the API for object keys matching the given lists and filters, and returns them
    ''' sorted. It returns Nothing when the session is not authenticated, but the shared EmptyList
    ''' on an API error, a Nothing response or a missing key list, so callers can tell those cases
    ''' apart.
    ''' </summary>
    Public Async Function GetSSObjectKeysAsync(StatusList As List(Of String),
                                               UserFilterActive As Boolean,
                                               PartitionList As List(Of String),
                                               ObjectTypeList As List(Of String),
                                               Optional ReferencedObjects As String = Nothing,
                                               Optional orderby As EnumOrderBy = EnumOrderBy.ByName,
                                               Optional CustomFilter As String = Nothing) As Task(Of List(Of ISDGenericObject))

        ' Each non-empty input adds one clause, and the clauses are joined with AND afterwards, so
        ' no inputs give an empty expression. Example: StatusList {"Active","Draft"} yields
        ' "status" IN ['Active','Draft'].
        Dim Filter As New List(Of String)
        If StatusList?.Count > 0 Then Filter.Add($"""status"" IN [{String.Join(",", StatusList.Select(Function(x) $"'{x}'"))}]")
        If PartitionList?.Count > 0 Then Filter.Add($"""PK"" IN [{String.Join(",", PartitionList.Select(Function(x) $"'{x}'"))}]")
        ' Types match by prefix of SK and are OR-ed inside parentheses so they act as one AND
        ' term: {"CPT","Org"} gives ( begins_with("SK", 'CPT') OR begins_with("SK", 'Org') ).
        If ObjectTypeList?.Count > 0 Then Filter.Add($"( {String.Join(" OR ", ObjectTypeList.Select(Function(x) $"begins_with(""SK"", '{x}')"))} )")
        If UserFilterActive Then
            If FilterUser IsNot Nothing Then
                Dim users As String() = FilterUser.Split(","c)
                ' Each user matches either as owner or as last modifier, and all users are OR-ed
                ' inside one parenthesized clause, so "ann,bob" matches objects touched by either.
                Filter.Add($"( {String.Join(" OR ", users.Select(Function(x) $" ""owner"" = '{x}' OR ""lastModifiedBy"" = '{x}' "))} )")
            End If
            If FilterLastModifiedAtFrom IsNot Nothing Then
                ' The serialized timestamp has its surrounding double quotes trimmed so it can sit
                ' inside single quotes and be compared against lastModifiedAt.
                Filter.Add($"""lastModifiedAt"" >= '{DXJSON.SerializeToJSON(FilterLastModifiedAtFrom.Value.ToUniversalTime()).Trim(""""c)}'")
            End If
            If FilterLastModifiedAtTo IsNot Nothing Then
                Filter.Add($"""lastModifiedAt"" <= '{DXJSON.SerializeToJSON(FilterLastModifiedAtTo.Value.ToUniversalTime()).Trim(""""c)}'")
            End If
        End If
        ' The caller's expression is wrapped in parentheses so an OR inside it cannot escape the
        ' AND chain.
        If CustomFilter IsNot Nothing Then Filter.Add($"({CustomFilter})")
        If ReferencedObjects IsNot Nothing Then
            ' Keeps only objects whose referencedObjects entries hold the given key in
            ' ssObjectKey.
            Filter.Add($"contains(""referencedObjects"".""ssObjectKey"", '{ReferencedObjects}')")
        End If

        Dim Expression As String = String.Join(" AND ", Filter)

        ' Authentication is checked only after the expression is built. An unauthenticated session
        ' returns Nothing rather than EmptyList.
        If Await SSAPI.IsAuthenticated() = False Then Return Nothing
        Dim ObjectTypeFilter As String
        ' A single type or partition is passed as a direct argument as well as inside the
        ' expression. With zero or several values, the type argument becomes "*" and the partition
        ' argument an empty string, and the expression alone does the narrowing.
        If ObjectTypeList IsNot Nothing AndAlso ObjectTypeList.Count = 1 Then ObjectTypeFilter = ObjectTypeList.First Else ObjectTypeFilter = "*"
        Dim PartitionFilter As String
        If PartitionList IsNot Nothing AndAlso PartitionList.Count = 1 Then PartitionFilter = PartitionList.First Else PartitionFilter = ""


        Dim Response = Await SSAPI.GetSSObjectKeyListAsync(PartitionFilter, ObjectTypeFilter, Expression)
        ' Any APIStatus of 100 or above counts as failure and yields the shared EmptyList.
        If Response Is Nothing OrElse Response.APIStatus >= 100 Then Return EmptyList
        ' Caps the result: 450 keys raise the warning and keep the first 300 in the order the API
        ' returned them, before any sorting.
        If Response.ListofKeys IsNot Nothing AndAlso Response.ListofKeys.Count > 300 Then
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Too many Cloud Objects were asked to be retrieved. Only the first 300 will be shown. Please apply a stricter filter!", C_Message.InteractionLevel.TechnicalForceInteraction)
            Response.ListofKeys = Response.ListofKeys.Take(300).ToList()
        End If
        If Response.ListofKeys IsNot Nothing Then
            ' Keys are cast to ISDGenericObject for the return type and cast back to SSObjectKey
            ' inside each sort key below.
            Dim WorkResult = Response.ListofKeys.Cast(Of ISDGenericObject).ToList
            Select Case orderby
                Case EnumOrderBy.ByLastModified
                    ' The "s" format gives a sortable yyyy-MM-ddTHH:mm:ss string, so string order
                    ' equals time order. Appending KeyName breaks ties between keys modified in
                    ' the same second.
                    Return WorkResult.OrderBy(Function(x) CType(x, SSObjectKey).KeyLastModifiedAt.ToString("s") & CType(x, SSObjectKey).KeyName).ToList()
                Case EnumOrderBy.ByLastModifiedDescending
                    Return WorkResult.OrderByDescending(Function(x) CType(x, SSObjectKey).KeyLastModifiedAt.ToString("s") & CType(x, SSObjectKey).KeyName).ToList()
                Case EnumOrderBy.ByName
                    ' Sorts by name first and uses the timestamp only to break ties between equal
                    ' names. ByName is the default orderby.
                    Return WorkResult.OrderBy(Function(x) CType(x, SSObjectKey).KeyName & CType(x, SSObjectKey).KeyLastModifiedAt.ToString("s")).ToList()
                Case Else
                    ' Any other EnumOrderBy value keeps the order the API returned.
                    Return Response.ListofKeys.Cast(Of ISDGenericObject).ToList()
            End Select
        Else
            Return EmptyList
        End If

    End Function

    ''' <summary>
    ''' Expands a ViewCollection into its child items by loading the parent object and picking the
    ''' list that matches CollectionType and the parent's ObjectType. Each combination not handled
    ''' falls through to the shared EmptyList at the end. Parameters and authorizations get
    ''' ParentSSObjectKey set to the collection's parent, which RemoveChildFromParentAsync reads to
    ''' find the owning object.
    ''' </summary>
    Public Async Function GetSubObjects(ViewCollection As ViewCollection) As Task(Of List(Of ISDGenericObject))
        Select Case ViewCollection.CollectionType
            Case EnumCollectType.SDObjectReferences
                ' References are listed only for User and Team parents. Any other parent type
                ' reaches the final EmptyList.
                Dim ReferencingObjectType As String = ViewCollection.ParentSSObjectKey.ObjectType
                Select Case ReferencingObjectType
                    Case "User"
                        ' The user object is loaded locally or from the cloud. Its Teams and Roles
                        ' lists hold keys, not objects.
                        Dim MyUser As SDUser = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of SDUser)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        Dim MyTeams As List(Of SSObjectKey)
                        Dim ObjectType = ViewCollection.NewObjectType
                        ' NewObjectType picks which list of the user to show: "Team" gives its
                        ' Teams and "Role" gives its Roles.
                        Select Case ObjectType
                            Case "Team"
                                MyTeams = MyUser.Teams
                            Case "Role"
                                MyTeams = MyUser.Roles
                        End Select
                        If MyTeams IsNot Nothing AndAlso MyTeams.Count > 0 Then
                            For Each Team As SSObjectKey In MyTeams
                                Dim TeamObject As _SSObject = Await Team.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                'get the Keys fully loaded
                            Next
                            ' Sorted by each key's ToString text. The keys themselves are
                            ' returned, not the objects loaded in the loop.
                            Dim OrderedTeams = From X In MyTeams Order By X.ToString
                            Return OrderedTeams.Cast(Of ISDGenericObject).ToList
                        Else
                            Return EmptyList
                        End If
                    ' A team lists only roles, so any NewObjectType other than "Role" leaves
                    ' MyRoles unset and yields EmptyList.
                    Case "Team"
                        Dim MyTeam As SDTeam = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of SDTeam)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        Dim MyRoles As List(Of SSObjectKey)
                        Dim ObjectType = ViewCollection.NewObjectType
                        Select Case ObjectType
                            Case "Role"
                                MyRoles = MyTeam.Roles
                        End Select
                        If MyRoles IsNot Nothing AndAlso MyRoles.Count > 0 Then
                            For Each Role As SSObjectKey In MyRoles
                                Dim RoleObject As _SSObject = Await Role.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                'get the Keys fully loaded
                            Next
                            Dim OrderedTeams = From X In MyRoles Order By X.ToString
                            Return OrderedTeams.Cast(Of ISDGenericObject).ToList
                        Else
                            Return EmptyList
                        End If
                    Case Else
                End Select
            ' For this group the parent's ObjectType decides first. The Org, Connection and Role
            ' branches return their one list for any of these collection types, while the
            ' ScheduledProcess, CPT and Process branches check CollectionType again.
            Case EnumCollectType.SDObjectInputParameters, EnumCollectType.SDObjectOutputParameters, EnumCollectType.SDObjectMessages, EnumCollectType.SDObjectStatus, EnumCollectType.SDScript, EnumCollectType.Log, EnumCollectType.SDAuthorizations
                Select Case ViewCollection.ParentSSObjectKey.ObjectType
                    Case "Org"
                        Dim MyOrg As SmartDataCustomer = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        ' An Org exposes only its input parameters, sorted by Name, whichever
                        ' collection type in this group asked.
                        If MyOrg Is Nothing OrElse MyOrg.InputParamaters Is Nothing Then Return EmptyList
                        Dim AllInputParams = MyOrg.InputParamaters.OrderBy(Function(x) x.Name).Cast(Of ParameterKeyPair).ToList
                        ' Ties each parameter back to the collection's parent so a later removal
                        ' can find and update the owning object.
                        AllInputParams.ForEach(Sub(x) x.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                        Return AllInputParams.Cast(Of ISDGenericObject).ToList
                    Case "ScheduledProcess"
                        Dim Process As ScheduledProcess = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        If Process Is Nothing Then Return EmptyList
                        Select Case ViewCollection.CollectionType
                            Case EnumCollectType.SDScript
                                If Process.ProcessTypeSSObjectKey Is Nothing Then Return EmptyList
                                ' Loads the process type object through its key before the key is
                                ' returned as the single child. The key's ParentSSObjectKey is
                                ' then pointed at the scheduled process.
                                Await Process.ProcessTypeSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                Process.ProcessTypeSSObjectKey.ParentSSObjectKey = ViewCollection.ParentSSObjectKey
                                Dim ProcessString As New List(Of ISDGenericObject)
                                ProcessString.Add(Process.ProcessTypeSSObjectKey)
                                Return ProcessString
                            Case EnumCollectType.SDObjectInputParameters
                                If Process.InputParamaters Is Nothing Then Return EmptyList
                                Dim AllInputParams = Process.InputParamaters.OrderBy(Function(x) x.Name).Cast(Of ParameterKeyPair).ToList
                                AllInputParams.ForEach(Sub(x) x.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                                Return AllInputParams.Cast(Of ISDGenericObject).ToList
                        End Select
                    Case "CPT"
                        ' CPT collections offer three lists: the process type as its script, input
                        ' parameters and output parameters.
                        Dim CPT As CustomerProcessType = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of CustomerProcessType)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        If CPT Is Nothing Then Return EmptyList
                        Select Case ViewCollection.CollectionType
                            Case EnumCollectType.SDScript
                                If CPT.ProcessTypeSSObjectKey Is Nothing Then Return EmptyList
                                Await CPT.ProcessTypeSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                CPT.ProcessTypeSSObjectKey.ParentSSObjectKey = ViewCollection.ParentSSObjectKey
                                Dim ProcessString As New List(Of ISDGenericObject)
                                ProcessString.Add(CPT.ProcessTypeSSObjectKey)
                                Return ProcessString
                            Case EnumCollectType.SDObjectInputParameters
                                If CPT.InputParamaters Is Nothing Then Return EmptyList
                                Dim AllInputParams = CPT.InputParamaters.OrderBy(Function(x) x.Name).Cast(Of ParameterKeyPair).ToList
                                AllInputParams.ForEach(Sub(x) x.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                                Return AllInputParams.Cast(Of ISDGenericObject).ToList
                            Case EnumCollectType.SDObjectOutputParameters
                                If CPT.OutputParameters Is Nothing Then Return EmptyList
                                Dim AllInputParams = CPT.OutputParameters.OrderBy(Function(x) x.Name).Cast(Of ParameterKeyPair).ToList
                                AllInputParams.ForEach(Sub(x) x.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                                Return AllInputParams.Cast(Of ISDGenericObject).ToList
                        End Select
                    Case "Process"
                        ' Process parents handle the widest set: input and output parameters,
                        ' status entries, log files and message rows.
                        Dim MyProcess As SDCustomerProcess = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        If MyProcess Is Nothing Then Return EmptyList
                        Select Case ViewCollection.CollectionType
                            Case EnumCollectType.SDObjectInputParameters
                                If MyProcess.InputParamaters Is Nothing Then Return EmptyList
                                ' Nothing entries are dropped first, because OrderBy reads x.Name
                                ' and would throw on a Nothing entry.
                                Dim AllInputParams = MyProcess.InputParamaters _
                                    .Where(Function(x) x IsNot Nothing) _
                                    .OrderBy(Function(x) x.Name) _
                                    .Cast(Of ParameterKeyPair) _
                                    .ToList
                                AllInputParams.ForEach(Sub(x) x.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                                Return AllInputParams.Cast(Of ISDGenericObject).ToList
                            Case EnumCollectType.SDObjectOutputParameters
                                If MyProcess.OutputParameters Is Nothing Then Return EmptyList
                                Dim AllInputParams = MyProcess.OutputParameters.OrderBy(Function(x) x.Name).Cast(Of ParameterKeyPair).ToList
                                AllInputParams.ForEach(Sub(x) x.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                                Return AllInputParams.Cast(Of ISDGenericObject).ToList
                            Case EnumCollectType.SDObjectStatus
                                ' Status entries come straight from the process and are not
                                ' re-parented here.
                                Return MyProcess.StatusMiniMessageList().Cast(Of ISDGenericObject).ToList
                            Case EnumCollectType.Log
                                ' A single LogFileName takes precedence over the LogFileNames
                                ' list. Each file becomes a MiniMessage titled "Log" of type
                                ' "text", dated with the process's Created time, so two names in
                                ' LogFileNames give two such entries.
                                If MyProcess.LogFileName IsNot Nothing Then
                                    Dim Log As New List(Of ISDGenericObject)
                                    Log.Add(New MiniMessage With {.MessageText = "Log", .ObjectName = MyProcess.LogFileName, .Type = "text", .ParentSSObjectKey = ViewCollection.ParentSSObjectKey, .DateTime = MyProcess.Created})
                                    Return Log
                                ElseIf MyProcess.LogFileNames IsNot Nothing AndAlso MyProcess.LogFileNames.Count > 0 Then
                                    Dim Logs As New List(Of ISDGenericObject)
                                    For Each ELement In MyProcess.LogFileNames
                                        Logs.Add(New MiniMessage With {.MessageText = "Log", .ObjectName = ELement, .Type = "text", .ParentSSObjectKey = ViewCollection.ParentSSObjectKey, .DateTime = MyProcess.Created})
                                    Next
                                    Return Logs
                                Else
                                    Return EmptyList
                                End If
                            Case EnumCollectType.SDObjectMessages
                                ' Messages are the process's Log rows, returned in stored order
                                ' without sorting.
                                If MyProcess.Log Is Nothing Then Return EmptyList
                                Dim AllRows = MyProcess.Log
                                Return AllRows.Cast(Of ISDGenericObject).ToList
                            Case EnumCollectType.SDAttachment
                        End Select
                    Case "Connection"
                        Dim MyConnection As CustomerConnection = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of CustomerConnection)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        If MyConnection Is Nothing OrElse MyConnection.Parameters Is Nothing Then Return EmptyList
                        ' Connection parameters are sorted by Name and re-parented like the other
                        ' parameter lists.
                        Dim AllRows = MyConnection.Parameters.OrderBy(Function(x) x.Name).Cast(Of ParameterKeyPair).ToList
                        AllRows.ForEach(Sub(X) X.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                        Return AllRows.Cast(Of ISDGenericObject).ToList
                    Case "Role"
                        Dim MyRole As CustomerRole = Await ViewCollection.ParentSSObjectKey.ToSSObjectAsync(Of CustomerRole)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        If MyRole Is Nothing OrElse MyRole.Authorizations Is Nothing Then Return EmptyList
                        ' Authorizations are sorted by their ToString text and linked to the Role
                        ' key, as parameters are linked to their owners.
                        Dim AllRows = MyRole.Authorizations.OrderBy(Function(x) x.ToString).Cast(Of SDAuthorization).ToList
                        AllRows.ForEach(Sub(X) X.ParentSSObjectKey = ViewCollection.ParentSSObjectKey)
                        Return AllRows.Cast(Of ISDGenericObject).ToList
                    Case Else
                End Select
            Case Else
        End Select
        ' Reached by every collection type or parent type that has no matching branch above.
        Return EmptyList

    End Function

    ''' <summary>
    ''' Creates a new child for the collection node ParentNode and returns it. Depending on
    ''' CollectionType, the child is a new object key, a parameter or authorization added to the
    ''' parent, or a reference chosen by the user. It returns Nothing when the Tag is not a
    ''' ViewCollection, maintenance forbids adding, the user cancels, authorization fails or an
    ''' exception occurs. Changed parent objects get new LastModifiedAt and LastModifiedBy values in
    ''' memory, no Save is called in this method, and NewChildObject is not read.
    ''' </summary>
    Public Overridable Async Function AddNewChildToParentAsync(ParentNode As TreeNode, Optional NewChildObject As Object = Nothing) As Task(Of ISDGenericObject) Implements ISDView.AddNewChildToParentAsync
        Try
            Dim MyCollection As ViewCollection = TryCast(ParentNode.Tag, ViewCollection)
            If MyCollection Is Nothing Then Return Nothing
            ' Only CanAdd and CanAddAndRemove go on to the type dispatch below. Their empty Case
            ' lets them through.
            Select Case MyCollection.ChildrenMaintenance
                Case EnumChildrenMaintenance.NoMaintenance, EnumChildrenMaintenance.CanRemove
                    Return Nothing
                Case EnumChildrenMaintenance.CanAdd, EnumChildrenMaintenance.CanAddAndRemove
                Case Else
                    Return Nothing
            End Select
            Select Case MyCollection.CollectionType
                Case EnumCollectType.SDObjectsByStatus, EnumCollectType.SDObjectsByPartition
                    ' new object can be added here!
                    Dim MyPartition As String = Nothing
                    Dim NewSSObject As _SSObject
                    ' NewObjectType picks the class. PTM and Org objects get no partition, and
                    ' every other type needs the collection's parent key and takes its Partition,
                    ' returning Nothing if that key is missing.
                    Select Case MyCollection.NewObjectType
                        Case "PTM"
                            NewSSObject = New SDProcessTypeM()
                        Case "Org"
                            NewSSObject = New SmartDataCustomer()
                        Case "CPT"
                            If MyCollection.ParentSSObjectKey Is Nothing Then Return Nothing
                            NewSSObject = New CustomerProcessType()
                            MyPartition = MyCollection.ParentSSObjectKey.Partition
                        Case "ScheduledProcess"
                            If MyCollection.ParentSSObjectKey Is Nothing Then Return Nothing
                            NewSSObject = New ScheduledProcess()
                            MyPartition = MyCollection.ParentSSObjectKey.Partition
                        Case "Connection"
                            If MyCollection.ParentSSObjectKey Is Nothing Then Return Nothing
                            ' Asks the user to pick a connection type from the names of
                            ' EnumConnectiontype, offered as a comma-separated selection list.
                            Dim conv As New BL_USERConstants With {.Caption = "Choose the Connection Type", .Value = "", .InputType = BL_USERConstants.EnumInputType.Selection, .Key = "Nothing",
                                .ExtraProperties = String.Join(",", [Enum].GetNames(GetType(_BLC_Connection_BaseClass.EnumConnectiontype)))}
                            If Await BL_UserParameterInput.GetInput(Nothing, conv, False, Nothing) = False Then Return Nothing
                            Dim cust As New CustomerConnection With {.ConnectionTypeName = conv._RunTimeValue}
                            ' Seeds the new connection's Parameters with the list paired with the
                            ' chosen type name in UserParameterList.
                            cust.Parameters = (From X In CustomerConnection.UserParameterList Where X.Item1 = conv._RunTimeValue).Select(Function(x) x.Item2).First()
                            NewSSObject = cust
                            MyPartition = MyCollection.ParentSSObjectKey.Partition
                        Case "Role"
                            If MyCollection.ParentSSObjectKey Is Nothing Then Return Nothing
                            NewSSObject = New CustomerRole()
                            MyPartition = MyCollection.ParentSSObjectKey.Partition
                        Case "User"
                            Dim NewUserEmail = InputBox("Email Address of New User", "User Name /User Email", "")
                            If NewUserEmail = "" Then Return Nothing
                            ' Performs a minimal shape check: exactly one "@" and no spaces, so
                            ' "a@b@c" and "a b@c" are both rejected.
                            If NewUserEmail.Where(Function(x) x = "@").Count <> 1 OrElse NewUserEmail.Where(Function(x) x = " ").Count > 0 Then
                                MessageBox.Show("Invalid Email address")
                                Return Nothing
                            End If
                            If MyCollection.ParentSSObjectKey Is Nothing Then Return Nothing
                            NewSSObject = New SDUser() With {.Name = NewUserEmail}
                            MyPartition = MyCollection.ParentSSObjectKey.Partition
                        Case "Team"
                            If MyCollection.ParentSSObjectKey Is Nothing Then Return Nothing
                            NewSSObject = New SDTeam
                            MyPartition = MyCollection.ParentSSObjectKey.Partition
                        Case Else : Return Nothing
                    End Select
                    ' Every new object gets the same stamps: the current user's Username as owner
                    ' and last modifier, status Active, a UTC modification time, and Name "New"
                    ' unless already set, as for a User whose name is the email.
                    NewSSObject.Owner = SSAPI.CurrentCognitoUser.Username
                    NewSSObject.Status = "Active"
                    NewSSObject.LastModifiedAt = Now.ToUniversalTime
                    NewSSObject.LastModifiedBy = NewSSObject.Owner
                    NewSSObject.Name = If(NewSSObject.Name, "New")
                    ' The key is built before the authorization check so that the check runs
                    ' against the exact key and partition being created.
                    Dim NewSSObjectKey As SSObjectKey = SSObjectKey.NewObjectKey(NewSSObject, MyPartition)
                    If SSAPI.CheckAuthorizationLocal(NewSSObjectKey, "Save") Then
                    Else
                        MessageBox.Show("Not authorized to add object here")
                        Return Nothing
                    End If
                    Return NewSSObjectKey
                ' Parameters and authorizations are added to the parent object itself, after a
                ' Save authorization check on the parent key.
                Case EnumCollectType.SDObjectInputParameters, EnumCollectType.SDObjectOutputParameters, EnumCollectType.SDAuthorizations ' new object can be added here!
                    Dim NewParent As SSObjectKey = MyCollection.ParentSSObjectKey
                    If SSAPI.CheckAuthorizationLocal(NewParent, "Save") Then
                    Else
                        MessageBox.Show("Not authorized to add new object here")
                        Return Nothing
                    End If
                    Dim NewParameter As String
                    Dim SelectedParameter As ParameterKeyPair
                    ' ScheduledProcess and CPT parents offer a choice from the merged parameter
                    ' list, using output parameters when this is an output collection. Other
                    ' parents take a free-typed name.
                    If NewParent IsNot Nothing AndAlso ((NewParent.ObjectType = "ScheduledProcess") Or (NewParent.ObjectType = "CPT")) Then
                        Dim Parameters = Await ParameterKeyPair.GetMergedParameters(NewParent, MyCollection.CollectionType = EnumCollectType.SDObjectOutputParameters, Nothing)
                        ' Names are quoted in CSV style, with inner quotes doubled, before being
                        ' joined with commas: Size "L" becomes "Size ""L""".
                        Dim ToSelect As New BL_USERConstants With {.Caption = "Choose from the available Parameters", .Value = "", .InputType = BL_USERConstants.EnumInputType.Selection, .Key = "Nothing", .ExtraProperties = String.Join(",", Parameters.Select(Function(x) """" & x.Name.Replace("""", """""") & """"))}
                        If Await BL_UserParameterInput.GetInput(Nothing, ToSelect, False, Nothing) = False Then Return Nothing
                        NewParameter = ToSelect._RunTimeValue
                        ' A chosen name that matches a merged parameter reuses that parameter
                        ' object. Otherwise a new parameter with only the name is made.
                        SelectedParameter = Parameters.FirstOrDefault(Function(x) x.Name = NewParameter)
                        If SelectedParameter Is Nothing Then
                            SelectedParameter = New ParameterKeyPair With {.Name = NewParameter}
                        End If
                    Else
                        NewParameter = InputBox("Name of Parameter")
                        ' An empty name cancels, except for Role parents, where the name goes
                        ' unused because an authorization is added instead.
                        If NewParameter = "" AndAlso NewParent.ObjectType <> "Role" Then Return Nothing
                        SelectedParameter = New ParameterKeyPair With {.Name = NewParameter}
                    End If

                    ' The parent object is loaded and stamped as modified before the branch below
                    ' adds to its list. An unhandled parent type returns Nothing but leaves this
                    ' stamp in place.
                    Dim ParentObject As _SSObject = Await NewParent.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                    ParentObject.LastModifiedAt = Now.ToUniversalTime
                    ParentObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username

                    Select Case NewParent.ObjectType
                        Case "Connection"
                            Dim MyVal As CustomerConnection = ParentObject
                            ' Only the connection's list is created when missing. The other
                            ' branches add to their existing lists.
                            If MyVal.Parameters Is Nothing Then MyVal.Parameters = New List(Of ParameterKeyPair)
                            MyVal.Parameters.Add(SelectedParameter)
                        Case "CPT"
                            Dim MyVal As CustomerProcessType = ParentObject
                            If MyCollection.CollectionType = EnumCollectType.SDObjectInputParameters Then
                                MyVal.InputParamaters.Add(SelectedParameter)
                            Else
                                MyVal.OutputParameters.Add(SelectedParameter)
                            End If
                        Case "Org"
                            Dim MyVal As SmartDataCustomer = ParentObject
                            MyVal.InputParamaters.Add(SelectedParameter)
                        Case "ScheduledProcess"
                            Dim MyVal As ScheduledProcess = ParentObject
                            MyVal.InputParamaters.Add(SelectedParameter)
                        Case "Role"
                            Dim MyVal As CustomerRole = ParentObject
                            ' Role parents get a blank SDAuthorization instead of a parameter. It
                            ' is already linked to the parent key and is returned directly.
                            Dim NewAuthorization As New SDAuthorization With {.ParentSSObjectKey = NewParent}
                            MyVal.Authorizations.Add(NewAuthorization)
                            Return NewAuthorization
                        Case Else
                            Return Nothing
                    End Select
                    ' Links the parameter to its parent so that RemoveChildFromParentAsync can
                    ' later find the owner.
                    SelectedParameter.ParentSSObjectKey = NewParent
                    Return SelectedParameter
                Case EnumCollectType.SDObjectReferences
                    Dim NewParent = MyCollection.ParentSSObjectKey
                    If SSAPI.CheckAuthorizationLocal(NewParent, "Save") Then
                    Else
                        MessageBox.Show("Not authorized to add new object here")
                        Return Nothing
                    End If

                    ' Lets the user pick an Active object of NewObjectType from the parent's
                    ' partition, listed by name. Nothing means the user cancelled.
                    Dim NewChild As SSObjectKey = Await SDViewCommon.GetSSObjectFromUserAsync($"Choose {MyCollection.NewObjectType}", EnumCollectType.SDObjectsByPartition, New List(Of String) From {NewParent.Partition}, New List(Of String) From {"Active"}, New List(Of String) From {MyCollection.NewObjectType}, EnumOrderBy.ByName, Nothing)
                    If NewChild Is Nothing Then Return Nothing
                    NewChild.ParentSSObjectKey = NewParent
                    ' The parent's object is stamped as modified, then the chosen key is appended
                    ' to its Teams or Roles list. A User accepts Team or Role children, and a Team
                    ' accepts only Role.
                    Dim ParentsParentObject As _SSObject = Await NewParent.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                    ParentsParentObject.LastModifiedAt = Now.ToUniversalTime
                    ParentsParentObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username
                    Select Case NewParent.ObjectType
                        Case "User"
                            Dim MyVal As SDUser = ParentsParentObject
                            Select Case NewChild.ObjectType
                                Case "Team"
                                    If MyVal.Teams Is Nothing Then MyVal.Teams = New List(Of SSObjectKey)
                                    MyVal.Teams.Add(NewChild)
                                Case "Role"
                                    If MyVal.Roles Is Nothing Then MyVal.Roles = New List(Of SSObjectKey)
                                    MyVal.Roles.Add(NewChild)
                                Case Else
                                    Return Nothing
                            End Select
                            Return NewChild
                        Case "Team"
                            Dim MyVal As SDTeam = ParentsParentObject
                            Select Case NewChild.ObjectType
                                Case "Role"
                                    If MyVal.Roles Is Nothing Then MyVal.Roles = New List(Of SSObjectKey)
                                    MyVal.Roles.Add(NewChild)
                                Case Else
                                    Return Nothing
                            End Select
                            Return NewChild
                        Case Else
                            Return Nothing
                    End Select
                Case EnumCollectType.SDScript
                    Dim NewParent = MyCollection.ParentSSObjectKey
                    If SSAPI.CheckAuthorizationLocal(NewParent, "Save") Then
                    Else
                        MessageBox.Show("Not authorized to add new object here")
                        Return Nothing
                    End If
                    ' Only ScheduledProcess and CPT parents pass this check.
                    If (NewParent.ObjectType <> "ScheduledProcess") AndAlso (NewParent.ObjectType <> "CPT") Then MessageBox.Show("You may not add a script here") : Return Nothing
                Case Else
            End Select
            ' Every collection type without its own Return ends here with Nothing.
            Return Nothing
        Catch ex As Exception
            ' Any exception is logged silently at abort level with its full text, and the method
            ' then returns Nothing.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable To retrieve SmartData Objects from the cloud: {ex.ToString}", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Removes the child behind ChildNode after a Yes/No confirmation, returning True when it was
    ''' deleted or unlinked. Object nodes are deleted through their key. References, parameters and
    ''' authorizations are taken out of the parent object's list in memory, and the parent is
    ''' stamped as modified. It returns False on No, on a parent node without a ViewCollection Tag,
    ''' when maintenance forbids removal, on an unhandled type, on a failed delete or on an
    ''' exception.
    ''' </summary>
    Public Overridable Async Function RemoveChildFromParentAsync(ChildNode As TreeNode) As Task(Of Boolean) Implements ISDView.RemoveChildFromParentAsync
        ' Button2 makes No the default button, so pressing Enter does not delete.
        Dim Response As DialogResult = MessageBox.Show($"Are you sure you want to delete/remove {ChildNode.Text}", "Confirm Deletion", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
        Dim Confirmed As Boolean
        Select Case Response
            Case DialogResult.Yes : Confirmed = True
            Case Else : Return False
        End Select
        Try
            ' The collection node is the child's direct parent, and its ViewCollection Tag decides
            ' whether and how removal works.
            If ChildNode?.Parent IsNot Nothing AndAlso TryCast(ChildNode.Parent.Tag, ViewCollection) IsNot Nothing Then
                Dim MyCollection As ViewCollection = ChildNode.Parent.Tag
                Select Case MyCollection.ChildrenMaintenance
                    Case EnumChildrenMaintenance.NoMaintenance, EnumChildrenMaintenance.CanAdd : Return False
                    Case EnumChildrenMaintenance.CanRemove, EnumChildrenMaintenance.CanAddAndRemove
                    Case Else : Return False
                End Select
                Select Case MyCollection.CollectionType
                    Case EnumCollectType.SDObjectsByStatus, EnumCollectType.SDObjectsByPartition
                        ' Only remove allowed here! 
                        Dim ChildSSObjectKey As SSObjectKey = ChildNode.Tag
                        If Confirmed = True Then
                            ' Deletes through the key. Any status other than OK is shown to the
                            ' user, and the method then falls through to return False.
                            Dim DeleteStatus As SSAPI.EnumAPIStatus = Await ChildSSObjectKey.Delete(False)
                            If DeleteStatus = SSAPI.EnumAPIStatus.OK Then Return True
                            MessageBox.Show($"Unable to Delete. ({DeleteStatus.ToString})")
                        Else
                            Dim DeletedSSObject As _SSObject = Await ChildSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                            DeletedSSObject.Status = "Deleted"
                            DeletedSSObject.LastModifiedAt = Now.ToUniversalTime
                            DeletedSSObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username
                            Dim SaveStatus As SSAPI.EnumAPIStatus = Await ChildSSObjectKey.Save(False)
                            If SaveStatus = SSAPI.EnumAPIStatus.OK Then Return True
                        End If
                    Case EnumCollectType.SDScript, EnumCollectType.SDObjectReferences
                        Dim MySSObjectKey As SSObjectKey = TryCast(ChildNode.Tag, SSObjectKey)
                        ' References sit two levels down: the grandparent node's Tag is the key of
                        ' the User or Team that owns the list.
                        Dim ParentSSObjectKey As SSObjectKey = TryCast(ChildNode.Parent.Parent.Tag, SSObjectKey)
                        Select Case ParentSSObjectKey.ObjectType
                            Case "User"
                                Dim MyUser As SDUser = Await ParentSSObjectKey.ToSSObjectAsync(Of SDUser)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                Select Case MySSObjectKey.ObjectType
                                    Case "Team"
                                        MyUser.Teams.Remove(MySSObjectKey)
                                    Case "Role"
                                        MyUser.Roles.Remove(MySSObjectKey)
                                End Select
                            Case "Team"
                                Dim MyTeam As SDTeam = Await ParentSSObjectKey.ToSSObjectAsync(Of SDTeam)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                MyTeam.Roles.Remove(MySSObjectKey)
                            Case Else : Return False
                        End Select
                        ' After the removal, the owner is read with LocalOnly retrieval and
                        ' stamped as modified.
                        Dim ParentsParentObject As _SSObject = Await ParentSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
                        ParentsParentObject.LastModifiedAt = Now.ToUniversalTime
                        ParentsParentObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username
                        Return True
                    Case EnumCollectType.SDObjectInputParameters
                        Dim Param As ParameterKeyPair = TryCast(ChildNode.Tag, ParameterKeyPair)
                        ' The owner comes from the ParentSSObjectKey set when GetSubObjects or
                        ' AddNewChildToParentAsync produced this parameter. A Nothing key makes
                        ' the Select Case fall to Case Else and return False.
                        Dim ParentSSObjectKey = Param.ParentSSObjectKey
                        Select Case ParentSSObjectKey?.ObjectType
                            Case "ScheduledProcess"
                                Dim Process As ScheduledProcess = Await ParentSSObjectKey.ToSSObjectAsync(Of ScheduledProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                Process.InputParamaters.Remove(Param)
                            Case "CPT"
                                Dim CPT As CustomerProcessType = Await ParentSSObjectKey.ToSSObjectAsync(Of CustomerProcessType)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                CPT.InputParamaters.Remove(Param)
                            Case "Connection"
                                Dim Connection As CustomerConnection = Await ParentSSObjectKey.ToSSObjectAsync(Of CustomerConnection)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                Connection.Parameters.Remove(Param)
                            Case "Org"
                                Dim SDC As SmartDataCustomer = Await ParentSSObjectKey.ToSSObjectAsync(Of SmartDataCustomer)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                SDC.InputParamaters.Remove(Param)
                            Case Else
                                Return False
                        End Select
                        Dim ParentObject As _SSObject = Await ParentSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        ParentObject.LastModifiedAt = Now.ToUniversalTime
                        ParentObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username

                        Return True
                    Case EnumCollectType.SDObjectOutputParameters
                        Dim Param As ParameterKeyPair = TryCast(ChildNode.Tag, ParameterKeyPair)
                        ' Only CPT parents hold removable output parameters here.
                        Dim ParentSSObjectKey = Param.ParentSSObjectKey
                        Select Case ParentSSObjectKey?.ObjectType
                            Case "CPT"
                                Dim CPT As CustomerProcessType = Await ParentSSObjectKey.ToSSObjectAsync(Of CustomerProcessType)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                CPT.OutputParameters.Remove(Param)
                            Case Else
                                Return False
                        End Select
                        Dim ParentObject As _SSObject = Await ParentSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                        ParentObject.LastModifiedAt = Now.ToUniversalTime
                        ParentObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username

                        Return True
                    Case EnumCollectType.SDAuthorizations
                        ' Authorizations are removed only from Role parents. The Role is then
                        ' stamped as modified through a LocalOnly read.
                        Dim Authorization As SDAuthorization = TryCast(ChildNode.Tag, SDAuthorization)
                        Dim ParentSSObjectKey = Authorization.ParentSSObjectKey
                        Select Case ParentSSObjectKey?.ObjectType
                            Case "Role"
                                Dim MyRole As CustomerRole = Await ParentSSObjectKey.ToSSObjectAsync(Of CustomerRole)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
                                MyRole.Authorizations.Remove(Authorization)
                            Case Else
                                Return False
                        End Select
                        Dim ParentObject As _SSObject = Await ParentSSObjectKey.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
                        ParentObject.LastModifiedAt = Now.ToUniversalTime
                        ParentObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username

                        Return True

                End Select
            End If
        Catch ex As Exception
            ' Logged like the add path, silently at abort level with the full exception text. The
            ' method then returns False.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, $"Unable to retrieve SmartData Objects from the cloud: {ex.ToString}", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return False

    End Function

End Class
