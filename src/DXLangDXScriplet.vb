
''' <summary>
''' Resolves a call to a named scriplet stored in the item's script. Execute picks the scriplet's
''' language from the registered list by name, or falls back to a general text language with a
''' warning. It then either runs the scriplet text as a SELECT against the item's data connection or
''' substitutes the call's arguments into it, leaving the outcome in ResultScript and
''' ResolutionStatus.
''' </summary>
Public Class DXLangDXScriplet
    Inherits DXStatement
	Public Overrides Property Token As String = "#()"
	Public Overrides ReadOnly Property DXStatementType As DXStatementTypes = DXStatementTypes.DXStaticScriptResolvers
	Public Property DXScriplet As DXScriplet
	''' <summary>
	''' Returns Nothing when there is no item; otherwise returns the first scriplet whose NameToken
	''' matches FindToken after both are upper-cased, so "#total" finds "#TOTAL".
	''' </summary>
	Public Shared Function GetScripletByToken(DXO As _BL_GENERICITem_BaseClass, FindToken As String) As DXScriplet
		If DXO Is Nothing Then Return Nothing
        Return DXO.MyScript.Scriplets.Find(Function(x) x.NameToken.ToUpper = FindToken.ToUpper)
    End Function

    Public Overrides Sub Execute(ResolutionDepth As ResolutionDepth)

        If DXO.MyScript.Scriplets Is Nothing Then
			ResolutionStatus = EnumResolutionStatus.Failed
			Exit Sub
		End If
		' FindNext already supplies the scriplet, so the lookup by Token only runs for statements
		' built without one.
		If DXScriplet Is Nothing Then DXScriplet = GetScripletByToken(DXO, Token)
		If DXScriplet Is Nothing Then
			ResolutionStatus = EnumResolutionStatus.Failed
			Exit Sub
		End If

		Dim ArgCount As Integer = 0
		ResultScript = DXC.NZ(DXScriplet.Scriplet, "")

		ResultLanguage = BririNia.DXScriplet.DXScripletLanguages.Find(Function(x) x.Name = DXScriplet.ScriptLanguage)
        If ResultLanguage Is Nothing Then
            DXO.DXstatus.Add(C_Message.Level.xWarning, "Unkonwn Language " & DXScriplet.ScriptLanguage & ". Defaulting to text.", C_Message.InteractionLevel.TechnicalSilent)
            ResultLanguage = New DXLanguageGeneralTextWithDXTokens
        End If

        If DXScriplet.ScriptLanguage = DXLanguageInterface.EnumAllDXLanguages.Executed_SQL_Expression.ToString Then
            Try
				' The async query is waited on synchronously, and arguments are not substituted in
				' this branch; any exception is logged and marks the statement Failed.
				ResultScript = DXC.NZ(Task.Run(Async Function() Await DXO.MyScript.MyIntDataConn.GetSingleValueFromDB(DXO, "Select " & ResultScript)).GetAwaiter.GetResult(), "")
			Catch ex As Exception
                DXO.DXstatus.Add(C_Message.Level.xError, $"Executed SQL Scriplet {DXScriplet.NameToken} Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
                ResolutionStatus = EnumResolutionStatus.Failed
				Exit Sub
			End Try
		Else
			For Each argument In Arguments
				ArgCount += 1
				' Placeholders are numbered from 1 in argument order: with arguments A and B, "Sum
				' &1 and &2" becomes "Sum A and B".
				ResultScript = ResultScript.Replace("&" & ArgCount, argument)
			Next
		End If
		ResolutionStatus = EnumResolutionStatus.OK

	End Sub
End Class
