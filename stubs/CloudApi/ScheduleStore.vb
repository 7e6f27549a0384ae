' Part of the stand-in for the program's cloud API: the scheduler behind /scheduler. It keeps one
' schedule per ScheduledProcess key, <data>/schedules/<PK>/<SK>.json, through the ScheduleChange
' actions the program sends, and answers in the scheduler's shape (Name, State,
' ScheduleExpression, ScheduleExpressionTimezone, StartDate, EndDate). It keeps the state only:
' nothing is started when a schedule falls due.
Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes

Public Class ScheduleStore

    Private ReadOnly Folder As String
    Private ReadOnly Gate As New Object

    Public Sub New(dataFolder As String)
        Folder = Path.Combine(dataFolder, "schedules")
        Directory.CreateDirectory(Folder)
    End Sub

    Private Function SchedulePath(pk As String, sk As String) As String
        Return Path.Combine(Folder, ObjectStore.FileName(pk), ObjectStore.FileName(sk) & ".json")
    End Function

    ''' <summary>
    ''' Carries out one ScheduleChange action for the key; body is the ScheduledProcess as the
    ''' program sent it (ScheduleCron, TimeZone, Start, Finish).
    ''' </summary>
    Public Function Change(pk As String, sk As String, action As String, body As JsonObject) As Reply
        SyncLock Gate
            Dim file = SchedulePath(pk, sk)
            Dim existing As JsonObject = Nothing
            If IO.File.Exists(file) Then existing = TryCast(JsonNode.Parse(IO.File.ReadAllText(file, Encoding.UTF8)), JsonObject)

            Select Case action
                Case "GetSchedule"
                    If existing Is Nothing Then Return Reply.Message(404, $"Schedule {ScheduleName(sk)} does not exist.")
                    Return Reply.Json(200, existing)

                Case "CreateSchedule"
                    Dim created = FromBody(sk, body, "ENABLED", Nothing)
                    If created Is Nothing Then Return Reply.Message(400, "Invalid Schedule Expression: ScheduleCron is empty")
                    Write(file, created)
                    Return Reply.Json(200, created)

                Case "DisableSchedule", "EnableSchedule"
                    If existing Is Nothing Then Return Reply.Message(404, $"Schedule {ScheduleName(sk)} does not exist.")
                    Dim updated = FromBody(sk, body, If(action = "EnableSchedule", "ENABLED", "DISABLED"), existing)
                    If updated Is Nothing Then Return Reply.Message(400, "Invalid Schedule Expression: ScheduleCron is empty")
                    Write(file, updated)
                    Return Reply.Json(200, updated)

                Case "DeleteSchedule"
                    If existing Is Nothing Then Return Reply.Message(404, $"Schedule {ScheduleName(sk)} does not exist.")
                    IO.File.Delete(file)
                    Return Reply.Json(200, New JsonObject From {{"Name", JsonValue.Create(ScheduleName(sk))}, {"State", JsonValue.Create("DELETED")}})

                Case Else
                    Return Reply.Message(400, $"Unknown ScheduleChange '{action}'")
            End Select
        End SyncLock
    End Function

    Private Shared Function ScheduleName(sk As String) As String
        Return sk.Replace("#"c, "_"c)
    End Function

    ''' <summary>
    ''' The schedule built from the ScheduledProcess; Nothing when it has no schedule expression.
    ''' A blank time zone means UTC.
    ''' </summary>
    Private Shared Function FromBody(sk As String, body As JsonObject, state As String, existing As JsonObject) As JsonObject
        Dim expression = GetText(body, "ScheduleCron")
        If String.IsNullOrWhiteSpace(expression) Then Return Nothing
        Dim timezone = GetText(body, "TimeZone")
        If String.IsNullOrWhiteSpace(timezone) Then timezone = "UTC"
        Dim stamp = NowText()
        Return New JsonObject From {
            {"Name", JsonValue.Create(ScheduleName(sk))},
            {"State", JsonValue.Create(state)},
            {"ScheduleExpression", JsonValue.Create(expression.Trim())},
            {"ScheduleExpressionTimezone", JsonValue.Create(timezone.Trim())},
            {"StartDate", JsonValue.Create(GetText(body, "Start"))},
            {"EndDate", JsonValue.Create(GetText(body, "Finish"))},
            {"CreationDate", JsonValue.Create(If(GetText(existing, "CreationDate"), stamp))},
            {"LastModificationDate", JsonValue.Create(stamp)}
        }
    End Function

    Private Shared Sub Write(file As String, schedule As JsonObject)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, ToIndentedJson(schedule), New UTF8Encoding(False))
    End Sub

End Class
