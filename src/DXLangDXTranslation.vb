
''' <summary>
''' Handles DXTRANSLATE statements as run-time resolvers whose Execute only reports UnResolved, so
''' they stay unresolved at this stage.
''' </summary>
Public Class DXLangDXTranslation
    Inherits DXStatement
	Public Const DXTranslate As String = "DXTRANSLATE"
	Public Overrides Property Token As String = DXTranslate
	Public Overrides ReadOnly Property DXStatementType As DXStatementTypes = DXStatementTypes.DXRunTimeScriptResolvers
	Public Overrides Sub Execute(ResolutionDepth As ResolutionDepth)
		ResolutionStatus = EnumResolutionStatus.UnResolved
	End Sub
End Class
