''' <summary>
''' Declares two OData languages, URL and Atom. Both search all tokens and have no syntax JSON. The
''' URL language adds nothing to its base. The Atom language adds a JSON Help context menu whose
''' format command reuses DXLanguageJSON.FormatText, so Atom text is reindented as JSON with the
''' same shared options and the same error message box.
''' </summary>
Public Class DXLanguageODataURL
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.ODATA_URL.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = Nothing
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens

End Class

Public Class DXLanguageODataAtom
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.ODATA_ATOM.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = Nothing
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens
    Public Overrides Function AddCustomMenu(DXO As _BL_GenericItem_Interface) As ToolStripMenuItem
        Dim JSONHelp As New ToolStripMenuItem("JSON Help")
        Dim JSONFormat As New ToolStripMenuItem("Format Selected Text as JSON")
        AddHandler JSONFormat.Click, AddressOf DXLanguageJSON.FormatText
        JSONHelp.DropDownItems.Add(JSONFormat)
        Return JSONHelp
    End Function

End Class
