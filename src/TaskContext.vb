''' <summary>
''' Keeps the current task id in an AsyncLocal, so it flows into awaited continuations but not back
''' to callers; CurrentOwnerId and GetCurrentTaskId return the same value.
''' </summary>
Public NotInheritable Class TaskContext

    Private Shared ReadOnly _currentTaskId As New Threading.AsyncLocal(Of Guid?)

    Public Shared Sub SetCurrentTaskId(id As Guid)
        _currentTaskId.Value = id
    End Sub

    Public Shared Sub ClearCurrentTaskId()
        _currentTaskId.Value = Nothing
    End Sub

    Public Shared Function GetCurrentTaskId() As Guid?
        Return _currentTaskId.Value
    End Function

    Public Shared Function CurrentOwnerId() As Guid?
        Return _currentTaskId.Value
    End Function
End Class
