''' <summary>
''' Locks business items by object reference through one shared reentrant lock manager, so equal but
''' distinct items lock separately. LockObject tries a non-blocking acquire, Editable and the detail
''' helpers read snapshots, and ForceUnlock drops a hold of any depth at once.
''' </summary>
Class LockManagement


    Public Shared ReadOnly _locks As New ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass)(ReferenceEqualityComparer(Of _BL_GENERICITem_BaseClass).Instance)

    Public Shared Function LockObject(item As _BL_GENERICITem_BaseClass, ByRef handle As ReentrantKeyLockManager(Of _BL_GENERICITem_BaseClass).Releaser,
    Optional ownerId As Guid? = Nothing) As Boolean

        ' Fails at once, with handle set to Nothing, if another owner holds the item. Without
        ' ownerId the owner is the TaskContext id, or Guid.Empty if none is set.
        Return _locks.TryAcquire(item, handle, ownerId)


    End Function

    Public Shared Function Editable(item As _BL_GENERICITem_BaseClass) As Boolean
        Dim curInfo = _locks.GetInfo(item)

        ' When no task id is set, curTask is Nothing, so even a hold taken under Guid.Empty reads
        ' as not editable.
        Dim curTask = TaskContext.GetCurrentTaskId()

        If Not curInfo.IsLocked Then
            Return True  ' Nobody holds it — no lock, no wait
        End If

        ' Owner exists and is the current task
        If curInfo.OwnerId.HasValue AndAlso (curInfo.OwnerId.Value = curTask) Then
            ' Safe to mutate
            Return True
        Else
            ' Locked by someone else (or current not available)
            Return False
        End If

    End Function

    Public Shared Function GetLockDetails(target As _BL_GENERICITem_BaseClass) As (IsLocked As Boolean, OwnerId As Guid?, OwnerName As String, Recursion As Integer)
        Dim curInfo = _locks.GetInfo(target)

        Dim ownerName As String = Nothing
        If curInfo.OwnerId.HasValue Then
            ownerName = If(DX.GetTaskName(curInfo.OwnerId.Value), "You")
        End If

        Return (curInfo.IsLocked, curInfo.OwnerId, ownerName, curInfo.Recursion)
    End Function
    Public Shared Function FormatLockDetails(target As _BL_GENERICITem_BaseClass) As String
        Dim L = GetLockDetails(target)
        If Not L.IsLocked Then Return "Unlocked"
        Return $"Locked by {L.OwnerName}, {L.Recursion} deep"
    End Function

    Public Shared Sub ForceUnlock(target As _BL_GENERICITem_BaseClass)
        _locks.ForceReleaseAll(target)
    End Sub

End Class
