Public Class DXLanguageSQLExpression
    Inherits DXLanguageBase
    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.SQL_Expression.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = My.Resources.SDResources.SQLLanguage
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly

    ''' <summary>
    ''' Only General text has its single quotes doubled. JSON and everything else pass through
    ''' unchanged.
    ''' </summary>
    Public Overrides Function Escape(StringIn As String, StringLanguage As DXLanguageBase) As String
        Select Case True
            Case TypeOf StringLanguage Is DXLanguageGeneralTextWithDXTokens
                Return NZ(EscapeSQL(StringIn), "")
            Case TypeOf StringLanguage Is DXLanguageJSON
                Return StringIn
            Case Else
                Return StringIn
        End Select
    End Function
    ''' <summary>
    ''' O'Neil becomes O''Neil, and Nothing gives "". No return type is declared, so the result is
    ''' typed Object.
    ''' </summary>
    Shared Function EscapeSQL(UnescapedSQL As String)
        Return NZ(UnescapedSQL, "").Replace("'", "''")
    End Function
    Public Overrides Function AddCustomMenu(DXO As _BL_GenericItem_Interface) As ToolStripMenuItem
        Return MyBase.AddCustomMenu(DXO)

    End Function

    Shared Function EscapeJSON(DXScript As BL_Project, UnescapedJSON As String)
        Dim params As New List(Of KeyValuePair(Of String, String))
        params.Add(New KeyValuePair(Of String, String)("@INPUT", UnescapedJSON))
        Dim output = NZ(Task.Run(Async Function() Await DXScript.MyIntDataConn.RunSQLCommandForObject(Nothing, "SELECT STRING_ESCAPE(@INPUT, 'json')", params)).GetAwaiter.GetResult(), "")
        Return output
    End Function
End Class
