''' <summary>
''' Describes the executed SQL expression language. It shares the SQLLanguage syntax resource with
''' the other SQL languages, searches only DX tokens and overrides nothing else.
''' </summary>
Public Class DXLanguageSQLExecuted
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.Executed_SQL_Expression.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = My.Resources.SDResources.SQLLanguage
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly

End Class
