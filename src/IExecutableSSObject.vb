''' <summary>
''' A cloud object that can be started as a process: it carries the output parameters the run hands back.
''' </summary>
Public Interface IExecutableSSObject
    Property OutputParameters As List(Of ParameterKeyPair)
End Interface
