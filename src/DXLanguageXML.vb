' Supplies the XML language: a context menu command that reindents XML in a rich text box, and
' escaping of general text for use as XML content. AddCustomMenu wires the menu item's click to
' FormatText. FormatText finds the RichTextBox through the owning ContextMenuStrip's
' SourceControl, parses the selection (or the whole text when nothing is selected) and replaces it
' with the saved document. Any cast or parse error is shown in a message box.
Imports System.IO
Imports System.Xml
Public Class DXLanguageXML
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.XML.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = ""
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens


    Public Overrides Function AddCustomMenu(DXO As _BL_GenericItem_Interface) As ToolStripMenuItem
        Dim XMLHelp As New ToolStripMenuItem("XML Help")
        Dim XMLFormat As New ToolStripMenuItem("Format Selected Text as XML")
        AddHandler XMLFormat.Click, AddressOf FormatText
        XMLHelp.DropDownItems.Add(XMLFormat)

        Return XMLHelp
    End Function

    Public Shared Sub FormatText(sender As Object, e As EventArgs)
        Try
            Dim RichTB As RichTextBox = CType(CType(CType(sender, ToolStripMenuItem).OwnerItem.Owner, ContextMenuStrip).SourceControl, RichTextBox)
            If RichTB.SelectedText Is Nothing Then
                Exit Sub
            End If

            Dim mydoc As New XmlDocument()
            ' An empty selection widens to the whole text, so the command can format the entire
            ' box.
            If NZ(RichTB.SelectedText, "") = "" Then
                RichTB.SelectAll()
            End If
            ' Malformed XML throws here, before the selection is touched.
            mydoc.LoadXml(RichTB.SelectedText)
            Using StringWriter As New StringWriter()
                Using XmlTextWriter As New XmlTextWriter(StringWriter)
                    XmlTextWriter.Formatting = Formatting.Indented
                    mydoc.Save(StringWriter)
                    RichTB.SelectedText = StringWriter.ToString()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Only general-text input is escaped; XML and every other input are returned as they are.
    ''' </summary>
    Public Overrides Function Escape(StringIn As String, StringLanguage As DXLanguageBase) As String
        Select Case True
            Case TypeOf StringLanguage Is DXLanguageGeneralTextWithDXTokens
                Return EscapeXML(StringIn)
            Case TypeOf StringLanguage Is DXLanguageXML
                Return StringIn
            Case Else
                Return StringIn
        End Select
    End Function
    ''' <summary>
    ''' Setting InnerText and reading back InnerXml lets the DOM escape markup characters, e.g.
    ''' a&lt;b &amp; c becomes a&amp;lt;b &amp;amp; c. The temporary root element is never added to
    ''' the document.
    ''' </summary>
    Public Shared Function EscapeXML(UnEscapedString As String) As String
        Dim XDoc As New XmlDocument
        Dim XNode As XmlNode = XDoc.CreateElement("root")
        XNode.InnerText = UnEscapedString
        Return XNode.InnerXml
    End Function
End Class
