' Provides a modal script editor around a rich text box that a DXLanguageBase recolours through
' ToRichTextBox after construction, after each menu insertion, on clicks, and on Enter, Up or
' Down. The constructor builds one context menu, also shown from a toolbar drop-down, from the
' item's fields, the language's syntax JSON, the script's parameters and scriplets, and any custom
' language menu. Callers show the form modally and then read EditedText. Escape puts back the
' original text before closing, so that read returns the unedited script. The word-wrap choice is
' shared by every instance.
Imports System.Drawing
Imports System.Windows.Forms

'****************************************************************************************************************
' CustomRichTextBox
' Purpose of this class if to not to set the AutoWordSelection property back to True.
'****************************************************************************************************************
Public Class CustomRichTextBox
    Inherits RichTextBox

    ''' <summary>
    ''' The property is set to True and then to False, so that False is explicitly assigned once the
    ''' native handle exists rather than left as an unchanged value.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)
        Me.AutoWordSelection = True
        Me.AutoWordSelection = False
    End Sub
End Class

Friend Class NiceTextEditorForm
    Private MyMAINDXO As _BL_GenericItem_Interface
    Private OriginalScript As String
    Private DXLanguage As DXLanguageBase

    ''' <summary>
    ''' This is shared, so every form created without a language uses this one instance.
    ''' </summary>
    Private Shared DXDefaultLanguage As DXLanguageBase = New DXLanguageGeneralTextWithDXTokens ' default language. Main one we use is text.

    Public Shared Function ShowMe(InputText As String, Title As String, ReadOnlyForm As Boolean, DXL As DXLanguageBase, DXO As _BL_GenericItem_Interface) As String
        Using myform As New NiceTextEditorForm(DXC.NZ(InputText, ""), Title, ReadOnlyForm, DXO, DXL)
            myform.ShowDialog()
            Return myform.EditedText
        End Using
    End Function

    ''' <summary>
    ''' DXL is optional, and Nothing falls back to the shared default language.
    ''' </summary>
    Public Sub New(Script As String, Title As String, ReadOnlyForm As Boolean, mydxo As _BL_GenericItem_Interface, Optional DXL As DXLanguageBase = Nothing)
        OriginalScript = Script
        If DXL Is Nothing Then
            DXLanguage = DXDefaultLanguage

        Else
            DXLanguage = DXL
        End If
        MyMAINDXO = mydxo
        ' The box is replaced by the subclass before any property is set, so its handle-creation
        ' toggle applies to this control.
        Me.textbox = New CustomRichTextBox


        '### Code below is way to improve redraw performance on virtual screen machines
        MiscUIUtilities.DoubleBuffer(Me.textbox)

        Me.textbox.Dock = DockStyle.Fill
        Me.textbox.WordWrap = False
        Me.textbox.Multiline = True
        Me.textbox.AcceptsTab = True
        Me.textbox.ShowSelectionMargin = True
        Me.textbox.Font = New Font(FontFamily.GenericMonospace, 13)
        Me.textbox.AutoWordSelection = False
        Me.textbox.Text = Script

        textbox.DetectUrls = False
        Me.textbox.DetectUrls = True


        textbox.DetectUrls = False
        Me.textbox.ReadOnly = ReadOnlyForm
        Me.Controls.Add(Me.textbox)
        AddHandler Me.textbox.Click, New EventHandler(AddressOf ClickReformat)
        AddHandler Me.textbox.KeyDown, New KeyEventHandler(AddressOf ReformatOnEnter)
        Me.Text = Title & "  (Hit Escape to quit without saving changes)"
        Me.ShowIcon = False

        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)


        '*** BUILD Script Context Menu
        Dim ts = New ToolStrip
        Me.Controls.Add(ts)

        '### Menu for AvailableScript List

        Dim AvailableScriptCommandsDropDown = New ToolStripDropDownButton("Available Script Commands")
        ts.Items.Add(AvailableScriptCommandsDropDown)

        ' The toolbar drop-down and the text box's right-click menu share this ContextMenuStrip,
        ' so every item added below appears in both.
        AvailableScriptCommandsDropDown.DropDown = MContextMenu

        '*** BUILD Script Context Menu

        If mydxo IsNot Nothing AndAlso TypeOf mydxo Is _BLT_Table_BaseClass Then
            Dim FieldMenu = MContextMenu.Items.Add("Source Field Variables")
            FieldMenu.Name = "SourceFieldVariables"
            Dim myFields As New List(Of BLF_Field)
            myFields.AddRange(DirectCast(mydxo, _BLT_Table_BaseClass).Fields)
            BL_DXMenuBuilder.Add_ContextMenu(FieldMenu, myFields, AddressOf FieldVariablesClick)
        End If

        If mydxo IsNot Nothing AndAlso TypeOf mydxo Is BL_Translation Then
            Dim FieldMenu = MContextMenu.Items.Add("Source Field Variables")
            FieldMenu.Name = "SourceFieldVariables"
            Dim myFields As New List(Of BLF_Field)
            myFields.AddRange(DirectCast(mydxo, BL_Translation).SourceViewFields)
            BL_DXMenuBuilder.Add_ContextMenu(FieldMenu, myFields, AddressOf FieldVariablesClick)
        End If

        Dim SQLLanugageMenu = MContextMenu.Items.Add("SQL")
        ' The submenu is filled only when the syntax JSON is non-empty; otherwise the "SQL" entry
        ' has no children.
        If DXC.NZ(DXLanguage.LanguageSyntaxJSON, "") > "" Then BL_DXMenuBuilder.Add_ContextMenu(SQLLanugageMenu, DXLanguage.LanguageSyntaxJSON, AddressOf ContextClick)

        If mydxo IsNot Nothing AndAlso mydxo.MyScript IsNot Nothing Then
            Dim ParametersMenu = MContextMenu.Items.Add("Parameters")
            ' "C" and "S" act as keys, and EditScriplets removes the "S" item by its key to
            ' rebuild it.
            ParametersMenu.Name = "C"
            BL_DXMenuBuilder.Add_Parameters(ParametersMenu, mydxo.MyScript.UserConstants, AddressOf ContextClick)
        End If

        If mydxo IsNot Nothing AndAlso mydxo.MyScript IsNot Nothing Then
            Dim Scripletmenu = MContextMenu.Items.Add("Additional Functions")
            Scripletmenu.Name = "S"
            BL_DXMenuBuilder.Add_Scriplets(Scripletmenu, mydxo.MyScript.Scriplets, mydxo.MyScript.NORSANORScriplets, AddressOf ContextClick)
        End If

        'Word Wrap *****************
        WordWrapMenuItem = MContextMenu.Items.Add("Word Wrap")
        AddHandler WordWrapMenuItem.Click, AddressOf ClickWordWrap
        '*****************

        Dim EditScripletMenuItem = MContextMenu.Items.Add("Edit Parameters and Scriplets...")
        AddHandler EditScripletMenuItem.Click, AddressOf EditScriplets


        '### Add menu item that allows language designer to add specific additional options unique to that designer -- such as generating SQL command.
        Dim CustomLanguageMenuItems As ToolStripMenuItem = DXLanguage.AddCustomMenu(mydxo)
        ' A language may return Nothing to add no custom item.
        If Not CustomLanguageMenuItems Is Nothing Then MContextMenu.Items.Add(CustomLanguageMenuItems)

        Me.textbox.ContextMenuStrip = MContextMenu

        WordWrapSet()

        ' This first colouring happens only after Text and every menu have been set up.
        DXLanguage.ToRichTextBox(Me.textbox)

    End Sub

    Private Sub FieldVariablesClick(ByVal Sender As Object, ByVal e As EventArgs)
        Dim SelectionPoint As Integer = Me.textbox.SelectionStart
        Dim Value As String
        Value = CType(DirectCast(Sender, ToolStripMenuItem).Tag, String)
        ' For example, a Tag of "Amount" inserts "#[Amount]#" at the caret, and the caret then
        ' moves 6 + 4 = 10 characters to just after "]#".
        Me.textbox.Text = Me.textbox.Text.Insert(SelectionPoint, "#[" & Value & "]#")
        DXLanguage.ToRichTextBox(Me.textbox)
        Me.textbox.SelectionStart = SelectionPoint + Value.Length + 4
    End Sub


    Public Sub WordWrapSet()
        ' IIf returns Object, which is why ToString is called on the result.
        WordWrapMenuItem.Text = IIf(WordWrap, "WordWrap (ON)", "WordWrap (Off)").ToString
        Me.textbox.WordWrap = WordWrap
    End Sub


    Public Sub ClickWordWrap(ByVal sender As Object, ByVal EventArgs As EventArgs)
        ' The flag is shared, so the toggled state carries over to forms opened later.
        WordWrap = Not WordWrap
        WordWrapSet()
    End Sub
    Public Sub EditScriplets(sender As Object, EventArgs As EventArgs)
        ' Nothing happens when there is no item or no script whose constants can be edited.
        If MyMAINDXO Is Nothing OrElse MyMAINDXO.MyScript Is Nothing Then Exit Sub
        V_EditConstants.ShowMe(MyMAINDXO.MyScript)
        'replace scriplets list in menu when we are done.
        MContextMenu.Items.RemoveByKey("S")
        Dim Scripletmenu = MContextMenu.Items.Add("Additional Functions")
        Scripletmenu.Name = "S"
        BL_DXMenuBuilder.Add_Scriplets(Scripletmenu, MyMAINDXO.MyScript.Scriplets, MyMAINDXO.MyScript.NORSANORScriplets, AddressOf ContextClick)

    End Sub


    Private Sub ContextClick(ByVal Sender As Object, ByVal e As EventArgs)
        Dim SelectionPoint As Integer = Me.textbox.SelectionStart
        Dim Value As String
        Value = CType(DirectCast(Sender, System.Windows.Forms.ToolStripMenuItem).Tag, String)
        ' Assigning Text replaces the whole content and resets the caret, so the caret is placed
        ' after the inserted value only once recolouring is done.
        Me.textbox.Text = Me.textbox.Text.Insert(SelectionPoint, Value)
        DXLanguage.ToRichTextBox(Me.textbox)
        Me.textbox.SelectionStart = SelectionPoint + Value.Length
    End Sub


    Private Sub ClickReformat(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.textbox.AutoWordSelection = False


        DXLanguage.ToRichTextBox(Me.textbox)
        Me.textbox.DetectUrls = False
        Me.textbox.DetectUrls = False

    End Sub
    Private Sub ReformatOnEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' The original text is put back before Close, so a caller reading EditedText afterwards
        ' gets OriginalScript. The rest of this handler still runs for the same key.
        If e.KeyCode = Keys.Escape Then
            'we want to discard changes as the user escaped.
            Me.textbox.Text = OriginalScript
            Me.Close()
        End If

        ' Only these keys trigger recolouring, so text typed within a line stays uncoloured until
        ' one of them is pressed or the box is clicked.
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then
            DXLanguage.ToRichTextBox(Me.textbox)

        End If
        Me.textbox.DetectUrls = False
        Me.textbox.DetectUrls = False

        Me.textbox.AutoWordSelection = False

    End Sub

    Private Sub NiceTextEditorForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This is the same True-then-False toggle used in CustomRichTextBox.
        Me.textbox.AutoWordSelection = True
        Me.textbox.AutoWordSelection = False

        MiscUIUtilities.CenterAndSizeToMonitor(Me, 0.9, 0.9, 16)

    End Sub

    ''' <summary>
    ''' Both callers read this once, after ShowDialog returns. Clearing DXLanguage leaves any later
    ''' handler that calls ToRichTextBox with no language.
    ''' </summary>
    Public ReadOnly Property EditedText As String
        Get
            DXLanguage = Nothing
            Return Me.textbox.Text
        End Get
    End Property

    ''' <summary>
    ''' The default is False, and the value is shared by all instances for the lifetime of the
    ''' process.
    ''' </summary>
    Private Shared WordWrap As Boolean

    Private MContextMenu As New ContextMenuStrip
    Private WordWrapMenuItem As ToolStripItem

End Class
