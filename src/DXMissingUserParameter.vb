''' <summary>
''' Exception for a missing user parameter. Its parameterless constructor supplies a fixed default
''' message, and the other constructors pass the caller's message through.
''' </summary>
Friend Class DXMissingUserParameter
    Inherits System.Exception

    Public Sub New()
        MyBase.New("Missing User Parameter")
    End Sub
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class
