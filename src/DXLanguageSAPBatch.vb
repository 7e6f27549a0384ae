''' <summary>
''' Formats SAP batch-input script lines as indented text and loads its syntax JSON from a UTF-8
''' resource. A null list gives Nothing; otherwise each ScriptLine yields one CRLF-terminated line.
''' Commands are upper-cased and indented by zero, one or two tabs for TRANSACTION, SCREEN and
''' FIELD, with arguments joined by commas. Any other or null command gives Nothing, which still
''' adds an empty line. Argument 1 is always kept, arguments 2 and 3 only when greater than the
''' empty string, and bracketed arguments are wrapped in #. So field, a, [X] becomes two tabs and
''' FIELD(a,#[X]#).
''' </summary>
Public Class DXLanguageSAPBatch
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.SAP_BatchInput.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = System.Text.Encoding.UTF8.GetString(My.Resources.SDResources.SAPBatchScriptLanguage)
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.AllTokens
    Public Shared Function ConvertToFormattedScriptLines(ScriptLines As List(Of ScriptLine)) As String
        Dim Output = ""
        If ScriptLines Is Nothing Then
            Output = Nothing
        Else

            For Each ScriptLine As ScriptLine In ScriptLines
                Dim LineOut = ConvertToFormattedScriptLine(ScriptLine.Command, ScriptLine.Argument1, ScriptLine.Argument2, ScriptLine.Argument3)
                Output += LineOut + vbCrLf
            Next

        End If
        Return Output
    End Function

    Public Shared Function ConvertToFormattedScriptLine(Command As String, Arg1 As String, Arg2 As String, Arg3 As String) As String
        Dim ArgAry As New List(Of String)
        ArgAry.Add(ConvertArgument(Arg1))
        If Arg2 > "" Then ArgAry.Add(ConvertArgument(Arg2))
        If Arg3 > "" Then ArgAry.Add(ConvertArgument(Arg3))
        If Command IsNot Nothing Then
            Command = Command.ToUpper
            Select Case Command.ToUpper
                Case "TRANSACTION"
                    Return Command.ToUpper & "(" & String.Join(",", ArgAry) & ")"
                Case "SCREEN"
                    Return vbTab & Command.ToUpper & "(" & String.Join(",", ArgAry) & ")"
                Case "FIELD"
                    Return vbTab & vbTab & Command.ToUpper & "(" & String.Join(",", ArgAry) & ")"
            End Select
        End If
        Return Nothing
    End Function

    Public Shared Function ConvertArgument(Arg As String) As String
        If Arg = "" Then
            Return Nothing
        Else
            If Arg IsNot Nothing AndAlso Arg.StartsWith("["c) AndAlso Arg.EndsWith("]"c) Then
                Dim Arg1 = "#" + Arg + "#"
                Return Arg1
            Else
                Return Arg
            End If
        End If
    End Function
End Class
