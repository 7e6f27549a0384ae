Public Class DXLanguageSQLStoredProcedures
    Inherits DXLanguageBase

    Public Overrides ReadOnly Property Name As String = DXLanguageInterface.EnumAllDXLanguages.StoredProcedure.ToString
    Public Overrides ReadOnly Property LanguageSyntaxJSON As String = My.Resources.SDResources.SQLLanguage
    Public Overrides ReadOnly Property OnlyDXTokens As DXLanguageInterface.EnumTokenSearch = DXLanguageInterface.EnumTokenSearch.DXTokensOnly

    Public Shared Async Function AddStoredProceduresToDatabase(DXScript As BL_Project, DXScriplet As DXScriplet) As Task(Of Boolean)
        Try

            ' The scriplet text is appended to "CREATE OR ALTER PROCEDURE ", so it must begin with
            ' the procedure name and carry the full definition. Running it again replaces the
            ' procedure rather than failing.
            If Not Await DXScript.MyIntDataConn.RunSQLCommandNonQueryOnDB(DXScript, "CREATE OR ALTER PROCEDURE " & DXScriplet.Scriplet) Then Return False
        Catch ex As Exception
            ' Failures are logged as a silent technical warning and reported by returning False.
            DXScript.DXstatus.Add(C_Message.Level.xWarning, "Unable to add Stored Procedure Scriplet", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try


        ' The caller gets True only when the definition was accepted.
        Return True
    End Function
End Class
