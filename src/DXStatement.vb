' Base type for statements found inside script text, plus the shared scanner that finds them.
' FindNext walks the text from a position and returns the first recognised statement as the
' matching subclass, recording its span, text, upper-cased token and arguments. Arguments are
' split by GetArguments, which relies on FindClosingChar to skip commas inside quotes or
' parentheses. When an item is supplied, the arguments are themselves resolved through
' DXScriptParser.ResolveScript before the statement runs. Each subclass's Execute then sets
' ResolutionStatus, ResultScript and ResultLanguage.
Imports DocumentFormat.OpenXml.Drawing.Charts

Public MustInherit Class DXStatement
    Public Property StatementScript As String
	''' <summary>
	''' For parenthesised and bracketed statements, StatementEnds is the index of the last character
	''' and StatementLength is StatementEnds - StatementStarts + 1. For comments, StatementEnds is
	''' the line feed itself and is excluded from the length.
	''' </summary>
	Public Property StatementStarts As Integer
	Public Property StatementEnds As Integer
	Public Property StatementLength As Integer

	Public Property Arguments As List(Of String)
	Public Property ResolutionStatus As EnumResolutionStatus = EnumResolutionStatus.UnResolved
	Public Property ResultScript As String
	Public Shared Property DefaultLanguage As DXLanguageBase = New DXLanguageGeneralTextWithDXTokens
	''' <summary>
	''' The initializer assigns the one shared DefaultLanguage object, so every statement that keeps
	''' the default refers to the same instance.
	''' </summary>
	Public Property ResultLanguage As DXLanguageBase = DefaultLanguage

	Public Property DXO As _BL_GENERICITem_BaseClass
	Public MustOverride Property Token As String
	Public MustOverride ReadOnly Property DXStatementType As DXStatementTypes

	Public MustOverride Sub Execute(ResolutionDepth As ResolutionDepth)

	''' <summary>
	''' Returns the first statement starting at or after CurrentPosition and before ParseEnds, or
	''' Nothing. A rejected candidate moves CurrentPosition just past it so the loop tries the next
	''' one.
	''' </summary>
	Public Shared Function FindNext(DXO As _BL_GENERICITem_BaseClass, ScriptFragment As String, CurrentPosition As Integer, DXLanguageOnly As Boolean, ResolutionDepth As ResolutionDepth,
				ParentLanguage As DXLanguageBase, Optional EndPosition As Integer = -1) As DXStatement
		Dim NoVB As Boolean = True
		Dim FoundAt As Integer
		If ScriptFragment Is Nothing Then Return Nothing
		Dim ParseEnds As Integer
		If EndPosition = -1 Then
			ParseEnds = ScriptFragment.Length - 1
		Else
			ParseEnds = EndPosition
		End If
		While CurrentPosition < ParseEnds
			If Not DXLanguageOnly Then
				' Skips up to the next letter, digit, "*" or "#". If none remains, FoundAt becomes
				' the text length and the check below ends the scan.
				Dim nextNonValid As Integer = ScriptFragment.Substring(CurrentPosition).TakeWhile(Function(x) Not (Char.IsLetterOrDigit(x) Or x = "*" Or x = "#")).Count
				FoundAt = CurrentPosition + nextNonValid
			ElseIf DXLanguageOnly = NoVB Then
                ' In DX-only mode, the candidate is whichever comes first, the next "#" or the
                ' next "DX": in "a DX(1) #x" it is the DX at 2.
                FoundAt = ScriptFragment.IndexOf("#", CurrentPosition, StringComparison.CurrentCulture)
				Dim FoundAtDX As Integer = ScriptFragment.IndexOf("DX", CurrentPosition, StringComparison.CurrentCulture)
				If FoundAt = -1 OrElse (FoundAtDX < FoundAt And FoundAtDX <> -1) Then FoundAt = FoundAtDX
				If FoundAt = -1 Then
					Return Nothing
				End If
            End If
            If FoundAt >= ParseEnds Then Return Nothing
			Dim StartToken As String = Strings.Left(ScriptFragment.Substring(FoundAt), 2)
			Dim tmp As Boolean = True
			' Select Case True takes the first true case, so "#[" and "##" must be tested before
			' the general "#" case.
			Select Case tmp
				Case StartToken(0) = "*"
					'' This will also resolve to normal VB comments
					Dim EndOfLine As Integer = ScriptFragment.IndexOf(String.Concat(vbLf), FoundAt + 1)
					If EndOfLine = -1 Then EndOfLine = ScriptFragment.Length
					Return New DXLangWebComment With {.DXO = DXO, .Token = "*", .StatementStarts = FoundAt, .StatementEnds = EndOfLine, .StatementLength = EndOfLine - FoundAt,
							.StatementScript = ScriptFragment.Substring(FoundAt, .StatementLength)
				}
			Case StartToken = "#["
					Dim ElmentEnd = ScriptFragment.IndexOf("]#", FoundAt + 2, StringComparison.CurrentCulture)
					If ElmentEnd = -1 Then
						CurrentPosition = FoundAt + 1
					Else
						' The length counts both delimiters: "#[Qty]#" at 0 gives ElmentEnd 5,
						' length 7, token "Qty" and StatementEnds 6.
						Dim length As Integer = ElmentEnd - FoundAt + 2
						Dim all As String = ScriptFragment.Substring(FoundAt + 2, ElmentEnd - FoundAt - 2)
						' Names longer than the limit or containing brackets or quotes are not
						' field variables, and scanning resumes one character later.
						If length > 60 OrElse all.Any(Function(x) x = "[" Or x = "]" Or x = """" Or x = "'") Then
							CurrentPosition = FoundAt + 1
						Else
							Return New DXLangDXFieldVariables With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ElmentEnd + 1, .StatementScript = ScriptFragment.Substring(FoundAt, length), .StatementLength = length, .Token = all}
						End If
					End If
				Case StartToken = "##"
					' "##name##" properties are only recognised at the two deeper resolution
					' depths; at other depths both hashes are skipped.
					If ResolutionDepth <> ResolutionDepth.ResolveVariablesAndPropertiesAsWell AndAlso ResolutionDepth <> ResolutionDepth.AllIncludingSecureProperties Then
						CurrentPosition = FoundAt + 2
						Continue While
					End If
					Dim ElmentEnd = ScriptFragment.IndexOf("##", FoundAt + 2, StringComparison.CurrentCulture)
					If ElmentEnd = -1 Then
						CurrentPosition = FoundAt + 1
					Else
						Dim length As Integer = ElmentEnd - FoundAt + 2
						Dim all As String = ScriptFragment.Substring(FoundAt + 2, ElmentEnd - FoundAt - 2)
						If length > 50 OrElse all.Any(Function(x) x = "[" Or x = "]" Or x = """" Or x = "'") Then
							CurrentPosition = FoundAt + 1
						Else
							Return New DXLangDXObjectProperty With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ElmentEnd + 1, .StatementScript = ScriptFragment.Substring(FoundAt, length), .StatementLength = length, .Token = all}
						End If
					End If

				Case StartToken(0) = "#" OrElse StartToken = "DX"
					Dim ArgumentStart As Integer = ScriptFragment.IndexOf("(", FoundAt + 1)
					If ArgumentStart = -1 Or ArgumentStart > ParseEnds Then
						CurrentPosition = FoundAt + 1
						Continue While
					End If
					' The token is the upper-cased text between the start and "(", so any space
					' before "(" fails the character check below.
					Dim FoundToken As String = ScriptFragment.Substring(FoundAt, ArgumentStart - FoundAt).ToUpper
                    If FoundToken.Length > 50 OrElse Not FoundToken.Substring(1).All(Function(x) Char.IsLetterOrDigit(x) Or x = "?" Or x = "!" Or x = "." Or x = "_") Then
                        CurrentPosition = FoundAt + 1
                        Continue While
                    End If
                    ' Matching starts at the token itself; the token's characters do not change
                    ' nesting, so the first ")" at nesting zero closes the call.
                    Dim ArgumentsEnd As Integer = FindClosingChar(ScriptFragment, FoundAt, ")")
                    If ArgumentsEnd = -1 Then
                        CurrentPosition = FoundAt + 1
						Continue While
					End If
					Dim r As DXStatement
					Select Case FoundToken.ToUpper
						Case "#DX"
							r = New DXLangDXParameter With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ArgumentsEnd, .StatementLength = ArgumentsEnd - FoundAt + 1, .Token = FoundToken}
						Case "#JSON"
							r = New DXLangDXJSON With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ArgumentsEnd, .StatementLength = ArgumentsEnd - FoundAt + 1, .Token = FoundToken}
						Case DXLangDXTranslation.DXTranslate
							r = New DXLangDXTranslation With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ArgumentsEnd, .StatementLength = ArgumentsEnd - FoundAt + 1, .Token = FoundToken}
						Case "DXAUTONUMBER"
							r = New DXLangDXAuto With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ArgumentsEnd, .StatementLength = ArgumentsEnd - FoundAt + 1, .Token = FoundToken}
						Case Else
							' Other "#" names become scriplet calls only when the item's script
							' defines that name; other "DX" names are skipped.
							If FoundToken(0) = "#" AndAlso DXO IsNot Nothing Then
                                Dim scriplet = DXLangDXScriplet.GetScripletByToken(DXO, FoundToken)
                                If scriplet IsNot Nothing Then
									r = New DXLangDXScriplet With {.DXO = DXO, .DXScriplet = scriplet, .StatementStarts = FoundAt, .StatementEnds = ArgumentsEnd, .StatementLength = ArgumentsEnd - FoundAt + 1, .Token = FoundToken}
								Else
									CurrentPosition = FoundAt + 1
									Continue While
								End If
							Else
								CurrentPosition = FoundAt + 1
								Continue While
							End If
					End Select

					r.StatementScript = ScriptFragment.Substring(FoundAt, r.StatementLength)

					' The token and "(" come before the arguments and ")" after them: "#DX(a,b)"
					' at 0 has length 8, so the substring starts at 4 with length 3, giving "a,b".
					r.Arguments = GetArguments(ScriptFragment.Substring(r.StatementStarts + r.Token.Length + 1, r.StatementLength - r.Token.Length - 2))

					If DXO IsNot Nothing Then
						For i = 0 To r.Arguments.Count - 1
							' Blank arguments are kept as they are. The others are resolved
							' recursively, so statements nested inside an argument are resolved
							' before the outer statement executes.
							If r.Arguments(i).Trim = "" Then Continue For
							r.Arguments(i) = DXScriptParser.ResolveScript(DXO, r.Arguments(i), ResolutionDepth, DefaultLanguage)
						Next
					End If
					Return r
				Case Else
					If DXLanguageOnly Then
						CurrentPosition = FoundAt + 1
					Else
						' Outside DX-only mode, any word followed by "(" is treated as a general
						' call. In "foo bar(1)" the candidates "FOO BAR", "OO BAR" and so on fail
						' the character check until "BAR" at 4 succeeds.
						Dim ArgumentStart As Integer = ScriptFragment.IndexOf("(", FoundAt + 1, StringComparison.CurrentCulture)
						' With no "(" left in range, no later call can match, so the whole scan
						' stops.
						If ArgumentStart = -1 Or ArgumentStart > ParseEnds Then Exit While
						Dim FoundToken As String = ScriptFragment.Substring(FoundAt, ArgumentStart - FoundAt).ToUpper
						If Not FoundToken.Substring(1).All(Function(x) Char.IsLetterOrDigit(x) Or x = "?") Then
							CurrentPosition = FoundAt + 1
						Else
							Dim ArgumentsEnd As Integer = FindClosingChar(ScriptFragment, FoundAt, ")")
							If ArgumentsEnd = -1 Then
								Return Nothing
							Else
								Dim r As DXStatement = New DXLangOther With {.DXO = DXO, .StatementStarts = FoundAt, .StatementEnds = ArgumentsEnd, .StatementLength = ArgumentsEnd - FoundAt + 1, .Token = FoundToken}
								r.StatementScript = ScriptFragment.Substring(FoundAt, r.StatementLength)
								r.Arguments = GetArguments(ScriptFragment.Substring(r.StatementStarts + r.Token.Length + 1, r.StatementLength - r.Token.Length - 2))
                                If DXO IsNot Nothing Then
                                    For i = 0 To r.Arguments.Count - 1
                                        r.Arguments(i) = DXScriptParser.ResolveScript(DXO, r.Arguments(i), ResolutionDepth, DefaultLanguage)
                                    Next
                                End If
                                Return r

                            End If
                        End If
                    End If
            End Select
		End While
		Return Nothing
	End Function

	''' <summary>
	''' Returns one past the index of the matching character: for "x(a)b" from 0, looking for "b",
	''' it returns 5. It returns -1 at a line break, at an unmatched ")" or when nothing is found.
	''' </summary>
	Public Shared Function FindTokenStart(ScriptFragment As String, start As Integer, ClosingCharacter As Char) As Integer
		Dim NestLevel As Integer = 0
		Dim InQuote As Boolean = False
		Dim cp As Integer = start + 1
		For Each c As Char In ScriptFragment.Skip(start + 1)
			cp += 1
			If c = vbCrLf Or c = vbCr Or c = vbLf Then Return -1
			If c = """" Then InQuote = Not InQuote
			If InQuote Then Continue For
			If c = "(" Then
				NestLevel += 1
			End If
			If c = ")" Then
				NestLevel -= 1
				If NestLevel < 0 Then Return -1
			End If
			If NestLevel = 0 And c = ClosingCharacter Then
				Return cp
			End If
		Next
		Return -1
	End Function
	''' <summary>
	''' Returns the index of the first ClosingCharacter found at nesting zero and outside quotes,
	''' counting from start inclusive. For "#F(a,(b),c)" from 0 with ")", it returns 10. An extra
	''' ")" or no match gives -1.
	''' </summary>
	Public Shared Function FindClosingChar(ScriptFragment As String, start As Integer, ClosingCharacter As Char) As Integer
		Dim NestLevel As Integer = 0
		Dim InQuote As Boolean = False
		Dim cp As Integer = start
		While cp < ScriptFragment.Length
			Dim c = ScriptFragment(cp)

			If c = """" Then
				If InQuote Then
					' Handle escaped double-quotes
					If cp <= ScriptFragment.Length - 2 AndAlso ScriptFragment.Substring(cp, 2) = """""""" Then
						cp += 2 ' Skip over both quotes
						Continue While
					End If
					InQuote = Not InQuote
				Else
					InQuote = Not InQuote
				End If
			End If

			If Not InQuote Then
				If c = "(" Then
					NestLevel += 1
				ElseIf c = ")" Then
					NestLevel -= 1
					If NestLevel < 0 Then Return -1
				End If

				If NestLevel = 0 AndAlso c = ClosingCharacter Then
					Return cp
				End If
			End If

			cp += 1
		End While
		Return -1
	End Function

	''' <summary>
	''' Splits on top-level commas only: "a, (b,c), "x,y"" yields three pieces. An empty fragment
	''' still yields one element.
	''' </summary>
	Public Shared Function GetArguments(TextFragment As String) As List(Of String)
		Dim r As List(Of String) = New List(Of String)
		Dim p As Integer = 0
		While True
			Dim esp As Integer = FindClosingChar(TextFragment, p, ",")
			If esp = -1 Then
				Dim t = TextFragment.Substring(p, TextFragment.Length - p).Trim
				r.Add(DXC.UnQuote(t, """"))
				Exit While
			Else
				Dim t = TextFragment.Substring(p, esp - p).Trim
				r.Add(DXC.UnQuote(t, """"))
				p = esp + 1
			End If
		End While
		Return r
	End Function

    ''' <summary>
    ''' Removes one pair of enclosing quotes after trimming and collapses doubled quotes, so "a""b"
    ''' in quotes becomes a"b. Unquoted input comes back untrimmed.
    ''' </summary>
    Public Shared Function UnQuote(ISTR As String, Optional QuoteType As String = """") As String

        Dim t = ISTR.Trim
        If t.StartsWith(QuoteType) And t.EndsWith(QuoteType) Then
            Return t.Substring(1, t.Length - 2).Replace(QuoteType & QuoteType, QuoteType)
		Else
			Return ISTR
		End If
	End Function

    ''' <summary>
    ''' Input that is already enclosed in the quote after trimming is returned unchanged; otherwise
    ''' abc becomes "abc".
    ''' </summary>
    Public Shared Function Quote(ISTR As String, Optional QuoteType As String = """") As String

        Dim t = ISTR.Trim
        If t.StartsWith(QuoteType) And t.EndsWith(QuoteType) Then
            Return ISTR
        Else
            Return QuoteType & ISTR & QuoteType
        End If
    End Function

    Public Enum DXStatementTypes As Integer
        DXStaticScriptResolvers = 0
        DXRunTimeScriptResolvers = 1
        DXComments = 2
        DXOther = 3
    End Enum

    ''' <summary>
    ''' New statements start as UnResolved.
    ''' </summary>
    Public Enum EnumResolutionStatus As Integer
        Final = 10
        OK = 20
        UnResolved = 30
        Failed = 40
        SoftFailed = 50
    End Enum

    Public Enum ResolutionDepth As Integer
        DXStatementsOnly = 0
        ResolveVariablesAndPropertiesAsWell = 1
        AllIncludingSecureProperties = 2
    End Enum
End Class
