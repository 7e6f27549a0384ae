''' <summary>
''' Holds an enum choosing destruction scope: all, table plus dependants, or table only.
''' </summary>
Public Module ModuleEnums
    Public Enum enumDestructionScope
        All
        TableAndDependants
        TableOnly
    End Enum

End Module
