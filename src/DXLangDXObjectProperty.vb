''' <summary>
''' Resolves an object-property statement by asking the owning object's GetDXObjectProperty for the
''' text; a Nothing result marks it Failed, and otherwise it stays OK.
''' </summary>
Public Class DXLangDXObjectProperty
    Inherits DXStatement
    Public Const ConstToken As String = "##"

    Overrides Property Token As String = "####"

    Public Overrides ReadOnly Property DXStatementType As DXStatement.DXStatementTypes
        Get
            Return DXStatementTypes.DXRunTimeScriptResolvers
        End Get
    End Property

    Public Overrides Sub Execute(ResolutionDepth As ResolutionDepth)
        ResolutionStatus = EnumResolutionStatus.OK
        ResultScript = DXO.GetDXObjectProperty(Me, ResolutionDepth)
        If ResultScript Is Nothing Then
            ResolutionStatus = EnumResolutionStatus.Failed
        End If

    End Sub

End Class
