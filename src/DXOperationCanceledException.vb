''' <summary>
''' Exception for a cancelled operation. The parameterless constructor supplies a default message,
''' and the others pass a message and an optional inner exception.
''' </summary>
Friend Class DXOperationCanceledException
    Inherits System.Exception

    Public Sub New()
        MyBase.New("DX Operation Cancelled")
    End Sub

    Public Sub New(Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(Message As String, InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class
