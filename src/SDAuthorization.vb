''' <summary>
''' Holds one authorization rule as free-form string filters for partition, object type, object
''' UIDs, actions, status and ownership, plus a scope choice between a whole partition and
''' individual objects. The filters are exposed to a property grid by category, included in JSON
''' serialization, and mostly edited through one shared dropdown editor. Shared lists hold the
''' dropdown choices. Change tracking isn't kept here: Dirty reads through to the parent key.
''' ToString gives a one-line summary once the parent key and filters are set.
''' </summary>
Public Class SDAuthorization
    Inherits SDGenericObjectBase

    <ComponentModel.DisplayName("Description (Optional)")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Category("Description")>
    Public Property Name As String

    ''' <summary>
    ''' Selects whether the filters apply at partition level or to individual objects.
    ''' </summary>
    Public Enum EnumAuthType
        Partition
        Objects
    End Enum


    <ComponentModel.DisplayName("Authorization Type")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Category("Authorization Level")>
    Public Property AuthorizationType As EnumAuthType


    ''' <summary>
    ''' Stored as entered; nothing in this class parses or validates the pattern.
    ''' </summary>
    <ComponentModel.DisplayName("Allowed Partitions")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Description("Partition Object. (ORG#1212-1212-1212) or (PTM*)")>
    <ComponentModel.Category("Identification")>
    <ComponentModel.Editor(GetType(DropdownAllowedAuthorizations), GetType(Drawing.Design.UITypeEditor))>
    Public Property AllowedPartitions As String

    <ComponentModel.DisplayName("Allowed Object Type")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Description("Partition Object Type Or SmartData Object Type. 
Do Not use commas here, but you may use a single asterisk")>
    <ComponentModel.Category("Identification")>
    <ComponentModel.Editor(GetType(DropdownAllowedAuthorizations), GetType(Drawing.Design.UITypeEditor))>
    Public Property AllowedObjectType As String


    <ComponentModel.DisplayName("Object UIDs")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Description("Partition UIDs Or SmartData Object UIDs. 
You may use multiple UIDS separated by commas, Or use a single asterisk")>
    <ComponentModel.Category("Identification")>
    Public Property AllowedObjectUID As String


    <ComponentModel.DisplayName("Actions")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Description("If this Is a partition authorization, it will be limiting all actions for all object types for that partition.
You may use multiple Actions separated by commas, Or use a single asterisk")>
    <ComponentModel.Category("Restriction of Access")>
    <ComponentModel.Editor(GetType(DropdownAllowedAuthorizations), GetType(Drawing.Design.UITypeEditor))>
    Public Property AllowedActions As String


    <ComponentModel.DisplayName("Object Status")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Description("If this Is a partition authorization, it will be limiting all actions for all object types for that partition.
You may use multiple Statuses separated by commas use a single asterisk")>
    <ComponentModel.Category("Restriction of Access")>
    <ComponentModel.Editor(GetType(DropdownAllowedAuthorizations), GetType(Drawing.Design.UITypeEditor))>
    Public Property AllowedStatus As String

    <ComponentModel.DisplayName("Object OwnerShip")> <Text.Json.Serialization.JsonInclude>
    <ComponentModel.Description("Do Not use commas here, but you may use an asterisk")>
    <ComponentModel.Category("Restriction of Access")>
    <ComponentModel.Editor(GetType(DropdownAllowedAuthorizations), GetType(Drawing.Design.UITypeEditor))>
    Public Property AllowedOwnerShip As String

    ''' <summary>
    ''' Hidden from the grid and from both JSON and XML serialization because the value is read from
    ''' the parent on every access, so there is nothing of its own to store.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    <Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Overrides ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus
        Get
            ' Without a parent key the rule reports NoChange, so a detached authorization never
            ' counts as modified.
            Return If(ParentSSObjectKey IsNot Nothing,
                      ParentSSObjectKey.Dirty,
                      SSObjectKey.SSObjectDirtyStatus.NoChange)
        End Get
    End Property

    ''' <summary>
    ''' Apart from "*" and "Delete", each entry is a comma-separated set that extends the one before
    ''' it, e.g. "Save, List, Get" adds Save to "List, Get". These lists are public Shared fields,
    ''' so a change to one is seen by every instance in the process.
    ''' </summary>
    Public Shared DropdownAllowedActions As List(Of String) = New List(Of String) From {"*", "Get", "List, Get", "Save, List, Get", "GetDocument, SaveDocument, Save, List, Get", "Execute, Cancel, GetDocument, SaveDocument, Save, List, Get", "Delete"}
    Public Shared DropdownAllowedOwnerships As List(Of String) = New List(Of String) From {"*", "Owned"}
    ''' <summary>
    ''' A subset of the general object types below, limited to the types that can serve as
    ''' partitions.
    ''' </summary>
    Public Shared DropDownAllowedPartitionObjectTypes As List(Of String) = New List(Of String) From {"*", "PTM", "Org"}
    Public Shared DropDownAllowedObjectTypes As List(Of String) = New List(Of String) From {"*", "PTM", "PTV", "CPT", "ScheduledProcess", "Process", "Org", "Connection", "Role", "Team", "User"}
    Public Shared DropdownAllowedSystemTypes As List(Of String) = New List(Of String) From {"*", "Development", "Test", "Production"}

    Overrides Function ToString() As String
        ' Or evaluates every operand, which is harmless here because each one is only a Nothing
        ' check. Name and AuthorizationType don't take part in the check or in the summary.
        If ParentSSObjectKey Is Nothing Or AllowedObjectType Is Nothing Or AllowedActions Is Nothing Or AllowedStatus Is Nothing Or AllowedOwnerShip Is Nothing Or AllowedObjectUID Is Nothing Then
            Return "Incomplete Authorization Object"
        Else
            ' With partitions "PTM*", type "*", UID "*", actions "List, Get", status "*" and
            ' ownership "Owned", the result is "Partition [PTM*] : Object Types [*] : UID [*] :
            ' Action [List, Get] : Status [*] : Ownership [Owned] ", including the trailing space.
            Return $"Partition [{AllowedPartitions}] : Object Types [{AllowedObjectType}] : UID [{AllowedObjectUID}] : Action [{AllowedActions}] : Status [{AllowedStatus}] : Ownership [{AllowedOwnerShip}] "
        End If
    End Function

End Class
