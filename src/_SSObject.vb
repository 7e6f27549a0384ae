' Abstract base for cloud-stored objects. The constructor stamps the owner from the current
' signed-in user, the UTC modification time, two default tags and an empty description. The
' cloud-key-based audit properties (ObjectKey, CloudReplicationStatus, APIStatus) return
' placeholder or error values when MyObjectKey is unset. TechnicalType looks up ObjectType in
' CScriptWorker.TypeRepository, and Clone relies on that lookup, so a subclass needs an ObjectType
' registered there. Subclasses supply FollowUpDeserialization.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Text.Json.Serialization

Public MustInherit Class _SSObject
    Implements ISSObject

    ''' <summary>
    ''' Each concrete subclass must implement this. Callers can reach it through ISSObject.
    ''' </summary>
    Public MustOverride Sub FollowUpDeserialization() Implements ISSObject.FollowUpDeserialization


    Protected Sub New()

        ' Construction reads Username from SSAPI.CurrentCognitoUser, so a current user must exist
        ' before any subclass is created.
        Owner = SSAPI.CurrentCognitoUser.Username
        ' Stored in UTC. LastModifiedAtLocal converts back for display.
        LastModifiedAt = Now.ToUniversalTime
        ' A new list is built per instance, so objects never share one Tags list.
        Tags = New List(Of ParameterKeyPair) From {New ParameterKeyPair With {.Name = "Type", .Value = "Integration"}, New ParameterKeyPair With {.Name = "Area", .Value = "Talent"}}
        Description = ""
    End Sub
    Public Enum EnumGenericStatus
        Active
        InActive
    End Enum

    Public Enum EnumTagType
        FunctionalArea
        SystemType
        Industry
    End Enum

    <JsonIgnore>
    <Browsable(False)>
    Public Overridable ReadOnly Property ObjectType As String

    <JsonInclude>
    <Category("General")>
    Public Overridable Property Name() As String

    <JsonInclude>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Overridable Property Status As String

    <JsonIgnore>
    <Browsable(True)>
    <Category("General")>
    <DisplayName("Cloud Key")>
    Public ReadOnly Property ObjectKey As String Implements ISSObject.ObjectKey
        Get
            ' Without a key the grid shows the literal "<missing>" rather than failing.
            If MyObjectKey Is Nothing Then Return "<missing>" Else Return MyObjectKey.ToKeyString

        End Get
    End Property

    <Category("Audit")>
    <Browsable(True)>
    <JsonInclude>
    <DisplayName("Owned by")>
    Public Property Owner As String Implements ISSObject.Owner
    <Category("Audit")>
    <[ReadOnly](True)>
    <JsonInclude>
    <DisplayName("Last modified by")>
    Public Property LastModifiedBy As String Implements ISSObject.LastModifiedBy

    <Category("Audit")>
    <[ReadOnly](True)>
    <JsonInclude>
    <DisplayName("Last modified at (UTC)")>
    Public Property LastModifiedAt As Date Implements ISSObject.LastModifiedAt
    <Category("Audit")>
    <[ReadOnly](True)>
    <JsonIgnore>
    <DisplayName("Last modified at (Local)")>
    Public ReadOnly Property LastModifiedAtLocal As Date Implements ISSObject.LastModifiedAtLocal
        Get
            ' Derived on each read. For example, 12:00 stored at a UTC+2 machine reads as 14:00.
            Return LastModifiedAt.ToLocalTime
        End Get

    End Property

    <DisplayName("Cloud Replication State")>
    <JsonIgnore>
    <Category("Audit")>
    Public ReadOnly Property CloudReplicationStatus As SSObjectKey.SSObjectDirtyStatus Implements ISSObject.CloudReplicationStatus
        Get
            ' No key means replication state is unknown, reported as ErrorStatus.
            If MyObjectKey Is Nothing Then Return SSObjectKey.SSObjectDirtyStatus.ErrorStatus Else Return MyObjectKey.Dirty

        End Get
    End Property

    <DisplayName("Cloud API Status")>
    <JsonIgnore>
    <Category("Audit")>
    Public ReadOnly Property APIStatus As SSAPI.EnumAPIStatus Implements ISSObject.APIStatus
        Get
            ' Likewise, a missing key reports Error_Other instead of a last API status.
            If MyObjectKey Is Nothing Then Return SSAPI.EnumAPIStatus.Error_Other Else Return MyObjectKey.LastAPIStatus

        End Get
    End Property

    <JsonIgnore>
    <DisplayName("Last retrieved modified date and time (UTC)")>
    <[ReadOnly](True)>
    <Category("Audit")>
    Public Property LastRetrievedModifiedAt As Date? Implements ISSObject.LastRetrievedModifiedAt


    Private _MyTags As List(Of ParameterKeyPair)

    <Category("General")>
    <JsonInclude>
    <DisplayName("Tags")>
    Public Property Tags() As List(Of ParameterKeyPair) Implements ISSObject.Tags
        Get
            Return _MyTags
        End Get
        Set(value As List(Of ParameterKeyPair))
            _MyTags = value
        End Set
    End Property

    <Category("General")>
    <JsonInclude>
    Public Property Description As String Implements ISSObject.Description

    <JsonIgnore>
    <Browsable(True)>
    <Xml.Serialization.XmlIgnore>
    Public ReadOnly Property TechnicalType As Type
        Get
            Dim r As Type = Nothing
            ' An ObjectType not in the repository yields Nothing rather than an exception.
            If CScriptWorker.TypeRepository.TryGetValue(ObjectType, r) = False Then
                Return Nothing
            End If
            Return r

        End Get
    End Property

    <JsonInclude>
    <[ReadOnly](True)>
    <Xml.Serialization.XmlIgnore>
    Public Overridable Property ReferencedObjects As SSObjectKey

    Public Function Clone() As _SSObject
        ' Copies by serializing Me with DXJSON and deserializing into the registered type, so only
        ' what that serializer writes reaches the copy.
        Return DXJSON.MDeserialize(DXJSON.MSerialize(Me), TechnicalType)
    End Function

    Private _myobjectkey As SSObjectKey
    <JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Property MyObjectKey As SSObjectKey
        Get
            If _myobjectkey IsNot Nothing Then
                ' Once the key is marked discarded, every read throws, so a stale object cannot
                ' keep using it.
                If _myobjectkey.DiscardedObject = True Then Throw New Exception("Internal Error - Discarded Object ObjectKey")
            End If
            Return _myobjectkey
        End Get
        Set(value As SSObjectKey)
            ' DiscardedObject is read from the incoming value, so Nothing cannot be assigned here,
            ' and a discarded key is rejected.
            If value.DiscardedObject = True Then Throw New Exception("Internal Error - Discarded Object ObjectKey")
            _myobjectkey = value
        End Set
    End Property

    <JsonIgnore>
    <Browsable(False)>
    <Xml.Serialization.XmlIgnore>
    Public Property CloudOnly As Boolean

    Public Overridable Async Function GetComparableObjectWithName() As Task(Of Object) Implements ISSObject.GetComparableObjectWithName

        Dim s As _SSObject
        ' The default returns the object itself in a completed task. Overrides may return a
        ' different comparable object.
        s = Await Task.FromResult(Me)

        Return s

    End Function

End Class
