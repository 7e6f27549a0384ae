''' <summary>
''' Describes a language through its name, a syntax definition held as JSON text and a token search
''' mode, with nested enums listing the languages and the token search choices.
''' </summary>
Public Interface DXLanguageInterface
    Enum EnumTokenSearch
        None
        DXTokensOnly
        AllTokens
    End Enum

    Enum EnumAllDXLanguages
        SQL_Expression
        Executed_SQL_Expression
        SQL_Condition
        DX_WEB_Script
        HTML
        JSON
        XML
        ODATA_URL
        ODATA_ATOM
        SAP_BatchInput
        PartiQL
        StoredProcedure

        General_Text
    End Enum
    ReadOnly Property Name As String
    ReadOnly Property LanguageSyntaxJSON As String
    ReadOnly Property OnlyDXTokens As EnumTokenSearch

End Interface
