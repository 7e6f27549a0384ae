''' <summary>
''' Declares two plain-text languages that share the General_Text name and leave LanguageSyntaxJSON
''' unset. DXLanguageGeneralTextWithDXTokens searches only DX tokens and is the type other
''' languages' Escape methods test for. DXLanguageRawText searches no tokens.
''' </summary>
Public Class DXLanguageGeneralTextWithDXTokens
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.General_Text.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly



End Class

Public Class DXLanguageRawText
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.General_Text.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.None

End Class
