''' <summary>
''' Mono's RichTextBox writes a \par after the last line of its Rtf and reads that \par back as one
''' more line break, so every Rtf round trip (the editor's highlighting makes two) would add an empty
''' line to the script. Under Mono the added line break is taken off again once the Rtf is set.
''' </summary>
Partial Public Class CustomRichTextBox

    Private Shared ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Public Shadows Property Rtf As String
        Get
            Return MyBase.Rtf
        End Get
        Set(value As String)
            MyBase.Rtf = value
            If OnMono AndAlso MyBase.Text.EndsWith(vbLf) Then
                [Select](TextLength - 1, 1)
                SelectedText = ""
            End If
        End Set
    End Property

End Class
