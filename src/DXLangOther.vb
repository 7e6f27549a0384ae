''' <summary>
''' Stands for a statement of no recognized kind. Its Execute does no work and always marks the
''' statement unresolved, whatever depth is requested.
''' </summary>
Public Class DXLangOther
    Inherits DXStatement
    Overrides Property Token As String = ""
    Overrides ReadOnly Property DXStatementType As DXStatement.DXStatementTypes = DXStatement.DXStatementTypes.DXOther


    Public Overrides Sub Execute(ResolutionDepth As DXStatement.ResolutionDepth)
        Me.ResolutionStatus = DXStatement.EnumResolutionStatus.UnResolved
    End Sub
End Class
