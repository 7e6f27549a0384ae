''' <summary>
''' Builds a request to an AI service from text prompt files and turns the model's JSON reply into
''' an object of a caller-chosen type. CallAI loads a task prompt and a shared system prompt from
''' the prompts folder under the application base directory, and it fills the task prompt's ##key##
''' placeholders. It also puts the property listing from GenerateJsonSchema into the system prompt,
''' so the model knows which fields to return. The request goes through SSAPI.CallAIAsync, and the
''' nested classes describe the request, options and response passed to that call.
''' </summary>
Public Class AIAutomation

    Public Shared Function GetPromptFromPromptLibrary(ByVal promptId As String) As String
        Dim promptsDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DX_BL\SmartData Local (DX)\Steps\AI\Prompts")
        Dim filePath As String = IO.Path.Combine(promptsDir, promptId & ".txt")

        ' A missing file throws here. Inside CallAI that exception is caught and logged, so the
        ' caller just receives Nothing.
        If Not IO.File.Exists(filePath) Then
            Throw New IO.FileNotFoundException("AI prompt file not found: " & filePath)
        End If

        Return IO.File.ReadAllText(filePath)

    End Function

    ''' <summary>
    ''' The output is a flat map of property names to type words rather than a full JSON Schema
    ''' document. For example, AIResponseObjectSimpleMessage gives { "Answer": "string" }. Nested
    ''' types are not expanded, and a type with no public properties gives only the braces.
    ''' </summary>
    Public Shared Function GenerateJsonSchema(Of T As New)() As String
        Dim type As Type = GetType(T)
        Dim sb As New Text.StringBuilder()

        sb.AppendLine("{")

        Dim properties = type.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
        For i As Integer = 0 To properties.Length - 1
            Dim prop = properties(i)
            Dim jsonType = GetJsonType(prop.PropertyType)
            sb.Append($"  ""{prop.Name}"": ""{jsonType}""")
            ' Only the last property omits the trailing comma, which keeps the listing valid JSON.
            If i < properties.Length - 1 Then
                sb.AppendLine(",")
            Else
                sb.AppendLine()
            End If
        Next

        sb.Append("}"c)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The order of the checks matters: String is a class, so it must be tested before IsClass.
    ''' Value types not listed here, such as enums, DateTime or Nullable(Of Integer), fall through
    ''' to "string".
    ''' </summary>
    Private Shared Function GetJsonType(ByVal t As Type) As String
        If t = GetType(String) Then
            Return "string"
        ElseIf t = GetType(Integer) OrElse t = GetType(Long) OrElse t = GetType(Short) Then
            Return "integer"
        ElseIf t = GetType(Double) OrElse t = GetType(Single) OrElse t = GetType(Decimal) Then
            Return "number"
        ElseIf t = GetType(Boolean) Then
            Return "boolean"
        ElseIf t.IsArray OrElse (t.IsGenericType AndAlso t.GetGenericTypeDefinition() = GetType(List(Of ))) Then
            Return "array"
        ElseIf t.IsClass Then
            Return "object" ' Nested object
        Else
            Return "string" ' Default fallback
        End If
    End Function

    Public Class ApiAIResponse
        Public Property Ok As Boolean
        Public Property ConversationId As String
        Public Property Raw_Text As String
        Public Property myError As String

    End Class

    Public Class AIResponseObjectSimpleMessage
        Public Property Answer As String
    End Class

    Public Class AIOptions
        Public Property System As String
        Public Property MaxTokens As Int32 = 1000
        Public Property Temperature As Double = 0.7
        ''' <summary>
        ''' Nucleus Sampling - an alternative to temperature for controlling randomness Value between 0 and 1, where lower values make the output more focused and deterministic. Can be used instead of or in combination with temperature
        ''' </summary>
        ''' <returns></returns>
        Public Property topP As Int32

    End Class

    Public Class ApiAIRequest


        Public Property RestrictionCategory As enumRestrictionCategory
        Public Property RestrictionGroup As String ' "S14,S18,S05,S06,S20,S15"
        Public Property UserRole As String 'SmartData_User
        Public Property Prompt As String
        Public Property ModelId As String = "us.anthropic.claude-3-5-sonnet-20240620-v1:0"
        Public Property Options As AIOptions
        Public Property ConversationId As String
        Public Overrides Function ToString() As String
            Return DXJSON.MSerialize(Me)
        End Function


    End Class
    Public Enum enumRestrictionCategory
        GeneralPublic = 1
        InternalGeneral = 2
        ConfidentialRestricted = 3
        HighlyRestricted = 4
    End Enum


    Private Class PromptEntry
        Public Property PromptId As String
        Public Property PromptText As String
    End Class

    Public Shared Async Function CallAI(Of T As New)(SSobjKey As SSObjectKey, PromptId As String, ByVal Tokens As Dictionary(Of String, String)) As Task(Of T)

        Dim ret As New ApiAIResponse
        Try

            Dim CompletePrompt = GetPromptFromPromptLibrary(PromptId)
            Dim systemPrompt = GetPromptFromPromptLibrary("SmartDataSystemPrompt")
            ' Matching ignores case. Placeholders with no matching key stay in the prompt
            ' unchanged, and a Nothing dictionary throws, which ends in the catch below.
            For Each kv In Tokens
                CompletePrompt = CompletePrompt.Replace($"##{kv.Key}##", kv.Value, StringComparison.InvariantCultureIgnoreCase)
            Next
            Dim result As New T

            Dim ApiReq As New ApiAIRequest() With {.Prompt = CompletePrompt}
            ' A fresh id on every call means no conversation context carries over between calls.
            ApiReq.ConversationId = Guid.NewGuid.ToString

            ' MaxTokens and Temperature keep their defaults of 1000 and 0.7, because only System
            ' is set here.
            ApiReq.Options = New AIOptions With {
                .System = systemPrompt.Replace("##SCHEMA##", GenerateJsonSchema(Of T), StringComparison.InvariantCultureIgnoreCase)
            }
            ret = Await SSAPI.CallAIAsync(SSobjKey, ApiReq)
            ' When Ok is false, control falls through to Return Nothing without logging, and
            ' myError is not read.
            If ret.Ok Then
                Dim jsonContent As String = ret.Raw_Text

                ' Handle double-encoded JSON (when the entire response is a JSON string)
                If jsonContent.Trim().StartsWith(""""c) Then
                    jsonContent = System.Text.Json.JsonSerializer.Deserialize(Of String)(jsonContent)
                End If

                result = DXJSON.MDeserialize(Of T)(jsonContent)

                Return result

            End If
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Error calling AI API", ex, C_Message.InteractionLevel.TechnicalSilent)

        End Try
        ' For a class T this is a null reference. For a structure T it is the default value, so a
        ' failure cannot be told apart from an empty result.
        Return Nothing
    End Function


End Class
