' Contracts for stored objects: input parameter lists, ownership and modification metadata with
' tags and replication and API status, a parent key with dirty state and an asynchronous save, and
' tree views that filter objects and add or remove children asynchronously by TreeNode.
Imports System.Threading.Tasks
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.ComponentModel

Public Interface ISDWithParameters

    Property InputParamaters As List(Of ParameterKeyPair)


End Interface
Public Interface ISSObject
    Property Owner As String
    Property Description As String

    Property LastModifiedBy As String
    Property LastModifiedAt As Date
    ReadOnly Property LastModifiedAtLocal As Date
    Property LastRetrievedModifiedAt As Date?

    ReadOnly Property ObjectKey As String
    ReadOnly Property CloudReplicationStatus As SSObjectKey.SSObjectDirtyStatus
    ReadOnly Property APIStatus As SSAPI.EnumAPIStatus

    Property Tags As List(Of ParameterKeyPair)

    Function GetComparableObjectWithName() As Task(Of Object)

    Sub FollowUpDeserialization()

End Interface
Public Interface ISDGenericObject


    Property ParentSSObjectKey As SSObjectKey

    ''' <summary>
    ''' Dirty is hidden from property grids and excluded from both JSON and XML serialization, so
    ''' neither serializer writes it.
    ''' </summary>
    <Browsable(False)>
    <System.Text.Json.Serialization.JsonIgnore()>
    <XmlIgnore()>
    ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus
    Function Save(Override As Boolean) As Task(Of SSAPI.EnumAPIStatus)

End Interface
Public Interface ISDView

    Property FilterStatus As String
    Property FilterUser As String
    Property FilterLastModifiedAtFrom As Date?
    Property FilterLastModifiedAtTo As Date?

    Function GetParentChildrenAsync(Node As TreeNode) As Task(Of List(Of ISDGenericObject))
    ''' <summary>
    ''' The new child object is optional and defaults to Nothing.
    ''' </summary>
    Function AddNewChildToParentAsync(ParentNode As TreeNode, Optional NewChildObject As Object = Nothing) As Task(Of ISDGenericObject)
    Function RemoveChildFromParentAsync(ChildNode As TreeNode) As Task(Of Boolean)


End Interface
