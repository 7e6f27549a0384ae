''' <summary>
''' Grouping node with no key of its own; it takes its state from the parent key.
''' </summary>
Public Class ViewCollection
    Inherits SDGenericObjectBase
    ''' <summary>
    ''' Name of the collection. A Node in the Treeview
    ''' might have multiple collections under which all 
    ''' children will be added
    ''' </summary>
    Public Property Name As String
    Public Property CollectionType As EnumCollectType
    Public Property Partition As String
    Public Property NewObjectType As String
    Public Property ChildrenMaintenance As EnumChildrenMaintenance = EnumChildrenMaintenance.NoMaintenance
    Public Property MyLoadedSSObjects As List(Of ISDGenericObject)
    ''' <summary>
    ''' Instead of SSObjectKey
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.ComponentModel.Browsable(False)>
    <System.Xml.Serialization.XmlIgnore>
    Public Overrides ReadOnly Property Dirty As SSObjectKey.SSObjectDirtyStatus
        Get
            ' Without a parent key it reports IdentityAttributes.
            Return If(ParentSSObjectKey IsNot Nothing, ParentSSObjectKey.Dirty, SSObjectKey.SSObjectDirtyStatus.KeyOnly)
        End Get
    End Property
    ''' <summary>
    ''' A Nothing Name yields an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Name}"
    End Function
End Class
