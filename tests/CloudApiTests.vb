Imports BririNia
Imports Xunit

''' <summary>
''' The program's cloud calls (SSAPI and the views' key lists) against the cloud API stand-in with its seed data.
''' Objects that a test changes are new ones of its own, so the seed stays as it is for the other tests.
''' </summary>
Public Class CloudApiTests

    Private Const SeedOrg As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"
    Private Const SeedConnection As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Connection#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a04"
    Private Const SeedScript As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05"
    Private Const OrgPartition As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"
    Private Const ScriptPartition As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05"

    <Fact>
    Public Sub SignIn_AgainstTheStandIn_Succeeds()
        Assert.True(SignInToCloud())
    End Sub

    Private Shared Async Function NewSavedObject(Of T As _SSObject)(NewObject As T, Partition As String) As Task(Of SSObjectKey)
        Dim Key = SSObjectKey.NewObjectKey(NewObject, Partition)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.SaveSSObject(Key, False))
        Return Key
    End Function

    Private Shared Function NewConnection(Name As String) As CustomerConnection
        Return New CustomerConnection With {.Name = Name, .Status = "Active", .ConnectionTypeName = "SFTP"}
    End Function

    <Fact>
    Public Async Function Get_ReturnsTheStoredObjectUnderItsKey_AndDoesNotExistForAnUnknownKey() As Task
        Assert.True(SignInToCloud())
        Dim Found = Await SSAPI.GetSSObjectAsync(SSObjectKey.GetObjectKey(SeedConnection))
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Found.APIStatus)
        Assert.IsType(Of CustomerConnection)(Found.SSObject)
        Assert.Equal("Local SFTP", Found.SSObject.Name)
        Assert.Equal("SFTP", CType(Found.SSObject, CustomerConnection).ConnectionTypeName)
        ' The stand-in stamped the seed when it stored it, so the retrieved version is a recent one.
        Assert.True(Found.SSObject.LastRetrievedModifiedAt > Date.UtcNow.AddDays(-1))

        Dim Missing = Await SSAPI.GetSSObjectAsync(SSObjectKey.GetObjectKey(OrgPartition & "#Connection#" & Guid.NewGuid.ToString))
        Assert.Equal(SSAPI.EnumAPIStatus.Warning_DoesNotExist, Missing.APIStatus)
        Assert.Null(Missing.SSObject)
    End Function

    ''' <summary>
    ''' The key list the views ask for: status, partitions, types, the user's own objects and a last-modified range,
    ''' as one Query header.
    ''' </summary>
    <Fact>
    Public Async Function List_WithTheViewsQuery_KeepsOnlyMatchingObjects() As Task
        Assert.True(SignInToCloud())
        Dim View As New SDView_Admin With {.FilterUser = CloudUser, .FilterLastModifiedAtFrom = Date.Now.AddDays(-30)}
        Dim Found = Await View.GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, New List(Of String) From {OrgPartition, ScriptPartition},
                                                    New List(Of String) From {"Connection", "PTM"}, Nothing, EnumOrderBy.ByName, Nothing)
        Dim Keys = Found.Cast(Of SSObjectKey).Select(Function(k) k.ToKeyString).ToList
        Assert.Contains(SeedConnection, Keys)
        Assert.Contains(SeedScript, Keys)
        Assert.DoesNotContain(SeedOrg, Keys)
        Assert.All(Found.Cast(Of SSObjectKey), Sub(k) Assert.True(k.ObjectType = "Connection" OrElse k.ObjectType = "PTM"))

        ' A range that ends before the seed was stored, and another user's objects, give nothing.
        View.FilterLastModifiedAtTo = Date.Now.AddDays(-29)
        Assert.Empty(Await View.GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, New List(Of String) From {OrgPartition}, New List(Of String) From {"Connection"}, Nothing, EnumOrderBy.ByName, Nothing))
        View.FilterLastModifiedAtTo = Nothing
        View.FilterUser = "someone.else@example.com"
        Assert.Empty(Await View.GetSSObjectKeysAsync(New List(Of String) From {"Active"}, True, New List(Of String) From {OrgPartition}, New List(Of String) From {"Connection"}, Nothing, EnumOrderBy.ByName, Nothing))
    End Function

    ''' <summary>
    ''' The program sends its copy's time as LastModifiedCached and keeps the time it sent in the body as its new copy's
    ''' time, so the stand-in must store that time for the next save of the same copy to pass.
    ''' </summary>
    <Fact>
    Public Async Function Save_ConsecutiveSavesOfOneCopyPass_AndTheServerKeepsTheSavedVersion() As Task
        Assert.True(SignInToCloud())
        Dim Key = Await NewSavedObject(NewConnection("Saved twice"), OrgPartition)
        Dim Conn = Await Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
        Conn.Description = "second save"
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.SaveSSObject(Key, False))
        Conn.Description = "third save"
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.SaveSSObject(Key, False))

        Dim Stored = (Await SSAPI.GetSSObjectAsync(SSObjectKey.GetObjectKey(Key.ToKeyString))).SSObject
        Assert.Equal("third save", Stored.Description)
        Assert.Equal(CloudUser, Stored.LastModifiedBy)
        Assert.Equal(CloudUser, Stored.Owner)
        Assert.Equal(Conn.LastRetrievedModifiedAt.Value.ToUniversalTime, Stored.LastModifiedAt.ToUniversalTime)
    End Function

    <Fact>
    Public Async Function Save_FromACopyOlderThanTheCloud_IsRefusedAsCloudChanged() As Task
        Assert.True(SignInToCloud())
        Dim Key = Await NewSavedObject(NewConnection("Changed elsewhere"), OrgPartition)
        Dim Conn = Await Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
        Dim OlderVersion = Conn.LastRetrievedModifiedAt
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.SaveSSObject(Key, False))

        ' Our copy now claims the version from before that save, as a copy another user's save overtook.
        Conn.LastRetrievedModifiedAt = OlderVersion
        Conn.Description = "late change"
        Assert.Equal(SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged, Await SSAPI.SaveSSObject(Key, False))
        Assert.Contains(DX.ScriptWorker.DXStatus.MyMessages, Function(m) m IsNot Nothing AndAlso m.MessageText.Contains("Error_CannotSaveAsCloudChanged") AndAlso m.MessageText.Contains("The conditional request failed"))
        Assert.NotEqual("late change", (Await SSAPI.GetSSObjectAsync(Key)).SSObject.Description)

        ' Saving without the check ("new") overwrites.
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.SaveSSObject(Key, True))
    End Function

    <Fact>
    Public Async Function Delete_OfTheCurrentCopyRemovesTheObject_AStaleCopyIsRefused() As Task
        Assert.True(SignInToCloud())
        Dim Key = Await NewSavedObject(NewConnection("To be deleted"), OrgPartition)
        Dim Conn = Await Key.MySSObjectAsync(SSObjectKey.EnumRetrievalMode.LocalOnly)
        Dim CurrentVersion = Conn.LastRetrievedModifiedAt
        Conn.LastRetrievedModifiedAt = CurrentVersion.Value.AddMinutes(-5)
        Assert.Equal(SSAPI.EnumAPIStatus.Error_CannotSaveAsCloudChanged, Await SSAPI.DeleteSSObject(Key, False))
        Assert.Equal(SSAPI.EnumAPIStatus.OK, (Await SSAPI.GetSSObjectAsync(Key)).APIStatus)

        Conn.LastRetrievedModifiedAt = CurrentVersion
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.DeleteSSObject(Key, False))
        Assert.Equal(SSAPI.EnumAPIStatus.Warning_DoesNotExist, (Await SSAPI.GetSSObjectAsync(Key)).APIStatus)
    End Function

    ''' <summary>
    ''' Documents go through presigned URLs: the program asks for one, then PUTs or GETs the bytes there.
    ''' </summary>
    <Fact>
    Public Async Function Document_UploadListDownloadDelete_RoundTrip() As Task
        Assert.True(SignInToCloud())
        Dim Key = Await NewSavedObject(NewConnection("With a document"), OrgPartition)
        Dim Text = "Hällo, document" & vbCrLf & "second line & more"
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.UploadStringToS3(Key, "notes.txt", Text))

        Dim Listed = Await SSAPI.ListDocumentsForSSObject(Key)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Listed.APIStatus)

        Dim Downloaded = Await SSAPI.DownloadStringFromS3(Key, "notes.txt")
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Downloaded.APIStatus)
        Assert.Equal(Text, Downloaded.ResponseString)

        Assert.Equal(SSAPI.EnumAPIStatus.OK, Await SSAPI.DeleteDocumentFromS3(Key, "notes.txt"))
        ' A missing document answers as the storage service does: an XML error body, which the script loader refuses.
        Assert.StartsWith("<?xml", (Await SSAPI.DownloadStringFromS3(Key, "notes.txt")).ResponseString)
    End Function

    ''' <summary>
    ''' The scheduler keeps each schedule's state through the actions the cloud window sends, and GetSchedule answers
    ''' with the fields the window shows.
    ''' </summary>
    <Fact>
    Public Async Function Schedule_CreateDisableDelete_GetScheduleShowsEachState() As Task
        Assert.True(SignInToCloud())
        Dim Schedule As New ScheduledProcess With {.Name = "Every day", .Status = "Active", .ScheduleCron = "rate(1 day)", .TimeZone = "Europe/Berlin",
                                                   .Start = "2026-01-01T06:00:00Z", .Finish = "2035-01-01T06:00:00Z"}
        Dim Key = Await NewSavedObject(Schedule, OrgPartition)

        Assert.Equal(SSAPI.EnumAPIStatus.OK, (Await SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.CreateSchedule)).APIStatus)
        Dim Shown = Await SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule)
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Shown.APIStatus)
        Assert.Equal("ENABLED", DXJSON.GetJSONParam(Shown.ResponseString, "State"))
        Assert.Equal("rate(1 day)", DXJSON.GetJSONParam(Shown.ResponseString, "ScheduleExpression"))
        Assert.Equal("Europe/Berlin", DXJSON.GetJSONParam(Shown.ResponseString, "ScheduleExpressionTimezone"))
        Assert.Equal("2026-01-01T06:00:00Z", DXJSON.GetJSONParam(Shown.ResponseString, "StartDate"))
        Assert.Equal("2035-01-01T06:00:00Z", DXJSON.GetJSONParam(Shown.ResponseString, "EndDate"))

        Assert.Equal(SSAPI.EnumAPIStatus.OK, (Await SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.DisableSchedule)).APIStatus)
        Assert.Equal("DISABLED", DXJSON.GetJSONParam((Await SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule)).ResponseString, "State"))

        Assert.Equal(SSAPI.EnumAPIStatus.OK, (Await SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.DeleteSchedule)).APIStatus)
        Assert.NotEqual(SSAPI.EnumAPIStatus.OK, (Await SSAPI.SaveSchedule(Key, ScheduledProcess.EnumScheduleAction.GetSchedule)).APIStatus)
    End Function

    ''' <summary>
    ''' createProcess answers "Process#uid" and the program then reads that Process, so the server must have made it;
    ''' executeProcess submits it.
    ''' </summary>
    <Fact>
    Public Async Function CreateProcess_MakesAProcessOfTheScript_ExecuteSubmitsIt() As Task
        Assert.True(SignInToCloud())
        Dim Created = Await SSAPI.CreateProcessForSSObjectAsync(SSObjectKey.GetObjectKey(SeedScript), New List(Of ParameterKeyPair) From {New ParameterKeyPair With {.Name = "Greeting", .Value = "Hi"}})
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Created.APIStatus)
        Assert.Equal(ScriptPartition, Created.ProcessObject.Partition)
        Assert.Equal("Process", Created.ProcessObject.ObjectType)

        Dim Process = Await Created.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)
        Assert.Equal(SDCustomerProcess.EnumProcessStatus.New_, Process.StatusEnum)
        Assert.Equal(SeedScript, Process.ExecutingObjectSSObjectKey.ToKeyString)
        Assert.Equal("Hi", Process.InputParamaters.Single(Function(p) p.Name = "Greeting").Value)

        Assert.True(Await SSAPI.ExecuteSSObjectAsync(Created.ProcessObject))
        Process = Await Created.ProcessObject.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.OverwriteLocalWithCloud)
        Assert.Equal(SDCustomerProcess.EnumProcessStatus.Submitted, Process.StatusEnum)
    End Function

End Class
