' Manages scriplets, named script snippets kept in a project's Scriplets list, and the resolver
' that expands DX statements inside a script. A scriplet is identified by the part of its name
' before "(", which AddToLibrary uses to detect duplicates; Check validates the fields and Copy
' clones the content under a new name. The shared language list is built by reflection and
' searched by name. ResolveScript repeatedly finds the next DX statement, executes it and splices
' its escaped result back into the text, recursing when a result needs further resolving.
Imports System.ServiceModel.Description
Public Class DXScriplet

    Public Sub New()

    End Sub
    Property Name As String
    ReadOnly Property NameToken As String
        Get
            ' Example: "#Sum(a,b)" gives "#Sum"; a name without "(" is returned whole, and Nothing
            ' stays Nothing.
            Return Name?.Split("("c)(0)
        End Get
    End Property
    Property Scriplet As String

    Property Area As String
    Property ScriptLanguage As String
    Property Documentation As String

    Public Enum EnumApplications
        SF_Employee_Central
        SAP_Payroll
        SF_Recruiting
        SF_Learning
        SF_Onboarding
        General
    End Enum


    ReadOnly Property IsStandard As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Built once for the type: every class implementing DXLanguageInterface is instantiated and
    ''' must derive from DXLanguageBase for the cast to succeed.
    ''' </summary>
    Public Shared ReadOnly Property DXScripletLanguages As List(Of DXLanguageBase) = BL_Reflection.FindClassesImplementedInterface(Of DXLanguageInterface).Select(Function(x) CType(BL_Reflection.Instantiate(x), DXLanguageBase)).ToList
    Public Shared ReadOnly Property DXScripletApplications As List(Of String) = [Enum].GetNames(GetType(EnumApplications)).ToList

    Public Enum LibraryAddResult
        OK
        OKAlreadyExists
        OKExistsButOverWritten
        ErrorAlreadyExists
        ErrorScripletIncorrect
    End Enum
    ''' <summary>
    ''' Returns the first problem found, or Nothing when the scriplet is valid; name problems are
    ''' errors, while missing area, language or body are warnings, checked in that order. Name is
    ''' trimmed in place once it passes the first check, so " #Get(x) " becomes "#Get(x)".
    ''' </summary>
    Function Check() As C_Message
        If Name Is Nothing OrElse Name.Trim = "" OrElse Not Name.Trim.StartsWith("#") Then Return New C_Message With {.Severity = C_Message.Level.xError, .MessageText = "Invalid Name", .TechnicalDetail = $"Scriplet {Name}"}
        Name = Name.Trim
        ' The name must end with ")" and contain "(" somewhere, so "#Get()" passes but "#Get"
        ' fails.
        If Not Name.EndsWith(")") OrElse Not Name.Contains("(") Then Return New C_Message With {.Severity = C_Message.Level.xError, .MessageText = "Missing Parenthesis in Scriplet Name", .TechnicalDetail = $"Scriplet {Name}"}
        Dim PRM As Boolean = True
        If PRM = IsNothing(Area) OrElse Area.Trim = "" Then Return New C_Message With {.Severity = C_Message.Level.xWarning, .MessageText = "Missing Functional Area", .TechnicalDetail = $"Scriplet {Name}"}
        If PRM = IsNothing(ScriptLanguage) OrElse ScriptLanguage.Trim = "" Then Return New C_Message With {.Severity = C_Message.Level.xWarning, .MessageText = "Missing ScriptLanguage", .TechnicalDetail = $"Scriplet {Name}"}
        If PRM = IsNothing(Scriplet) OrElse Scriplet.Trim = "" Then Return New C_Message With {.Severity = C_Message.Level.xWarning, .MessageText = "Missing Scriplet Body", .TechnicalDetail = $"Scriplet {Name}"}

        Return Nothing
    End Function

    ''' <summary>
    ''' The name comes from newName, not Source, so a copy made without one has a Nothing name and
    ''' fails Check until renamed.
    ''' </summary>
    Shared Function Copy(Source As DXScriplet, Optional newName As String = Nothing) As DXScriplet
        Dim NewScriplet As New DXScriplet() With {
            .Name = newName,
            .Scriplet = Source.Scriplet,
            .Area = Source.Area,
            .Documentation = Source.Documentation,
            .ScriptLanguage = Source.ScriptLanguage
            }
        Return NewScriplet
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As DXScriplet = obj
        ' All five fields must match; the VB string = operator treats Nothing and an empty string
        ' as equal.
        Return other.Name = Name And other.Scriplet = Scriplet And other.ScriptLanguage = ScriptLanguage And other.Area = Area And other.Documentation = Documentation
    End Function
    ''' <summary>
    ''' Matches by NameToken, so "#A(x)" and "#A(y)" count as the same scriplet; an overwrite
    ''' replaces it at the same index so list order is kept, an identical entry gives
    ''' OKAlreadyExists without change, and without OverWrite any match is an error.
    ''' </summary>
    Function AddToLibrary(DXScript As BL_Project, StandardLibrary As Boolean, OverWrite As Boolean) As LibraryAddResult

        Dim MyScriptlets = DXScript.Scriplets
        Dim MyScriplet = MyScriptlets.Find(Function(x) x.NameToken = NameToken)
        If MyScriplet Is Nothing Then
            MyScriptlets.Add(Me)
            Return LibraryAddResult.OK
        End If
        If OverWrite Then
            If Not Equals(MyScriplet) Then
                MyScriptlets(MyScriptlets.IndexOf(MyScriplet)) = Me
                Return LibraryAddResult.OKExistsButOverWritten
            Else
                Return LibraryAddResult.OKAlreadyExists
            End If
        Else
            Return LibraryAddResult.ErrorAlreadyExists
        End If

    End Function


    Shared Sub DownloadMyStandardScriplets(DXScript As BL_Project)
    End Sub

    Shared Function GetLanguageBasedOnName(DXLName As String) As DXLanguageBase
        Return DXScripletLanguages.Find(Function(x) x.Name = DXLName)
    End Function
    ''' <summary>
    ''' Stored-procedure scriplets are added to the database one at a time, each awaited before the
    ''' next; the result is True whenever no exception escapes.
    ''' </summary>
    Shared Async Function FinalizeScripletsBeforeUse(dxscript As BL_Project) As Threading.Tasks.Task(Of Boolean)
        For Each ScripletItem In dxscript.Scriplets
            If ScripletItem.ScriptLanguage = DXLanguageInterface.EnumAllDXLanguages.StoredProcedure.ToString Then Await DXLanguageSQLStoredProcedures.AddStoredProceduresToDatabase(dxscript, ScripletItem)
        Next
        Return True
    End Function
