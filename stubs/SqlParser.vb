' Stand-in for Microsoft.SqlServer.Management.SqlParser (namespace Microsoft.SqlServer.Management.SqlParser.Parser):
' the T-SQL syntax check. The parsing is done by Microsoft.SqlServer.TransactSql.ScriptDom.
' Only the members the program calls.
Imports System.IO
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Namespace Microsoft.SqlServer.Management.SqlParser.Parser

    Public NotInheritable Class Parser

        ''' <summary>
        ''' Parses T-SQL and returns its syntax errors (none for valid SQL).
        ''' </summary>
        Public Shared Function Parse(sql As String) As ParseResult
            Dim errors As IList(Of ParseError) = Nothing
            Using reader As New StringReader(sql)
                Call New TSql160Parser(True).Parse(reader, errors)
            End Using
            Return New ParseResult(errors.Select(Function(e) New [Error](e.Message)).ToList)
        End Function

    End Class

    Public Class ParseResult

        Public ReadOnly Property Errors As List(Of [Error])

        Friend Sub New(errors As List(Of [Error]))
            Me.Errors = errors
        End Sub

    End Class

    Public Class [Error]

        Public ReadOnly Property Message As String

        Friend Sub New(message As String)
            Me.Message = message
        End Sub

    End Class

End Namespace
