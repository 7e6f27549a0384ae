''' <summary>
''' Holds one response string together with the field name it answers.
''' </summary>
Public Class ScriptResponse
    Public Property FieldName As String
    Public Property Response As String
End Class
