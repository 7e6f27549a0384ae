''' <summary>
''' Exception for a web element that was not found, with a default message or a caller-supplied one
''' plus an optional inner exception.
''' </summary>
Friend Class DXWebElementNotFound
    Inherits System.Exception

    Public Sub New()
        MyBase.New("Web Element Not Found")
    End Sub
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class