End Class
Public Class DXScriptParser
    ''' <summary>
    ''' Returns the fully resolved script, the input unchanged when it holds no statements, or
    ''' Nothing after any failure, which is logged to DXObject's status or to the global DX status.
    ''' </summary>
    Public Shared Function ResolveScript(DXObject As _BL_GENERICITem_BaseClass, FT As String, ResolutionDepth As DXStatement.ResolutionDepth, MyLanguage As DXLanguageBase) As String
        Dim Index = 0
        Dim ScriptIn = FT
        If ScriptIn Is Nothing Then Return Nothing
        Try
            Do
                Dim NextStatement = DXStatement.FindNext(DXObject, ScriptIn, Index, True, ResolutionDepth, MyLanguage, -1)
                If NextStatement Is Nothing Then Return ScriptIn
                NextStatement.ResultLanguage = MyLanguage
                NextStatement.Execute(ResolutionDepth)
                Select Case NextStatement.ResolutionStatus
                    Case DXStatement.EnumResolutionStatus.Failed
                        DXObject.DXstatus.Add(C_Message.Level.xError, $"Failed to Resolve Script for {NextStatement.StatementScript}", C_Message.InteractionLevel.TechnicalSilent)
                        Return Nothing
                    Case DXStatement.EnumResolutionStatus.UnResolved
                        ' Unresolved statements stay in the text and scanning resumes just after
                        ' them.
                        Index = NextStatement.StatementEnds + 1
                    Case DXStatement.EnumResolutionStatus.Final
                        Dim EscapedFinal = MyLanguage.Escape(NZ(NextStatement.ResultScript, ""), NextStatement.ResultLanguage)
                        ' Example: a 10-character statement at 5 with final result "abc" is
                        ' replaced by "abc" and scanning resumes at 8, so inserted text is never
                        ' rescanned.
                        ScriptIn = ScriptIn.Remove(NextStatement.StatementStarts, NextStatement.StatementLength).Insert(NextStatement.StatementStarts, EscapedFinal)
                        Index = NextStatement.StatementStarts + EscapedFinal.Length
                    Case DXStatement.EnumResolutionStatus.OK
                        ' OK means the result may itself contain statements, so it is resolved
                        ' recursively in its own result language before being escaped and spliced;
                        ' a nested failure returns Nothing here as well.
                        Dim ResolvedScriptStatement = ResolveScript(DXObject, NextStatement.ResultScript, ResolutionDepth, NextStatement.ResultLanguage)
                        If ResolvedScriptStatement Is Nothing Then Return Nothing
                        Dim EscapedResolved = MyLanguage.Escape(NZ(ResolvedScriptStatement, ""), NextStatement.ResultLanguage)
                        ScriptIn = ScriptIn.Remove(NextStatement.StatementStarts, NextStatement.StatementLength).Insert(NextStatement.StatementStarts, EscapedResolved)
                        Index = NextStatement.StatementStarts + EscapedResolved.Length
                End Select
            Loop
        Catch ex As Exception
            If DXObject IsNot Nothing Then
                DXObject.DXstatus.Add(C_Message.Level.xError, $"DX Statement or Constant could not be resolved", ex, C_Message.InteractionLevel.TechnicalSilent)
            Else
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, $"DX Statement or Constant could not be resolved", ex, C_Message.InteractionLevel.TechnicalSilent)
            End If
        End Try
        Return Nothing

    End Function
End Class
Public Class DXLangDXAuto
    Inherits DXStatement
    Public Const DXAUTO = "DXAUTONUMBER"
    Public Overrides Property Token As String = DXAUTO
    Public Overrides ReadOnly Property DXStatementType As DXStatement.DXStatementTypes = DXStatementTypes.DXRunTimeScriptResolvers
    Public Overrides Sub Execute(ResolutionDepth As DXStatement.ResolutionDepth)
        ' With no argument, rows are numbered in no particular order; with a column such as Dept,
        ' numbering restarts for each Dept value. Status OK makes ResolveScript resolve the
        ' generated SQL again before inserting it.
        If Arguments(0) = "" Then
            ResultScript = $"( ROW_NUMBER() OVER( order by (select NULL)) )"
            ResolutionStatus = EnumResolutionStatus.OK
        ElseIf Arguments(0) <> "" Then
            ResultScript = $"(ROW_NUMBER() OVER( PARTITION BY {Arguments(0)} order by {Arguments(0)}) )"
            ResolutionStatus = EnumResolutionStatus.OK
        Else
            ResolutionStatus = EnumResolutionStatus.Failed
        End If
    End Sub
End Class
