' Supplies the PartiQL language, whose literals use single quotes where JSON uses double quotes.
' FormatText reindents the selected JSON and then rewrites its quotes with ConvertJsonToPartiQL.
' Escape applies either that conversion or plain quote doubling, depending on the type of
' StringLanguage. Menu wiring and the RichTextBox lookup follow the same pattern as the JSON
' language.
Imports System.Text.Encodings.Web
Imports System.Text.Json
Public Class DXLanguagePartiQL
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.PartiQL.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = ""
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens
    Public Shared JSO As New JsonSerializerOptions() With {
        .WriteIndented = True
    }
    Public Overrides Function AddCustomMenu(DXO As _BL_GenericItem_Interface) As ToolStripMenuItem
        Dim JSONHelp As New ToolStripMenuItem("JSON Help")
        Dim JSONFormat As New ToolStripMenuItem("Format Selected Text as JSON")
        AddHandler JSONFormat.Click, AddressOf FormatText
        JSONHelp.DropDownItems.Add(JSONFormat)
        Return JSONHelp
    End Function
    Public Shared Sub FormatText(sender As Object, e As EventArgs)
        Try
            Dim RichTB As RichTextBox = CType(CType(CType(sender, ToolStripMenuItem).OwnerItem.Owner, ContextMenuStrip).SourceControl, RichTextBox)
            ' There is no select-all fallback here. With nothing selected, the empty string fails
            ' to parse and the error message is shown.
            Dim jsonString As String = RichTB.SelectedText
            Dim jsonElement As Object = JsonSerializer.Deserialize(Of Object)(jsonString)
            Dim jsonIndented As String = JsonSerializer.Serialize(jsonElement, JSO)
            ' Conversion runs after indenting, so quotes are rewritten in the already laid-out
            ' text.
            jsonIndented = ConvertJsonToPartiQL(jsonIndented)
            RichTB.SelectedText = jsonIndented
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Public Shared Function ConvertJsonToPartiQL(StringIn As String) As String
        ' Order matters. Single quotes are doubled first. Escaped double quotes are then parked as
        ' ##DQ## so they survive the next Replace, remaining double quotes become single quotes,
        ' and the parked ones return as bare double quotes. Example: {"a":"it's \"x\""} becomes
        ' {'a':'it''s "x"'}.
        Dim output As String = NZ(StringIn, "").Replace("'", "''").Replace("\""", "##DQ##").Replace("""", "'").Replace("##DQ##", """")
        Return output
    End Function


    ''' <summary>
    ''' General-text input only gets its quotes doubled, JSON input is fully converted, and PartiQL
    ''' or any other input passes through unchanged.
    ''' </summary>
    Public Overrides Function Escape(StringIn As String, StringLanguage As DXLanguageBase) As String
        Select Case True
            Case TypeOf StringLanguage Is DXLanguageGeneralTextWithDXTokens
                Return EscapePartiQL(StringIn)
            Case TypeOf StringLanguage Is DXLanguagePartiQL
                Return StringIn
            Case TypeOf StringLanguage Is DXLanguageJSON
                'Need to convert from JSON to PartiQL
                Return ConvertJsonToPartiQL(StringIn)
            Case Else
                Return StringIn
        End Select
    End Function
    Public Shared Function EscapePartiQL(StringIn As String) As String
        ' Doubles each single quote so the text can sit inside a quoted literal, e.g. O'Neil
        ' becomes O''Neil.
        Dim output As String = NZ(StringIn, "").Replace("'", "''")
        Return output
    End Function
End Class
