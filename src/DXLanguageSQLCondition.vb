''' <summary>
''' Describes the SQL condition language. It loads its syntax definition from the SQLLanguage
''' resource, searches only DX tokens and adds nothing else to its base.
''' </summary>
Public Class DXLanguageSQLCondition
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.SQL_Condition.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = My.Resources.SDResources.SQLLanguage
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly

End Class
