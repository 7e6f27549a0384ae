''' <summary>
''' Marker attribute for methods and classes. FindClassesByNameAndMethod drops types whose named
''' method carries it.
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Class)>
Friend Class DXNotYetImplemented
    Inherits Attribute

End Class
