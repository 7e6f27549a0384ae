''' <summary>
''' ToString renders a script step as one readable line, using its indentation to show nesting:
''' "Transaction" has none, "  Screen" has two spaces, check commands three and field actions four.
''' It returns fixed markers for a missing or unknown command. It then appends all three arguments
''' with spaces, so CLICK with Argument1 "OK" gives "    CLICK OK  ".
''' </summary>
Public Class ScriptLine
    Public Property Command As String
    Public Property Argument1 As String
    Public Property Argument2 As String
    Public Property Argument3 As String


    Public Overrides Function ToString() As String
        If Command Is Nothing Then Return "<Command is missing>"

        Select Case Command
            Case "TRANSACTION"
                ToString = "Transaction"
            Case "URL"
                ToString = "URL"
            Case "SCREEN"
                ToString = "  Screen"
            Case "CHECKTITLE", "CHECKTAG", "CHECKFIELD"
                ToString = "   " & Command
            Case "FIELD", "GETFIELD", "CLICK", "SELECTVALUE"
                ToString = "    " & Command
            Case Else
                Return "*Incorrect Script Command"
        End Select

        ToString = ToString & " " & Argument1 & " " & Argument2 & " " & Argument3
    End Function
End Class
