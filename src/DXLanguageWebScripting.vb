''' <summary>
''' Defines the web-scripting DX language, whose syntax JSON is decoded from a UTF-8 resource and
''' whose highlighting covers all tokens, and builds a "Script Help" menu whose three entries call
''' click handlers on the item's web automation object. DXLangWebComment is the "*" comment
''' statement, which finishes at once with status Final.
''' </summary>
Public Class DXLanguageWebScripting
    Inherits DXLanguageBase

    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.DX_WEB_Script.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = System.Text.Encoding.UTF8.GetString(My.Resources.SDResources.SeleniumLanguage)
    ''' <summary>
    ''' AllTokens makes the top-level highlighting pass paint text that no statement recolours red.
    ''' </summary>
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens
    Public Overrides Function AddCustomMenu(DXO As _BL_GenericItem_Interface) As ToolStripMenuItem
        Dim DXT As BLT_WebAutomation = DXO
        ' Without a web automation object no help menu is offered, since every handler below is
        ' bound to that object.
        If DXT.WebAutomation Is Nothing Then Return Nothing
        Dim ScriptHelper As New ToolStripMenuItem("Script Help")
        Dim GetAttribues As New ToolStripMenuItem("Show Attributes of the currently focused Item")
        ScriptHelper.DropDownItems.Add(GetAttribues)
        AddHandler GetAttribues.Click, AddressOf DXT.WebAutomation.GetAttributes_Click
        Dim GetPrintText As New ToolStripMenuItem("List visible elements")
        ScriptHelper.DropDownItems.Add(GetPrintText)
        AddHandler GetPrintText.Click, AddressOf DXT.WebAutomation.GetVisibleElements_Click
        Dim GetShadowList As New ToolStripMenuItem("Get Window,Frame and Shadow Root")
        ScriptHelper.DropDownItems.Add(GetShadowList)
        AddHandler GetShadowList.Click, AddressOf DXT.WebAutomation.GetShadowRoot_Click
        Return ScriptHelper
    End Function

End Class
Public Class DXLangWebComment
    Inherits DXStatement
    Public Const ConstToken = "*"
    Public Overrides Property Token As String = ConstToken
    Public Overrides ReadOnly Property DXStatementType As DXStatement.DXStatementTypes = DXStatementTypes.DXComments
    ''' <summary>
    ''' Final makes ResolveScript splice ResultScript in place of the comment without resolving it
    ''' again.
    ''' </summary>
    Public Overrides Sub Execute(ResolutionDepth As DXStatement.ResolutionDepth)
        ResolutionStatus = EnumResolutionStatus.Final
    End Sub
End Class
