''' <summary>
''' Exception for a web element that is not unique, with only a message constructor.
''' </summary>
Friend Class DXWebElementNotUnique
    Inherits System.Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class
