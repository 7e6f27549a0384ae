' Part of the stand-in for the program's cloud API: one HTTP answer.
Imports System.Text
Imports System.Text.Json.Nodes

Public Class Reply
    Public Property StatusCode As Integer
    Public Property ContentType As String
    Public Property Body As Byte()

    Public Shared Function Json(status As Integer, node As JsonNode) As Reply
        Return New Reply With {.StatusCode = status, .ContentType = "application/json", .Body = Encoding.UTF8.GetBytes(ToJson(node))}
    End Function

    ''' <summary>
    ''' {"message": text}, the gateway's form for errors; the program looks for phrases such as
    ''' "The conditional request failed" in it.
    ''' </summary>
    Public Shared Function Message(status As Integer, text As String) As Reply
        Return Json(status, New JsonObject From {{"message", JsonValue.Create(text)}})
    End Function

    Public Shared Function Items(list As IEnumerable(Of JsonObject)) As Reply
        Dim array As New JsonArray(list.Select(Function(x) CType(x, JsonNode)).ToArray())
        Return Json(200, New JsonObject From {{"Items", array}, {"Count", JsonValue.Create(array.Count)}})
    End Function
End Class
