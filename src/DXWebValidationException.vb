''' <summary>
''' Exception for web validation failures that needs a message and optionally takes an inner
''' exception.
''' </summary>
Friend Class DXWebValidationException
    Inherits System.Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class
