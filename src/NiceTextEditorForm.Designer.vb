Partial Class NiceTextEditorForm
    Inherits Form

    Public textbox As CustomRichTextBox

End Class
