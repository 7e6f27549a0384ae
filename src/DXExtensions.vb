Imports System.Threading
Imports System.Threading.Tasks

Public Module DXExtensions

    ''' <summary>
    ''' Starts the work as a tracked task and returns its id.
    ''' </summary>
    Public Function FireAndTrack(work As Func(Of CancellationToken, Task),
                                 Optional name As String = Nothing,
                                 Optional linkedToken As CancellationToken = Nothing) As Guid
        ' Returns the id from DX.Start unchanged, passing the name and token through as given.
        Return DX.Start(work, name, linkedToken)
    End Function

End Module
