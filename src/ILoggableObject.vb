''' <summary>
''' Base of the objects that keep their own status log (CScriptWorker.DXStatus).
''' </summary>
Public MustInherit Class ILoggableObject
End Class
