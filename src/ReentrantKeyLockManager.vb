Imports System.Collections.Concurrent

''' <summary>
''' Non-blocking per-key lock: one owner at a time, and the same owner may re-enter, which counts
''' the depth.
''' </summary>
Public Class ReentrantKeyLockManager(Of TKey)

    Public Structure LockInfo
        Public ReadOnly IsLocked As Boolean
        Public ReadOnly OwnerId As Guid?
        Public ReadOnly Recursion As Integer
        Friend Sub New(isLocked As Boolean, owner As Guid?, recursion As Integer)
            Me.IsLocked = isLocked : Me.OwnerId = owner : Me.Recursion = recursion
        End Sub

    End Structure
    ''' <summary>
    ''' Gate holds a single permit; Owner and Recursion are read and written only under SyncLock on
    ''' the entry.
    ''' </summary>
    Private NotInheritable Class Entry
        Public ReadOnly Gate As New Threading.SemaphoreSlim(1, 1)
        Public Owner As Guid? = Nothing
        Public Recursion As Integer = 0
        Public Token As Long = 0
    End Class

    ' A tiny releasable wrapper for “using” (Dispose) semantics
    Public NotInheritable Class Releaser
        Implements IDisposable
        Private ReadOnly _mgr As ReentrantKeyLockManager(Of TKey)
        Private ReadOnly _key As TKey
        Private _disposed As Boolean
        Friend Token As Long
        Friend Sub New(mgr As ReentrantKeyLockManager(Of TKey), key As TKey)
            _mgr = mgr : _key = key
        End Sub
        ''' <summary>
        ''' A second Dispose returns early, so one handle lowers the depth at most once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _mgr.Release(_key, Token)
        End Sub
    End Class

    Private ReadOnly _map As ConcurrentDictionary(Of TKey, Entry)
    Private _nextToken As Long

    Public Sub New(Optional comparer As IEqualityComparer(Of TKey) = Nothing)
        _map = New ConcurrentDictionary(Of TKey, Entry)(If(comparer, EqualityComparer(Of TKey).Default))
    End Sub

    Public Sub ForceReleaseAll(key As TKey)
        Dim e As Entry = Nothing
        If Not _map.TryGetValue(key, e) Then Exit Sub

        SyncLock e
            ' The hold is cleared whatever the depth, so a depth of 3 drops straight to 0. The gate
            ' stays taken, so no late caller can hold the dropped entry.
            If e.Recursion > 0 Then
                e.Recursion = 0
                e.Owner = Nothing
            End If
        End SyncLock

        Dim tmp As Entry = Nothing
        ' The entry is dropped, so the next TryAcquire for this key builds a fresh one.
        _map.TryRemove(key, tmp)
    End Sub

    Public Function GetAllLockInfos() As List(Of (Target As TKey, OwnerId As Guid?, OwnerName As String, Recursion As Integer))
        Dim result As New List(Of (TKey, Guid?, String, Integer))

        For Each kvp In _map
            Dim item = kvp.Value
            Dim owner As Guid? = Nothing
            Dim recursion As Integer = 0

            ' Owner and depth are read together under the lock, so each row is a matching pair.
            SyncLock item
                owner = item.Owner
                recursion = item.Recursion
            End SyncLock

            Dim name As String = Nothing
            If owner.HasValue Then
                name = If(DX.GetTaskName(owner.Value), "You")
            End If

            result.Add((kvp.Key, owner, name, recursion))
        Next

        Return result
    End Function


    ' Try to acquire (non-blocking). If same owner, re-enter (recursion++).
    ' If not available, returns False and sets handle=Nothing.
    Public Function TryAcquire(key As TKey,
                               ByRef handle As Releaser,
                               Optional ownerId As Guid? = Nothing) As Boolean

        Dim e = _map.GetOrAdd(key, Function() New Entry())
        ' The owner is the explicit id if given, otherwise the current task id.
        Dim current As Guid = If(ownerId, If(TaskContext.CurrentOwnerId(), Guid.Empty))

        SyncLock e
            ' The owner already holds the permit, so re-entry only counts up and never touches the
            ' gate.
            If e.Owner.HasValue AndAlso e.Owner.Value = current Then
                e.Recursion += 1
                handle = New Releaser(Me, key) With {.Token = e.Token}
                Return True
            End If
        End SyncLock

        ' Wait(0) returns at once, so a busy key fails instead of blocking.
        If e.Gate.Wait(0) Then
            Dim tok As Long = Threading.Interlocked.Increment(_nextToken)
            SyncLock e
                e.Owner = current
                e.Recursion = 1
                e.Token = tok
            End SyncLock
            handle = New Releaser(Me, key) With {.Token = tok}
            Return True
        Else
            ' An entry retired by Release keeps its gate and is no longer in the map; the key is
            ' then tried again on the entry the map holds now.
            Dim cur As Entry = Nothing
            SyncLock e
                If Not _map.TryGetValue(key, cur) OrElse cur IsNot e Then Return TryAcquire(key, handle, ownerId)
            End SyncLock
            handle = Nothing
            Return False
        End If
    End Function
    ' Snapshot info you can show in UI
    Public Function GetInfo(key As TKey) As LockInfo
        Dim e As Entry = Nothing
        If Not _map.TryGetValue(key, e) Then Return New LockInfo(False, Nothing, 0)
        SyncLock e
            ' IsLocked comes from Owner being set, not from the depth.
            Return New LockInfo(e.Owner IsNot Nothing, e.Owner, e.Recursion)
        End SyncLock
    End Function

    ' Internal release used by Releaser; a handle from an earlier hold changes nothing
    Private Sub Release(key As TKey, token As Long)
        Dim e As Entry = Nothing
        If Not _map.TryGetValue(key, e) Then Return

        Dim releaseGate As Boolean = False
        SyncLock e
            If e.Token <> token Then Return
            ' A release at depth 0 changes nothing.
            If e.Recursion > 0 Then
                e.Recursion -= 1
                ' At depth 2, the first Dispose leaves depth 1, and the second frees the owner and
                ' the gate.
                If e.Recursion = 0 Then
                    e.Owner = Nothing
                    releaseGate = True
                End If
            End If
        End SyncLock

        If releaseGate Then
            e.Gate.Release()
            ' Optional: clean up map when idle
            SyncLock e
                ' Another task may take the gate between Release and this check, so the entry is
                ' removed only if it is still idle.
                ' The gate is taken and kept, so no late caller can hold the removed entry.
                If e.Owner Is Nothing AndAlso e.Recursion = 0 AndAlso e.Gate.Wait(0) Then
                    Dim tmp As Entry = Nothing
                    _map.TryRemove(key, tmp)
                End If
            End SyncLock
        End If
    End Sub

End Class

    ''' <summary>
    ''' Compares by identity and ignores any Equals or GetHashCode overrides on T.
    ''' </summary>
    Public NotInheritable Class ReferenceEqualityComparer(Of T As Class)
    Implements IEqualityComparer(Of T)

    Public Shared ReadOnly Instance As New ReferenceEqualityComparer(Of T)()

    Private Sub New()
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Return System.Object.ReferenceEquals(Me, obj)
    End Function

    Public Overloads Function Equals(x As T, y As T) As Boolean Implements IEqualityComparer(Of T).Equals
        Return System.Object.ReferenceEquals(x, y)
    End Function

    Public Overloads Function GetHashCode(obj As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
        Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)
    End Function
End Class
