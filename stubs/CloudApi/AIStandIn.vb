' STAND-IN: this is not a language model. The /AI route of the cloud API forwards the program's
' ApiAIRequest (Prompt, Options.System, ModelId, ConversationId, ...) to a model service that
' cannot be had here. This plain stand-in answers at once with a fixed sentence built from the
' prompt, in the shape the caller deserializes: the system text carries the caller's schema
' (AIAutomation.GenerateJsonSchema, e.g. {"Answer": "string"}); every string field of it gets the
' sentence, numbers 0, booleans false, arrays [] and objects {}. Without a schema the answer is
' {"Answer": sentence}.
Imports System.Text.Json.Nodes

Public Module AIStandIn

    Private ReadOnly TypeNames As String() = {"string", "integer", "number", "boolean", "array", "object"}

    Public Function Answer(request As JsonObject) As JsonObject
        Dim prompt = If(GetText(request, "Prompt"), "")
        Dim options = TryCast(GetNode(request, "Options"), JsonObject)
        Dim schema = FindSchema(GetText(options, "System"))
        Dim shortPrompt = prompt.Trim()
        If shortPrompt.Length > 200 Then shortPrompt = shortPrompt.Substring(0, 200) & "..."
        Dim sentence = $"Stand-in answer (no model service here) to a prompt of {prompt.Length} characters: {shortPrompt}"

        Dim result As New JsonObject
        If schema Is Nothing Then
            result("Answer") = JsonValue.Create(sentence)
            Return result
        End If
        For Each field In schema
            Select Case AsText(field.Value)
                Case "string" : result(field.Key) = JsonValue.Create(sentence)
                Case "integer", "number" : result(field.Key) = JsonValue.Create(0)
                Case "boolean" : result(field.Key) = JsonValue.Create(False)
                Case "array" : result(field.Key) = New JsonArray()
                Case Else : result(field.Key) = New JsonObject()
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' The first {...} in the text whose members all name a JSON type, or Nothing.
    ''' </summary>
    Private Function FindSchema(text As String) As JsonObject
        If String.IsNullOrEmpty(text) Then Return Nothing
        Dim start = text.IndexOf("{"c)
        While start >= 0
            Dim finish = text.IndexOf("}"c, start)
            If finish < 0 Then Exit While
            Try
                Dim candidate = TryCast(JsonNode.Parse(text.Substring(start, finish - start + 1)), JsonObject)
                If candidate IsNot Nothing AndAlso candidate.Count > 0 AndAlso candidate.All(Function(p) TypeNames.Contains(AsText(p.Value))) Then Return candidate
            Catch ex As Exception
            End Try
            start = text.IndexOf("{"c, start + 1)
        End While
        Return Nothing
    End Function

End Module
