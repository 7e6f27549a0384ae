''' <summary>
''' Describes a language whose Name is taken from the HTML enum member. It has an empty syntax JSON
''' and a token search limited to DX tokens.
''' </summary>
Public Class DXLanguageHTTP
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.HTML.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = ""
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly

End Class
