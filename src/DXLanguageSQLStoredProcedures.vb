Public Class DXLanguageSQLStoredProcedures
    Inherits DXLanguageBase

    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.StoredProcedure.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = My.Resources.SDResources.SQLLanguage
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly

    Public Shared Async Function AddStoredProceduresToDatabase(DXScript As BL_Project, DXScriplet As DXScriplet) As Task(Of Boolean)
        Try

            ' The scriplet text is appended to "CREATE OR ALTER FUNCTION ", so it must begin with
            ' the function name and carry the full definition. Running it again replaces the
            ' function rather than failing.
            Await DXScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(DXScript, "CREATE OR ALTER FUNCTION " & DXScriplet.Scriplet)
        Catch ex As Exception
            ' Failures are only logged as a silent technical warning and are not rethrown.
            DXScript.DXstatus.Add(C_Message.Level.xWarning, "Unable to add Stored Procedure Scriplet", ex, C_Message.InteractionLevel.TechnicalSilent)
        End Try


        ' The caller gets True on both paths, so success can only be judged from DXstatus.
        Return True
    End Function
End Class
