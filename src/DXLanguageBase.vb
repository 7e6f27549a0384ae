''' <summary>
''' Provides the shared base for DX script languages hosted in a text editor: each concrete language
''' supplies its name, syntax JSON and token-search mode, and inherits syntax colouring for rich
''' text boxes. ToRichTextBox copies the editor's RTF into a hidden box, has HighlightDXStatements
''' colour it and writes the result back, restoring scroll position and selection.
''' HighlightDXStatements walks the text statement by statement through DXStatement.FindNext and
''' calls itself on the inner text of some statements so nested statements get coloured too.
''' AddCustomMenu and Escape are hooks that change nothing until a language overrides them.
''' </summary>
Friend MustInherit Class DXInterpreter
    Public MustOverride ReadOnly Property Name As String
End Class
Public MustInherit Class DXLanguageBase
    Inherits NiceTextEditor
    Implements DXLanguageInterface
#Region "Basic Properties"
    Public MustOverride ReadOnly Property Name As String Implements DXLanguageInterface.Name
    Public MustOverride ReadOnly Property LanguageSyntaxJSON As String Implements DXLanguageInterface.LanguageSyntaxJSON
    Public MustOverride ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch Implements DXLanguageInterface.OnlyDXTokens
    Public Overridable Property CustomActionHandler As EventHandler
#End Region
#Region "Display"
    ''' <summary>
    ''' Turns underscores into spaces for display, so a name "A_B_C" shows as "A B C"; ToString
    ''' keeps the raw name.
    ''' </summary>
    ReadOnly Property DisplayName As String
        Get
            Return Name.Replace("_", " ")
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Name
    End Function
#End Region
#Region "Manage Testing"
    ''' <summary>
    ''' Colours statements by selecting ranges and setting colour and font; endPosition 0 marks a
    ''' top-level call that first resets the whole text, while a non-zero endPosition marks a
    ''' recursive call limited to one statement's inner range, leaving formatting outside it as it
    ''' is.
    ''' </summary>
    Public Overridable Sub HighlightDXStatements(rtb As RichTextBox, OnlyDXToken As DXLanguageInterface.EnumTokenSearch, Optional startPosition As Integer = 0, Optional endPosition As Integer = 0)
        If rtb.Text Is Nothing OrElse rtb.Text.Length < 3 Then Exit Sub
        Dim Index As Integer = startPosition
        Dim MyEndPosition As Integer
        Dim VarsColor As Drawing.Color
        If endPosition = 0 Then
            MyEndPosition = rtb.Text.Length
            ' The base pass uses a 13-point monospace font; with AllTokens text that no statement
            ' recolours stays red, with DXTokensOnly it stays black, and any other mode only
            ' resets the text and skips token colouring.
            Select Case OnlyDXToken
                Case DXLanguageInterface.EnumTokenSearch.AllTokens
                    rtb.Select(0, rtb.Text.Length)
                    rtb.SelectionColor = Drawing.Color.Red
                    rtb.SelectionFont = New Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 13.0!, FontStyle.Regular)
                Case DXLanguageInterface.EnumTokenSearch.DXTokensOnly
                    rtb.Select(0, rtb.Text.Length)
                    rtb.SelectionColor = Drawing.Color.Black
                    rtb.SelectionFont = New Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 13.0!, FontStyle.Regular)
                Case Else
                    rtb.Select(0, rtb.Text.Length)
                    rtb.SelectionColor = Drawing.Color.Black
                    rtb.SelectionFont = New Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 13.0!, FontStyle.Regular)
                    Exit Sub
            End Select
        Else
            MyEndPosition = endPosition
        End If

        Do While Index < MyEndPosition
            ' The boolean argument is True only in DXTokensOnly mode, and the search is bounded by
            ' MyEndPosition so recursive calls stay inside their parent statement.
            Dim NextStatement = DXStatement.FindNext(Nothing, rtb.Text, Index, OnlyDXToken = DXLanguageInterface.EnumTokenSearch.DXTokensOnly, DXStatement.ResolutionDepth.ResolveVariablesAndPropertiesAsWell, Me, MyEndPosition)
            If NextStatement Is Nothing Then Exit Do
            Select Case NextStatement.DXStatementType
                Case DXStatement.DXStatementTypes.DXStaticScriptResolvers
                    rtb.Select(NextStatement.StatementStarts, NextStatement.Token.Length)
                    rtb.SelectionColor = Drawing.Color.Green
                    rtb.SelectionFont = New System.Drawing.Font(rtb.SelectionFont, FontStyle.Bold)
                    ' Example: a statement at 10 with a 4-character token ending at 20 gets green
                    ' bold on 10-13 and plain black on 14-20, length 20-10-4+1 = 7; building each
                    ' font from SelectionFont keeps family and size.
                    rtb.Select(NextStatement.StatementStarts + NextStatement.Token.Length, NextStatement.StatementEnds - NextStatement.StatementStarts - NextStatement.Token.Length + 1)
                    rtb.SelectionColor = Drawing.Color.Black
                    rtb.SelectionFont = New System.Drawing.Font(rtb.SelectionFont, FontStyle.Regular)
                Case DXStatement.DXStatementTypes.DXComments
                    VarsColor = Drawing.Color.Gray
                    rtb.Select(NextStatement.StatementStarts, NextStatement.StatementLength)
                    rtb.SelectionColor = VarsColor
                    rtb.SelectionFont = New Drawing.Font(rtb.SelectionFont, FontStyle.Bold)
                    ' Comments and runtime resolvers are coloured as one block and jump past the
                    ' recursive pass below, so nothing inside them is recoloured.
                    Index = NextStatement.StatementEnds + 1
                    Continue Do
                Case DXStatement.DXStatementTypes.DXRunTimeScriptResolvers
                    If TypeOf NextStatement Is DXLangDXFieldVariables Then
                        VarsColor = Drawing.Color.Blue
                    Else
                        VarsColor = Drawing.Color.DeepSkyBlue
                    End If
                    rtb.Select(NextStatement.StatementStarts, NextStatement.StatementLength)
                    rtb.SelectionColor = VarsColor
                    rtb.SelectionFont = New Drawing.Font(rtb.SelectionFont, FontStyle.Bold)
                    Index = NextStatement.StatementEnds + 1
                    Continue Do
                Case Else
                    VarsColor = Drawing.Color.Black
                    rtb.Select(NextStatement.StatementStarts, NextStatement.Token.Length)
                    rtb.SelectionColor = VarsColor
                    rtb.SelectionFont = New Drawing.Font(rtb.SelectionFont, FontStyle.Bold)
                    VarsColor = Drawing.Color.Black
                    rtb.Select(NextStatement.StatementStarts + NextStatement.Token.Length, NextStatement.StatementEnds - NextStatement.StatementStarts - NextStatement.Token.Length + 1)
                    rtb.SelectionColor = VarsColor
                    rtb.SelectionFont = New Drawing.Font(rtb.SelectionFont, FontStyle.Regular)
            End Select
            Select Case NextStatement.DXStatementType
                Case DXStatement.DXStatementTypes.DXComments
                Case DXStatement.DXStatementTypes.DXRunTimeScriptResolvers
                Case DXStatement.DXStatementTypes.DXStaticScriptResolvers
                    ' Recurses over the text after the token through StatementEnds, so nested
                    ' statements in the arguments get their own colours; in the example above that
                    ' covers 14 up to 21.
                    HighlightDXStatements(rtb, DXLanguageInterface.EnumTokenSearch.DXTokensOnly, NextStatement.StatementStarts + NextStatement.Token.Length, NextStatement.StatementEnds + 1)
                Case DXStatement.DXStatementTypes.DXOther
                    HighlightDXStatements(rtb, DXLanguageInterface.EnumTokenSearch.DXTokensOnly, NextStatement.StatementStarts + NextStatement.Token.Length, NextStatement.StatementEnds + 1)

            End Select
            Index = NextStatement.StatementEnds + 1

        Loop
    End Sub
#End Region
    ''' <summary>
    ''' Formats a hidden copy rather than RTB itself, so the visible control receives the finished
    ''' formatting in one Rtf assignment; DetectUrls is off on the copy so link detection adds no
    ''' styling of its own.
    ''' </summary>
    Public Overridable Sub ToRichTextBox(RTB As CustomRichTextBox)
        ' The character at the top-left corner is recorded so the view can be scrolled back to it
        ' after the Rtf is replaced.
        Dim FirstCharacterVisible As Integer = RTB.GetCharIndexFromPosition(New Drawing.Point(1, 1))
        Dim originalStart = RTB.SelectionStart
        Dim originalLength = RTB.SelectionLength
        Using C As New CustomRichTextBox
            C.DetectUrls = False
            C.Rtf = RTB.Rtf

            HighlightDXStatements(C, Me.OnlyDXTokens)
            RTB.Rtf = C.Rtf
        End Using
        ' The caret is moved to the first visible character and scrolled into view before the
        ' original selection is restored, because ScrollToCaret works from SelectionStart.
        RTB.SelectionStart = FirstCharacterVisible
        RTB.ScrollToCaret()
        RTB.SelectionStart = originalStart
        RTB.SelectionLength = originalLength
    End Sub
    ''' <summary>
    ''' The base version returns Nothing, meaning no extra menu item.
    ''' </summary>
    Public Overridable Function AddCustomMenu(DXO As _BL_GenericItem_Interface) As ToolStripMenuItem
        Return Nothing
    End Function
    ''' <summary>
    ''' Hook applied by DXScriptParser.ResolveScript to each resolved statement result; the base
    ''' version returns the text unchanged.
    ''' </summary>
    Public Overridable Function Escape(StringIn As String, StringLanguage As DXLanguageBase) As String
        Return StringIn
    End Function
End Class
