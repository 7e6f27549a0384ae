' Supplies the JSON language: a context menu command that reindents JSON in a rich text box, and
' escaping for text inserted into JSON. AddCustomMenu builds a JSON Help item whose child item's
' click runs FormatText. FormatText finds its RichTextBox through the owning ContextMenuStrip's
' SourceControl, so it only works when that menu is opened on a RichTextBox. Escape picks its rule
' by the type of StringLanguage and uses EscapeJson for general text.
Imports System.Text.Encodings.Web
Imports System.Text.Json
Public Class DXLanguageJSON
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.JSON.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = ""
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens
    ''' <summary>
    ''' Shared by all instances and reused on each FormatText call, so any change here alters every
    ''' formatted output.
    ''' </summary>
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
            ' The cast chain goes from the clicked item to the JSON Help parent, then to its
            ' ContextMenuStrip, then to the control it was opened on. Any other hosting throws and
            ' lands in the message box below.
            Dim RichTB As RichTextBox = CType(CType(CType(sender, ToolStripMenuItem).OwnerItem.Owner, ContextMenuStrip).SourceControl, RichTextBox)
            ' With nothing selected, the whole text is selected, so the command formats the entire
            ' box.
            If NZ(RichTB.SelectedText, "") = "" Then
                RichTB.SelectAll()
            End If
            If RichTB.SelectedText Is Nothing Then
                Exit Sub
            End If
            Dim jsonString As String = RichTB.SelectedText
            ' Deserializing to Object yields a JsonElement, which Serialize writes back indented
            ' through JSO. Invalid JSON throws here, and nothing is replaced.
            Dim jsonElement As Object = JsonSerializer.Deserialize(Of Object)(jsonString)
            Dim jsonIndented As String = JsonSerializer.Serialize(jsonElement, JSO)
            RichTB.SelectedText = jsonIndented
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only general-text input is escaped, so a line break becomes \n. JSON and all other inputs
    ''' are returned unchanged.
    ''' </summary>
    Public Overrides Function Escape(StringIn As String, StringLanguage As DXLanguageBase) As String
        Select Case True
            Case TypeOf StringLanguage Is DXLanguageGeneralTextWithDXTokens
                Return EscapeJson(StringIn)
            Case TypeOf StringLanguage Is DXLanguageJSON
                Return StringIn
            Case Else
                Return StringIn
        End Select
    End Function
    Public Shared Function EscapeJson(UnEscapedString As String) As String
        Return JsonEncodedText.Encode(UnEscapedString).ToString()
    End Function
End Class
