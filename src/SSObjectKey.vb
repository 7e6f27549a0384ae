Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Xml.Serialization

''' 
''' The SSObjectKey uniquely identifies a SSObject
'''     It is mandantory that each real object must have an 
'''     unique key associated to it
'''
''' In order to recreate an SSObjectKey from a json, use the call
'''     SSObjectKey.GetObjectKey("Org#...#Organization#...")
'''     When used like this, the call
'''     - checks if the key already exists in the actual instance 
'''     - if yes, it will be returned, if not, a new key is created and added to the keyvault
'''    
'''  
''' <summary>
''' 
''' THIS IS AN IMMUTABLE CLASS!
''' SSObjectKey are not created directly. Use the constructor
''' - SSObjectKey.GetObjectKey("Org#...#Organization#...") or
''' - Anyobject.assignObjectKey() to assign an object key
''' </summary>
Partial Public Class SSObjectKey
    Inherits SDGenericObjectBase

    Private Shared TrySyncObjectKey As New Object
    
    ''' <summary>
    ''' Constructor for a new SSObjectKey, setting also automatically a UID
    ''' Do not use this Contructor to create an SSObjectKey, it is only for 
    ''' using it with the async retrievers
    ''' </summary>
    Public Sub New()
        DiscardedObject = False
        ' Each instance starts with a fresh UID. GetObjectKey and the kdv setter overwrite it with
        ' the UID taken from the key string.
        UID = System.Guid.NewGuid().ToString()
        TrySyncObject = New Object
    End Sub
    ''' <summary>
    ''' The kdv Disgeregate method allows that during deserialization
    ''' the ssobjectkey is automatically converted from the String representation
    ''' into an fully functional SSObjectKey Instance on demand
    ''' It is recommended NOT to serialize/deserialize the whole ObjectKey but 
    ''' ONLY the serialized string representation and recreating/retrieving the objectkey
    ''' back on demand
    ''' 20241211 Does not work as expected. Writing back the ssobjectkey via the string
    ''' representation converts the string to the actual value which looks weird.
    ''' This does not work!
    ''' </summary>
    ''' <returns></returns>
    <JsonInclude()>
    Public Overloads Property kdv As String
        Get
            If DiscardedObject Then
            End If
            Return ToKeyString()
        End Get
        Set(value As String)
            ' A key string already in the directory means another instance represents this key.
            ' This instance is marked discarded, and the retrieval methods refuse to use it.
            If SSObjectKeyDirectory.ContainsKey(value) Then
                DiscardedObject = True
            End If
            Dim Vals = value.Split("#"c)
            ' A key string must have exactly four '#'-separated parts: two for the partition, then
            ' the type, then the UID.
            If Not Vals.Length = 4 Then Throw New Exception("Internal Error - Invalid Object Key")
            Partition = Vals(0) & "#" & Vals(1)
            ObjectType = Vals(2)
            UID = Vals(3)
        End Set
    End Property
    '''
    ''' The PARTITION information is filled while or after the key is getting created
    ''' It can't be calculated from the key like the Systematics prototype does
    ''' This property ObjectKey.Partition delivers the partition, either from the real assigned
    ''' object if already created or from a shadowed version if an object was not created 
    <JsonIgnore>
    <XmlIgnore>
    <[ReadOnly](True)>
    Public Property DiscardedObject As Boolean

    <JsonIgnore>
    Public Property Partition As String
    Private Property BufferedObjectType As String

    <JsonIgnore>
    Public Property ObjectType As String
        Get
            ' When no type has been set, reading ObjectType loads the object (possibly from the
            ' cloud) and keeps its type. ToKeyString reads this property, so building a key string
            ' can also trigger that load.
            If BufferedObjectType IsNot Nothing Then
                Return BufferedObjectType
            Else
                Dim obj = MySSObjectNonAsync(EnumRetrievalMode.LocalOrCloud)
                If obj IsNot Nothing Then
                    BufferedObjectType = obj.ObjectType
                End If
                Return BufferedObjectType
            End If
        End Get
        Set(value As String)
            BufferedObjectType = value
        End Set
    End Property
    <Browsable(True)>
    <Xml.Serialization.XmlIgnore>
    <JsonIgnore>
    Public ReadOnly Property TechnicalType() As Type
        Get
            Dim ty As Type = Nothing
            ' The result is Nothing when the object type is not registered in the type repository.
            If Not CScriptWorker.TypeRepository.TryGetValue(ObjectType, ty) Then
                Return Nothing

            Else
                Return ty
            End If

        End Get
    End Property
    <JsonIgnore>
    Public Property UID As String
    Private Property _CloudKeyName As String
    <JsonIgnore>
    Overridable Property KeyName As String
        Get
            ' Name, status, time, references and owner come from the local object whenever one
            ' exists. The setters only store the cloud-supplied values, which show up after the
            ' local object is discarded.
            If _LocalSSObject IsNot Nothing Then
                Return _LocalSSObject.Name
            Else
                Return _CloudKeyName
            End If
        End Get
        Set(value As String)
            _CloudKeyName = value
        End Set
    End Property
    <JsonIgnore>
    Public Property KeyStatus As String
        Get
            If _LocalSSObject IsNot Nothing Then
                Return _LocalSSObject.Status
            Else
                Return _CloudKeyStatus
            End If
        End Get
        Set(value As String)
            _CloudKeyStatus = value
        End Set
    End Property

    <JsonIgnore>
    Public Property KeyLastModifiedAt As Date
        Get
            If _LocalSSObject IsNot Nothing Then
                Return _LocalSSObject.LastModifiedAt
            Else
                Return _CloudLastModifiedAt
            End If
        End Get
        Set(value As Date)
            _CloudLastModifiedAt = value
        End Set
    End Property

    <JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Property KeyReferencedObjects As SSObjectKey
        Get
            If _LocalSSObject IsNot Nothing Then
                Return _LocalSSObject.ReferencedObjects
            Else
                Return _CloudReferencedObjects
            End If
        End Get
        Set(value As SSObjectKey)
            _CloudReferencedObjects = value
        End Set
    End Property

    <JsonIgnore>
    Public Property KeyOwner As String
        Get
            If _LocalSSObject IsNot Nothing Then
                Return _LocalSSObject.Owner
            Else
                Return _CloudOwner
            End If
        End Get
        Set(value As String)
            _CloudOwner = value
        End Set
    End Property

    Private _CloudKeyStatus As String
    <JsonIgnore>
    Private _CloudLastModifiedAt As Date
    Private _CloudReferencedObjects As SSObjectKey
    Private _CloudOwner As String

    '''the bufferedLocalObject contains a bufferd realobject as long as not saved, retrieved or discarded
    <XmlIgnore>
    <JsonIgnore>
    <Browsable(False)>
    Public _LocalSSObject As _SSObject

    <JsonIgnore>
    <Browsable(False)>
    Public Property LastAPIStatus As SSAPI.EnumAPIStatus

    Private last_cloud_check As Date
    Private _MySSObjectType As Type
    Private _MySSObjectIsLoading As Boolean
    Private TrySyncObject As Object

    Public Function MySSObjectNonAsync(RetrievalMode As EnumRetrievalMode) As _SSObject
        If Partition Is Nothing Then Return Nothing

        If DiscardedObject Then
            Dim y As SSObjectKey = Nothing
            Dim z As Boolean = False
            If Not z Then Throw New Exception("Internal Error - Discarded Object ObjectKey was not handled in follow deserialization")
            Return y.MySSObjectNonAsync(RetrievalMode)
        End If


        Select Case RetrievalMode
            Case EnumRetrievalMode.LocalOnly
                If _LocalSSObject Is Nothing Then Throw New Exception("Object not found locally")
                Return _LocalSSObject
            Case EnumRetrievalMode.LocalOrCloud
                If _LocalSSObject IsNot Nothing Then Return _LocalSSObject
            Case EnumRetrievalMode.CheckIfCloudChanged
                ' Empty Case bodies do nothing and leave the Select. ChangedInCloud, KeyOnly and
                ' NoChange therefore go on to the async retrieval, which applies its own
                ' CheckIfCloudChanged rules.
                Select Case Me.Dirty
                    Case SSObjectKey.SSObjectDirtyStatus.ChangedInCloud
                    Case SSObjectKey.SSObjectDirtyStatus.ChangedLocally
                        Return _LocalSSObject
                    Case SSObjectKey.SSObjectDirtyStatus.ChangedLocallyandInCloud
                        Return _LocalSSObject
                    Case SSObjectKey.SSObjectDirtyStatus.ErrorStatus
                        'used to overcome a bug? if TopLevelSSObject.Dirty = SSObjectKey.SSObjectDirtyStatus.ErrorStatus
                        If _LocalSSObject IsNot Nothing Then Return _LocalSSObject
                    Case SSObjectKey.SSObjectDirtyStatus.KeyOnly
                    Case SSObjectKey.SSObjectDirtyStatus.NewObject
                        Return _LocalSSObject
                    Case SSObjectKey.SSObjectDirtyStatus.NoChange
                    Case Else
                        Throw New DXOperationCanceledException("Incorrect retrieval mode")
                End Select

        End Select
        ' The async retrieval runs on the thread pool and this thread blocks for the result. Its
        ' continuations therefore do not need the caller's synchronization context. Modes and
        ' statuses that leave the Select above without returning reach this line and load from the
        ' cloud.
        Return Task.Run(Function() MySSObjectAsync(RetrievalMode)).GetAwaiter.GetResult
    End Function


    Public Sub DiscardMySSObject(Action As EnumCloudReplicationDiscardAction)
        'this will reload the Object with the same UID, PP and Objecttype from the cloud if available at the point in time
        'where a reload is requested
        'What remains is, that the current _SSObject is not related to the _syncobject and does not get an update notification
        'if something is written to the _syncobject.

        Select Case Action
            Case EnumCloudReplicationDiscardAction.DiscardLocal
                ' After this, the next LocalOrCloud retrieval loads the object again from the
                ' cloud.
                _LocalSSObject = Nothing
        End Select

    End Sub
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        Else
            Dim other As SSObjectKey = CType(obj, SSObjectKey)
            ' Keys compare equal when their key strings match, even if they are different
            ' instances.
            Return Me.kdv = other.kdv
        End If
    End Function
    Public Overrides Function ToString() As String
        If _LocalSSObject Is Nothing Then
            Select Case ObjectType
                Case "Process"
                    Return $"{KeyName} ({AIDate(KeyLastModifiedAt)})"
                Case "PTV"
                    ' Loading the partition's process type can reach the cloud. A version that is
                    ' the default of its process type is shown with a leading "* ".
                    Dim ptv = PartitionAsObjectKey.ToSSObjectNonAsync(Of SDProcessTypeM)(EnumRetrievalMode.LocalOrCloud)
                    Dim starred As Boolean = ptv.DefaultProcessTypeVersionSSObjectKey.ToKeyString = ToKeyString()
                    Return $"{If(starred, "* ", "")}{KeyName} ({AIDate(KeyLastModifiedAt)})"
                Case Else
                    Return $"{NZ(KeyName, $"{ToKeyString()}")}"
            End Select
        Else
            Return $"{_LocalSSObject.ToString}"
        End If

    End Function
    Public Function ToKeyString() As String
        If Partition Is Nothing Then
        End If
        Return $"{Partition}#{ObjectType}#{UID}"
    End Function
    <Browsable(True)>
    <[ReadOnly](True)>
    <Xml.Serialization.XmlIgnore>
    <DisplayName("Cloud Script Version ObjectKey")>
    <Category("Cloud")>
    <JsonIgnore>
    Public ReadOnly Property AsAutoSaveObjectKey As SSObjectKey
        Get
            ' The AUTOSAVE key shares partition and type with this key and uses the fixed UID
            ' "AUTOSAVE".
            Dim AUTOSAVEObjectKey = $"{Partition}#{ObjectType}#AUTOSAVE"
            Dim AUTOSAVEObjectKeyNew = SSObjectKey.GetObjectKey(AUTOSAVEObjectKey)
            Return AUTOSAVEObjectKeyNew
        End Get
    End Property
    Public Sub OverrideLocalObject(LocalSSObject As _SSObject)
        _LocalSSObject = LocalSSObject
    End Sub
    ''' <summary>
    ''' Return the partition as String
    ''' </summary>
    ''' <returns></returns>
    Function AsPartition() As String
        ' This is the default partition "ObjectType#UID", which makes an object its own partition.
        Return $"{ObjectType}#{UID}"
    End Function
    ''' <summary>
    ''' Get the partition as an objectkey
    ''' Note: If the partition value is null, it will be returned
    ''' </summary>
    ''' <returns></returns>
    Function PartitionAsObjectKey() As SSObjectKey
        ' The partition is doubled to form a four-part key. Example: Partition "Org#X" gives
        ' "Org#X#Org#X", a key of type "Org" with UID "X".
        Return GetObjectKey($"{Partition}#{Partition}")
    End Function
    Public Function IsCustomerObject() As Boolean
        If Partition.StartsWith("Org") Then Return True
        Return False
    End Function

    Public Shared Function NewObjectKey(ForSSObject As _SSObject, Partition As String) As SSObjectKey
        ' An object gets exactly one key. Dictionary.Add also throws if the key string is already
        ' registered.
        If ForSSObject.MyObjectKey IsNot Nothing Then Throw New Exception("Internal Error - Object Key already assigned to Object Key!")
        Dim NewKey = New SSObjectKey() With {
            .ObjectType = ForSSObject.ObjectType,
            ._LocalSSObject = ForSSObject
        }
        ' The UID used here comes from the constructor, so a new object without a partition gets a
        ' partition unique to it.
        If Partition Is Nothing Then
            'Default partition for objects if nothing other is set
            NewKey.Partition = NewKey.AsPartition()
        Else
            NewKey.Partition = Partition
        End If
        ForSSObject.MyObjectKey = NewKey
        SyncLock TrySyncObjectKey
            SSObjectKeyDirectory.Add(NewKey.ToKeyString, NewKey)
        End SyncLock
        Return NewKey
    End Function
    Public Shared Function GetObjectKey(SSObjectKeyString As String) As SSObjectKey
        Dim RetVal As SSObjectKey = Nothing
        If SSObjectKeyString Is Nothing Then Return Nothing
        ' The lookup and the insert happen under one shared lock, so that two threads asking for
        ' the same string get the same key instance.
        SyncLock TrySyncObjectKey
            If SSObjectKeyDirectory.TryGetValue(SSObjectKeyString, RetVal) Then
                Return RetVal
            Else
                ' The partition is made of the first two parts. Example: "Org#A#Organization#B"
                ' gives Partition "Org#A", ObjectType "Organization" and UID "B". Any other part
                ' count returns Nothing.
                Dim vals = SSObjectKeyString.Split("#"c)
                If Not vals.Length = 4 Then Return Nothing

                If vals(0) Is Nothing Then Debugger.Break()
                RetVal = New SSObjectKey() With {
                    .Partition = vals(0) & "#" & vals(1),
                    .ObjectType = vals(2),
                    .UID = vals(3)
                }
                ' TryAdd fails only if this key string is already registered. The stored instance
                ' is then returned, so each key string maps to one instance.
                If Not SSObjectKeyDirectory.TryAdd(RetVal.ToKeyString, RetVal) Then
                    'in this case, the key was added while this 
                    'Thread was waiting in the lock Trysync
                    Return SSObjectKeyDirectory(SSObjectKeyString)
                Else
                    Return RetVal
                End If
            End If
        End SyncLock
    End Function
    Public Shared Function GetObjectKey(SSObjectKey As SSObjectKey, Optional MySSObject As _SSObject = Nothing, Optional Partition As String = Nothing) As SSObjectKey
        If SSObjectKey IsNot Nothing Then Return GetObjectKey(SSObjectKey.ToKeyString)
        If MySSObject Is Nothing Or Partition Is Nothing Then Return Nothing Else Return SSObjectKey.NewObjectKey(MySSObject, Partition)
    End Function
    ''' <summary>
    ''' Common Directory for all SSObjectKeys in use
    ''' </summary>
    ''' <returns></returns>
    ''' 
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Shared Property SSObjectKeyDirectory As New System.Collections.Generic.Dictionary(Of String, SSObjectKey)
    <Browsable(False)>
    <JsonIgnore>
    <XmlIgnore>
    Public Overrides ReadOnly Property Dirty As SSObjectDirtyStatus
        Get
            Dim CloudLastModifiedAtM As Nullable(Of Boolean)
            Dim LastModifiedAtM As Nullable(Of Boolean)

            ' When no local object exists, the null-conditional yields Nothing, and If treats that
            ' as false. So this line only catches a local object that was never retrieved from the
            ' cloud, and the next line returns KeyOnly for the missing object.
            If True And Not _LocalSSObject?.LastRetrievedModifiedAt.HasValue Then Return SSObjectDirtyStatus.NewObject
            If True And _LocalSSObject Is Nothing Then Return SSObjectDirtyStatus.KeyOnly
            CloudLastModifiedAtM = _CloudLastModifiedAt <> _LocalSSObject.LastRetrievedModifiedAt
            LastModifiedAtM = _LocalSSObject.LastModifiedAt <> _LocalSSObject.LastRetrievedModifiedAt
            If True And Not CloudLastModifiedAtM And Not LastModifiedAtM Then Return SSObjectDirtyStatus.NoChange
            If True And Not CloudLastModifiedAtM And LastModifiedAtM Then Return SSObjectDirtyStatus.ChangedLocally
            If True And CloudLastModifiedAtM And Not LastModifiedAtM Then Return SSObjectDirtyStatus.ChangedInCloud
            If True And CloudLastModifiedAtM And LastModifiedAtM Then Return SSObjectDirtyStatus.ChangedLocallyandInCloud
            Return SSObjectDirtyStatus.ErrorStatus
        End Get

    End Property

    Private Shared SyncObject As New Object
    ''' <summary>
    ''' Asynchronous attempt to load an SSObject
    ''' Usage:
    ''' Dim MyBSCI = SSAPI.GetSSObjectGet()
    ''' </summary>
    ''' <returns></returns>
    <DebuggerStepThrough()>
    Public Async Function MySSObjectAsync(retrievalmode As EnumRetrievalMode) As Task(Of _SSObject)
        If Partition Is Nothing Then Return Nothing

        If DiscardedObject Then
            Dim y As SSObjectKey = Nothing
            Dim z As Boolean = False
            If Not z Then Throw New Exception("Internal Error - Discarded Object ObjectKey was not handled in deserialization followup")
            Return Await y.MySSObjectAsync(retrievalmode)
        End If


        Select Case retrievalmode
            Case EnumRetrievalMode.LocalOnly
                If _LocalSSObject Is Nothing Then Throw New Exception("Object not found locally")
                Return _LocalSSObject
            Case EnumRetrievalMode.LocalOrCloud
                If _LocalSSObject IsNot Nothing Then Return _LocalSSObject
                'If there is no object, just continue with retrievalmode cloudonly
            Case EnumRetrievalMode.CheckIfCloudChanged
                Select Case Me.Dirty
                    ' The empty KeyOnly case leaves the Select, so a key without a local object is
                    ' loaded fully from the cloud below. A NewObject has never been in the cloud,
                    ' so it is returned locally.
                    Case SSObjectKey.SSObjectDirtyStatus.KeyOnly
                    Case SSObjectKey.SSObjectDirtyStatus.NewObject
                        Return _LocalSSObject
                    Case Else
                        'This prevents to go always into the cloud with every Key request and 
                        'as well slow doownn the cloud responses
                        If Not last_cloud_check = Nothing AndAlso last_cloud_check.AddSeconds(30) > Now Then
                            Return _LocalSSObject
                        Else
                            last_cloud_check = Now
                        End If

                        ' The check result is kept only in LastAPIStatus. The local object is
                        ' returned either way.
                        LastAPIStatus = Await SSAPI.CheckSSObjectKeyAsync(Me)
                        Return _LocalSSObject
                End Select
            Case EnumRetrievalMode.OverwriteLocalWithCloud
                'the cloud object will directly overwrite the local object instance
        End Select

        Dim ResponseSSObject = Await SSAPI.GetSSObjectAsync(Me)
        Me.LastAPIStatus = ResponseSSObject.APIStatus
        Dim RetrievedSSObject As _SSObject = ResponseSSObject.SSObject

        ' Statuses of 100 and above, and a missing cloud object, give Nothing. The local object
        ' stays untouched.
        If Me.LastAPIStatus >= 100 Or Me.LastAPIStatus = SSAPI.EnumAPIStatus.Warning_DoesNotExist Then
            Return Nothing
        Else
            last_cloud_check = Now
            RetrievedSSObject.MyObjectKey = Me
            ' The cloud copy replaces the local object in every mode except one: CloudOnly, when a
            ' local object already exists. In that case the cloud copy is returned without being
            ' kept.
            If (retrievalmode <> EnumRetrievalMode.CloudOnly OrElse Me._LocalSSObject Is Nothing) Or retrievalmode = EnumRetrievalMode.OverwriteLocalWithCloud Then
                Me._LocalSSObject = RetrievedSSObject
                Return RetrievedSSObject
            Else
                Return RetrievedSSObject

            End If
        End If


    End Function

    ''' <summary>
    ''' Returns as SSObject from the key
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="RetrievalMode"></param>
    ''' <returns></returns>
    Public Async Function ToSSObjectAsync(Of T)(RetrievalMode As EnumRetrievalMode) As Task(Of T)
        Dim ro = Await MySSObjectAsync(RetrievalMode)
        Dim rt = GetType(T)
        Dim temp As New Object
        ' A request for SSObject itself, or a key whose object was not found, returns the loaded
        ' object unchanged (Nothing when nothing was found).
        If rt Is GetType(_SSObject) OrElse ro Is Nothing Then
            Return DirectCast(CObj(ro), T)
        End If

        Dim ReturnValue As New Object
        ReturnValue = [System].Activator.CreateInstance(rt) 'renewed activator
        Dim RVObj = DirectCast(ReturnValue, T)
        ' An object that already is a T (the type itself or a subclass) is returned as it is, so
        ' callers work on the key's loaded object; any other object is copied into a new T
        ' through LoadFromLowerObject.
        If Not rt.IsAssignableFrom(ro.GetType) Then
            ReturnValue = [System].Activator.CreateInstance(rt) 'renewed activator
            RVObj = DirectCast(ReturnValue, T)
            Call CObj(RVObj).LoadFromLowerObject(DirectCast(CObj(ro), T))
        Else
            RVObj = DirectCast(CObj(ro), T)
        End If
        Return RVObj


    End Function
    ''' <summary>
    ''' Returns as SSObject from the key, retrieved by MySSObjectNonAsync (waits for a cloud retrieval)
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="RetrievalMode"></param>
    ''' <returns></returns>
    Public Function ToSSObjectNonAsync(Of T)(RetrievalMode As EnumRetrievalMode) As T
        Dim ro = MySSObjectNonAsync(RetrievalMode)
        Dim rt = GetType(T)
        If rt Is GetType(_SSObject) OrElse rt.IsAssignableFrom(ro.GetType) Then
            Return DirectCast(CObj(ro), T)
        End If
        Dim RVObj = DirectCast([System].Activator.CreateInstance(rt), T)
        Call CObj(RVObj).LoadFromLowerObject(DirectCast(CObj(ro), T))
        Return RVObj
    End Function
    ''' <summary>
    ''' Delete an SS Object via the api
    ''' Works only if the object has no more references!
    ''' </summary>
    ''' <param name="IgnoreChecks"></param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Async Function Delete(IgnoreChecks As Boolean) As Task(Of SSAPI.EnumAPIStatus)
        Dim result = Await SSAPI.DeleteSSObject(Me, IgnoreChecks)
        Me.LastAPIStatus = result
        ' The key leaves the directory only on a successful delete. A later GetObjectKey with the
        ' same string then creates a new instance.
        If result = SSAPI.EnumAPIStatus.OK Then
            _LocalSSObject = Nothing
            SyncLock TrySyncObjectKey
                SSObjectKey.SSObjectKeyDirectory.Remove(Me.ToKeyString)
            End SyncLock
        End If
        Return result
    End Function

    Public Overrides Async Function Save(Override As Boolean) As Task(Of SSAPI.EnumAPIStatus)
        Me.LastAPIStatus = Await SSAPI.SaveSSObject(Me, Override)
        Return Me.LastAPIStatus

    End Function
    ''' <summary>
    ''' This function returns an unsaved clone of an Object key 
    ''' </summary>
    ''' <param name="NewName"></param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Async Function Clone(NewPartition As String, NewName As String) As Task(Of SSObjectKey)
        'Retrieve the original Object
        Dim OriginalObject = Await MySSObjectAsync(EnumRetrievalMode.LocalOrCloud)
        'clone the original Object updating the Name
        If OriginalObject IsNot Nothing Then
            Dim ClonedObject = OriginalObject.Clone
            ClonedObject.Name = NewName
            ' The clone belongs to the current user and carries the current UTC time, not the
            ' original's owner and time.
            ClonedObject.Owner = SSAPI.CurrentCognitoUser.Username
            ClonedObject.LastModifiedAt = Now.ToUniversalTime()
            ClonedObject.LastModifiedBy = SSAPI.CurrentCognitoUser.Username
            ' The clone gets a new UID from the constructor, and it is not added to
            ' SSObjectKeyDirectory until it is saved elsewhere.
            Dim NewObjectKey = New SSObjectKey() With {
                .ObjectType = Me.ObjectType,
                ._LocalSSObject = ClonedObject,
                .ParentSSObjectKey = Me.ParentSSObjectKey
            }
            ClonedObject.MyObjectKey = NewObjectKey
            ' The partition is set after ObjectType and UID, because the default partition is
            ' built from both.
            NewObjectKey.Partition = If(NewPartition, NewObjectKey.AsPartition)
            Return NewObjectKey
        Else
            Throw New NotImplementedException("Key cloning is not possible")
        End If
    End Function

    Public Enum EnumCloudReplicationDiscardAction
        DiscardLocal = 0
    End Enum

    Public Enum EnumRetrievalMode
        LocalOnly = 0
        LocalOrCloud = 1
        CheckIfCloudChanged = 2
        OverwriteLocalWithCloud = 3
        CloudOnly = 4
    End Enum

    Public Enum SSObjectDirtyStatus
        KeyOnly = 0
        NoChange = 1
        NewObject = 2
        ChangedLocally = 3
        ChangedInCloud = 4
        ChangedLocallyandInCloud = 5
        ErrorStatus = 6
    End Enum

End Class
