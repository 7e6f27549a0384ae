' Supplies the children shown at each depth of a customer tree view: the top "Customer"
' collection, the customers under it, each customer's collections, the objects in those
' collections, each object's own collections, and their contents. Each call works from the depth
' of the expanded node. Parent nodes are told apart by their tag: an SSObjectKey for an object, a
' ViewCollection for a grouping. Which groupings appear, and whether they can be maintained,
' depends on Admin and on SDViewCommon.CurrentCustomer.
Imports System.Drawing.Printing
Imports Amazon.CognitoIdentityProvider.Model
Imports Microsoft.Kiota.Abstractions.Serialization
Imports Microsoft.SqlServer.Management.SqlParser.Parser
Imports renbelia.SSDataObject
Imports renbelia.SSOrg

Public Class SDView_Customer
    Inherits View_Base

    ''' <summary>
    ''' Returns an empty list when the depth or tag gives nothing to show. Depths past 5 match no
    ''' case and also come back empty.
    ''' </summary>
    Public Overrides Async Function GetParentChildrenAsync(Node As TreeNode) As Task(Of List(Of ISDGenericObject))
        Dim ChildrenCollection As List(Of ISDGenericObject) = New List(Of ISDGenericObject)
        ' Nothing asks for the top of the tree. A root node's TreeNode.Level is 0, so its children
        ' are built at depth 1. A node at Level 3 gets depth 4.
        Dim Level As Integer
        If Node Is Nothing Then
            Level = 0
        Else
            Level = Node.Level + 1
        End If

        Select Case (Level)

            Case 0
                ' The root holds a single "Customer" grouping of objects of type "Org", collected
                ' by status. Admin decides whether items can be added and removed.
                ChildrenCollection.AddRange(GetCollection(Nothing, "Customer", EnumCollectType.SDObjectsByStatus, Nothing, "Org", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance))) '"Customer" is generic for Derived classes
            Case 1
                ' When the "all customers" choice is current, both Active and InActive Org keys
                ' are listed. Otherwise only the current customer is shown.
                If SDViewCommon.CurrentCustomer.Equals(SDViewCommon.CustomerAll) Then
                    ChildrenCollection.AddRange(Await GetSSObjectKeysAsync(New List(Of String) From {"Active", "InActive"}, False, Nothing, New List(Of String) From {"Org"}))
                Else
                    ' A current customer with no KeyStatus gets no children.
                    If SDViewCommon.CurrentCustomer.KeyStatus Is Nothing Then 'Inactive customer
                        Return ChildrenCollection
                    Else
                        ChildrenCollection.Add(SDViewCommon.CurrentCustomer)
                    End If

                End If

            Case 2

                ' Depth 2 expects the customer node to carry an SSObjectKey tag. DirectCast throws
                ' if it holds anything else.
                Dim CustomerObject As SSObjectKey = DirectCast(Node.Tag, SSObjectKey)
                ChildrenCollection.AddRange(GetCollection(CustomerObject, "Connections", EnumCollectType.SDObjectsByPartition, Nothing, "Connection", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                ChildrenCollection.AddRange(GetCollection(CustomerObject, "Customer Default Parameters", EnumCollectType.SDObjectInputParameters))
                ChildrenCollection.AddRange(GetCollection(CustomerObject, "Scheduled Process Types", EnumCollectType.SDObjectsByPartition, Nothing, "ScheduledProcess", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                ChildrenCollection.AddRange(GetCollection(CustomerObject, "Customer Process Types", EnumCollectType.SDObjectsByPartition, Nothing, "CPT", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                ' Roles, Teams and Users groupings are added only for administrators. Connections,
                ' default parameters and both process-type groupings appear for everyone.
                If Admin Then ChildrenCollection.AddRange(GetCollection(CustomerObject, "Roles", EnumCollectType.SDObjectsByPartition, Nothing, "Role", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                If Admin Then ChildrenCollection.AddRange(GetCollection(CustomerObject, "Teams", EnumCollectType.SDObjectsByPartition, Nothing, "Team", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                If Admin Then ChildrenCollection.AddRange(GetCollection(CustomerObject, "Users", EnumCollectType.SDObjectsByPartition, Nothing, "User", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))

            Case 3
                'Get template's children going down the hierarchy
                Dim vc As ViewCollection = DirectCast(Node.Tag, ViewCollection)
                ' A grouping that names an object type is filled from storage. It lists active
                ' keys of that type, limited to the partition of the customer that owns the
                ' grouping.
                If vc.NewObjectType IsNot Nothing Then
                    ChildrenCollection.AddRange(Await GetSSObjectKeysAsync(New List(Of String) From {"Active"}, False, New List(Of String) From {vc.ParentSSObjectKey.Partition}, New List(Of String) From {vc.NewObjectType}))
                Else
                    ' Groupings with no object type, such as parameter lists, build their entries
                    ' from the grouping itself.
                    ChildrenCollection.AddRange(Await GetSubObjects(vc))
                End If

            Case 4

                ' Depth 3 can produce entries that are not SSObjectKey. Those have no further
                ' children.
                If TypeOf Node.Tag IsNot SSObjectKey Then Return ChildrenCollection
                Dim SSO As SSObjectKey = DirectCast(Node.Tag, SSObjectKey)
                ' Object types not listed here fall through and get no children.
                Select Case SSO.ObjectType

                    Case "Connection"
                        ChildrenCollection.AddRange(GetCollection(SSO, "Parameters", EnumCollectType.SDObjectInputParameters))
                    Case "Role"
                        ChildrenCollection.AddRange(GetCollection(SSO, "Authorizations", EnumCollectType.SDAuthorizations, Nothing, Nothing, If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                    Case "ScheduledProcess"
                        ChildrenCollection.AddRange(GetCollection(SSO, "Input Parameters", EnumCollectType.SDObjectInputParameters))
                        ' Script groupings pass "PTM" as the type and never allow maintenance,
                        ' whatever Admin is.
                        ChildrenCollection.AddRange(GetCollection(SSO, "Script", EnumCollectType.SDScript, Nothing, "PTM", EnumChildrenMaintenance.NoMaintenance))
                    Case "CPT"
                        ChildrenCollection.AddRange(GetCollection(SSO, "Input Parameters", EnumCollectType.SDObjectInputParameters))
                        ChildrenCollection.AddRange(GetCollection(SSO, "Output Parameters", EnumCollectType.SDObjectOutputParameters))
                        ChildrenCollection.AddRange(GetCollection(SSO, "Script", EnumCollectType.SDScript, Nothing, "PTM", EnumChildrenMaintenance.NoMaintenance))
                    Case "Team"
                        ' Teams and users list references to other objects rather than objects
                        ' stored under their own partition.
                        ChildrenCollection.AddRange(GetCollection(SSO, "Roles", EnumCollectType.SDObjectReferences, Nothing, "Role", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                    Case "User"
                        ChildrenCollection.AddRange(GetCollection(SSO, "Teams", EnumCollectType.SDObjectReferences, Nothing, "Team", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                        ChildrenCollection.AddRange(GetCollection(SSO, "Direct Assigned Roles", EnumCollectType.SDObjectReferences, Nothing, "Role", If(Admin, EnumChildrenMaintenance.CanAddAndRemove, EnumChildrenMaintenance.NoMaintenance)))
                End Select
            Case 5
                ' Depth 5 only expands groupings created at depth 4. Any other tag returns empty.
                If TypeOf Node.Tag IsNot ViewCollection Then Return ChildrenCollection
                Dim VC As ViewCollection = DirectCast(Node.Tag, ViewCollection)
                ChildrenCollection.AddRange(Await GetSubObjects(VC))

        End Select

        Return ChildrenCollection
    End Function
End Class
