' Tracks the run status of a script project as a local process that is mirrored to a cloud
' SDCustomerProcess. NewDXScriptStatusAsync binds the status to a process key, prepares a local
' database and parameters, and pushes a first update. Analyze then builds a status text and level,
' and UpdateCloudProcessStatusAsync copies counters and status into the process, uploads the log
' and stops the run if the cloud copy was canceled. CloseAsync writes outputs back, settles a
' final status, cleans up files and deletes the database. MyProcessKey must be set before most
' members work, and CleanUpList gathers the items that FileCleanUp later removes in enum order.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.FileIO
Imports BririNia.BL_Project

Partial Public Class C_DXSTATUS_Project
    Inherits C_DXSTATUS_BaseClass


#Region "New Field Persisted Properties"



    ''' <summary>
    ''' The three counters are zeroed by Reset and copied into the cloud process by
    ''' UpdateCloudProcessStatusAsync.
    ''' </summary>
    <JsonInclude>
    <DisplayName("Successful Message Count")>
    <[ReadOnly](True)>
    <Category("Process Status")>
    <Description("Number of Success Messages")>
    Public Overridable Property SuccessCount As Integer

    <JsonInclude>
    <DisplayName("User Error Message Count")>
    <[ReadOnly](True)>
    <Category("Process Status")>
    <Description("Number of User Error Messages")>
    Public Overridable Property UserErrorCount As Integer

    ''' <summary>
    ''' Sent to the cloud process as ErrorCount, not under its own name.
    ''' </summary>
    <JsonInclude>
    <DisplayName("Technical Error Message Count")>
    <[ReadOnly](True)>
    <Category("Process Status")>
    <Description("Number of Technical Error Messages")>
    Public Overridable Property TechnicalErrorCount As Integer

    ''' <summary>
    ''' Compared by order: Reset sets Missing, UpdateCloudProcessStatusAsync lifts anything below
    ''' Processing to Processing, and CloseAsync turns anything at or below Processing into Failed
    ''' or Exited.
    ''' </summary>
    <JsonInclude>
    <DisplayName("Process Status")>
    <[ReadOnly](True)>
    <Category("Process Status")>
    <Description("Current status of the Scripts Process")>
    Public Overridable Property ProcessStatus As SDCustomerProcess.EnumProcessStatus

    ''' <summary>
    ''' Sent as the process ProgressInformation and cleared by Reset.
    ''' </summary>
    <JsonInclude>
    <[ReadOnly](True)>
    <DisplayName("Process Status Detail")>
    <Category("Process Status")>
    <Description("Current Information to user about the running tasks")>
    Public Overridable Property UserProgressInformation As String = Nothing
#End Region

#Region "Checking Changes"

#End Region

#Region "Status Elements"
    <JsonInclude> Public Overrides ReadOnly Property DataSize As Long?
        Get
            ' Nothing when there is no script or data connection; otherwise GetSize runs on the
            ' thread pool and the getter blocks until it finishes, so reading this property waits
            ' for the size query.
            Return If(MyOwner.MyScript?.MyIntDataConn Is Nothing, Nothing, Task.Run(Function() (MyOwner.MyScript.MyIntDataConn.GetSize)).GetAwaiter.GetResult)
        End Get
    End Property
#End Region

#Region "State Machine"
    '''<summary>
    ''' Status is no Status
    ''' </summary>


    <Browsable(False)> Public Overrides ReadOnly Property MyChildrenMostImportantMessage As C_Message
        Get
            ' The getter returns Nothing in every case, with or without an owner; no child
            ' messages are gathered.
            Dim M As C_Message = Nothing

            If MyOwner Is Nothing Then Return Nothing

            M = Nothing
            Return M
        End Get
    End Property


    ''' <summary>
    ''' Zero when there is no owner or script; otherwise whatever DX.Count reports, which does not
    ''' depend on this script.
    ''' </summary>
    <JsonIgnore, Browsable(False)> Public ReadOnly Property NumberofExecutingTasks As Integer
        Get
            If MyOwner Is Nothing OrElse
                MyOwner.MyScript Is Nothing Then Return 0
            Return DX.Count
        End Get
    End Property

    '''<summary>
    ''' DXStatus in case of Children
    ''' </summary>
    <JsonIgnore, XmlIgnore, Browsable(False)> Public Overrides ReadOnly Property MyChildrenWorseStatus As StatusHelper.SLevels
        Get
            ' Starts at Missing and folds each child's status through WorseStatus, so a script
            ' with no children yields Missing.
            Dim S As StatusHelper.SLevels = StatusHelper.SLevels.Missing
            For Each P In MyOwner.MyScript.Children
                S = StatusHelper.WorseStatus(S, P.DXstatus.StatusEnum)
            Next
            Return S
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Built by Analyze and returned unchanged by GetStatusMessageString for every detail level.
    ''' </summary>
    Private _StatusMessageString As String = Nothing
    ''' <summary>
    ''' Set by NewDXScriptStatusAsync; while it is Nothing, Analyze reports an error and
    ''' UpdateCloudProcessStatusAsync returns False.
    ''' </summary>
    <Browsable(False), XmlIgnore, JsonIgnore()>
    Public Property MyProcessKey As SSObjectKey
#Region "New and other methods"

    ''' <summary>
    ''' The key is set first because Reset, ResetParameters and UpdateCloudProcessStatusAsync all
    ''' read it. The database is brought online only when CreateDB returns True. The final strict
    ''' update throws rather than returning False, so this function returns True or throws.
    ''' </summary>
    Public Async Function NewDXScriptStatusAsync(NewProcessKey As SSObjectKey) As Task(Of Boolean)
        ' A missing key throws before any state changes.
        If NewProcessKey Is Nothing Then Throw New Exception("No New Cloud Process exists, therfore we cannot create new Local Process")
        MyProcessKey = NewProcessKey
        Dim MyProcess As SDCustomerProcess = Await MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud)
        MyProcess.MyDXScriptStatus = Me
        CScriptWorker.ScriptWorkerCurrentDirectory = Nothing
        ' Replaces any existing data connection with a new local database bound to this script.
        MyDXScript.MyIntDataConn = New BLCI_SQLLocalDB With {.MyScript = MyDXScript}
        If Await MyDXScript.MyIntDataConn.CreateDB() Then
            Await MyDXScript.MyIntDataConn.BringDBOnline()
        End If
        DXScriplet.DownloadMyStandardScriplets(MyDXScript)
        Await Reset(_BL_GenericItem_Interface.DXResetOptions.ResetStatusOnly)
        Await ResetParameters(MyProcess, True)
        Await UpdateCloudProcessStatusAsync(True)
        Return True
    End Function

    ''' <summary>
    ''' With FromExecutionSSObject True, input connections load their current cloud objects and
    ''' process parameter pairs flow into input and output constants; with False, runtime values are
    ''' cleared instead. Returns True whenever the loops finish.
    ''' </summary>
    Public Async Function ResetParameters(MyProcess As SDCustomerProcess, FromExecutionSSObject As Boolean) As Task(Of Boolean)
        For Each Connection In MyDXScript.MyConnections.Where(Function(x) x.IsInput)
            If FromExecutionSSObject Then
                Await Connection.GetCurrentCloudObjectForThisConnection(True)
            Else
                Connection.RunTimeParameterValue = Nothing
            End If
        Next
        ' Creates the list so this loop and the one in CloseAsync have something to enumerate.
        If MyDXScript.UserConstants Is Nothing Then MyDXScript.UserConstants = New List(Of BL_USERConstants)
        For Each UserConstant In MyDXScript.UserConstants.Where(Function(x) x.IsInput Or x.IsOutput)
            If FromExecutionSSObject Then
                Await UserConstant.TransferParameterKeyPairToConstant(MyProcess)
            Else
                UserConstant._RunTimeValue = Nothing
                If UserConstant.InputType = BL_USERConstants.EnumInputType.OutputFile Then
                    Try
                        ' Removes the whole Outputfiles folder recursively for each output-file
                        ' constant; once it is gone, later attempts throw and the exception is
                        ' ignored.
                        IO.Directory.Delete(BLC_Folder.FinalFilePath("Outputfiles"), True)
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next
        Return True
    End Function

#End Region
#Region "Turns"

    ''' <summary>
    ''' NewStatus keeps whichever assignment ran last: Executing while tasks run, Errors when not
    ''' logged in, Warnings for mixed system types, Errors when the most important message is an
    ''' error.
    ''' </summary>
    Public Overrides Sub Analyze()
        Dim Messages As New List(Of String)
        Dim NewStatus As StatusHelper.SLevels = StatusHelper.SLevels.Ready

        ' Returns without changing the status or message text.
        If (MyOwner Is Nothing) Or (MyDXScriptStatus Is Nothing) Then Return
        If MyProcessKey Is Nothing Then
            _StatusMessageString = "No Cloud Process exists!"
            CheckStatusChange(StatusHelper.SLevels.Errors)
            Return
        End If

        ' With a first task named Load, the text is "Running Task: Load : " followed by its
        ' progress detail; the count form is used only when tasks are counted but none is
        ' returned.
        Dim FirstDXTask As DX.TrackedTask = DX.GetTasks.FirstOrDefault()
        If DX.Count > 0 Then
            If FirstDXTask IsNot Nothing Then
                Messages.Add($"Running Task: {FirstDXTask.Name} : {FirstDXTask.ProgressDetail}")
            Else
                Messages.Add($"Running {NumberofExecutingTasks} tasks")
            End If
            NewStatus = StatusHelper.SLevels.Executing
        End If


        ' Only User, UserSSO and EC2 count as logged in; any other mode adds the warning text and
        ' sets Errors.
        Select Case SSAPI.AuthenticationMode
            Case SSAPI.EnumAuthenticationMode.User, SSAPI.EnumAuthenticationMode.UserSSO, SSAPI.EnumAuthenticationMode.EC2
            Case Else
                Messages.Add("NOT LOGGED IN TO SMARTDATA CLOUD!")
                NewStatus = StatusHelper.SLevels.Errors
        End Select

        ' Shows the partition key name when the partition is an Org, otherwise "No Customer
        ' assigned".
        Messages.Add(String.Format("{0}", If(MyProcessKey.PartitionAsObjectKey.ObjectType = "Org", MyProcessKey.PartitionAsObjectKey.KeyName, "No Customer assigned")))

        ' Takes the runtime values of required connection parameters, Nothing included, so Any is
        ' True whenever a required parameter exists.
        Dim problemParameters As IEnumerable(Of String) = From x In MyDXScript.ConnectionParameters Where x.Required Select x._RunTimeValue

        If problemParameters.Any Then
            Dim nonnull = From x In problemParameters Where x IsNot Nothing
            Dim problemobjectKeys As IEnumerable(Of SSObjectKey) = From x In nonnull Select SSObjectKey.GetObjectKey(x)
            ' Each non-null value is parsed as an object key and resolved synchronously, locally
            ' or from the cloud, to a CustomerConnection system type; a key that does not resolve
            ' gives "Undefined". The lookup runs twice per key, and the query runs again for each
            ' Count and First.
            Dim problemsystemtypes = From x In problemobjectKeys Select If(x?.MySSObjectNonAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud) IsNot Nothing,
                                                                           CType(x.MySSObjectNonAsync(SSObjectKey.EnumRetrievalMode.LocalOrCloud), CustomerConnection).SystemType.ToString, "Undefined")
            Dim SystemsTypes = From x In problemsystemtypes Distinct

            ' For example, values resolving to two different types plus one unresolved key give
            ' three distinct entries and a warning listing all three; a single distinct entry is
            ' simply added as text.
            If SystemsTypes.Count > 1 Then
                Messages.Add($"Warning: Multiple System Types: {String.Join(",", SystemsTypes)}")
                NewStatus = StatusHelper.SLevels.Warnings
                ' Tints the main form caption with a fixed color when warning.
                SetFormCaptionBackColor(DX.MainForm, Color.FromArgb(&HFF, &HFA, &HDC))
            ElseIf SystemsTypes.Count = 1 Then
                Messages.Add(SystemsTypes.First)
            End If

        End If
        ' Keeps CurrentMessageCount no larger than the number of messages, for example after
        ' messages were removed.
        If MyMessages.Count < CurrentMessageCount Then CurrentMessageCount = MyMessages.Count
        If C_Message.CheckAnyError(MyMostImportantMessage) Then
            Messages.Add("Check Script Status Messages!")
            NewStatus = StatusHelper.SLevels.Errors
        End If

        _StatusMessageString = String.Format("{0}", String.Join(" | ", Messages))
        CheckStatusChange(NewStatus)
    End Sub
#End Region

#Region "Ending Process"
    ''' <summary>
    ''' A path overload fills Path, and the disposable overload fills DisposableObject.
    ''' </summary>
    Public Class CleanUpObject
        Public Property ObjectType As C_DXSTATUS_Project.FileCleanUpObjectType
        Public Property Name As String
        Public Property Path As String
        Public Property DisposableObject As IDisposable

    End Class

    ''' <summary>
    ''' Different Types of Files to be cleaned up
    ''' </summary>
    Public Enum FileCleanUpObjectType
        ''' <summary>
        ''' FileCleanUp sorts ascending by these values, so parameter, external and generated files
        ''' go first, then internal temporary files, then disposables, and created directories last,
        ''' after the files inside them.
        ''' </summary>
        ImportedFromScriptParameter = 1
        ExportedToScriptParameter = 2
        ImportedFromExternalSystem = 10
        ExportedToExternalSystem = 12
        LocalGeneratedFile = 21
        InternalTemporaryFile = 30
        DisposableObject = 70
        CreatedTemporaryDirectory = 99
    End Enum

    ''' <summary>
    ''' Private, so it is not serialized; filled by the AddToCleanUpList overloads and emptied by
    ''' FileCleanUp.
    ''' </summary>
    Private Property CleanUpList As New List(Of CleanUpObject)
    <JsonIgnore, XmlIgnore, Browsable(False)>
    Public ReadOnly Property MyDXScript As BL_Project
        Get
            Return MyOwner
        End Get
    End Property

    ''' <summary>
    ''' The duplicate check compares stored paths, which are trimmed, with the argument as passed; a
    ''' Nothing path is stored as an empty string.
    ''' </summary>
    Public Sub AddToCleanUpList(ObjectType As FileCleanUpObjectType, Name As String, Path As String)
        If CleanUpList.Any(Function(x) x.Path = Path) Then Exit Sub
        CleanUpList.Add(New CleanUpObject With {.ObjectType = ObjectType, .Name = Name, .Path = DXC.NZ(Path, "").Trim})

    End Sub
    ''' <summary>
    ''' Adds every item without any duplicate check.
    ''' </summary>
    Public Sub AddToCleanUpList(ListOfCleanUpObjects As IEnumerable(Of CleanUpObject))
        CleanUpList.AddRange(ListOfCleanUpObjects)
    End Sub
    ''' <summary>
    ''' No path is stored and duplicates are not checked.
    ''' </summary>
    Public Sub AddToCleanUpList(ObjectType As FileCleanUpObjectType, Name As String, DisposableObject As IDisposable)
        CleanUpList.Add(New CleanUpObject With {.ObjectType = ObjectType, .Name = Name, .DisposableObject = DisposableObject})

    End Sub

    ''' <summary>
    ''' Runs only for background execution or Cloud scripts and otherwise returns False after
    ''' logging. The sorted copy made by ToList is walked. The first item that fails logs an error
    ''' and returns False, with the list left as it was.
    ''' </summary>
    Public Async Function FileCleanUp(ExitingSmartData As Boolean) As Task(Of Boolean)
        Add(C_Message.Level.xInformation, "Cleaning up")
        If Not (DX.InitialGlobalExecutionParameters.Background Or MyDXScript.ScriptType = BL_Project.EnumScriptTypes.Cloud) Then Return False
        Try
            For Each CleanUp In CleanUpList.OrderBy(Function(x) x.ObjectType).ToList
                Try
                    Select Case CleanUp.ObjectType
                        Case FileCleanUpObjectType.DisposableObject
                            ' Disposables are disposed only when exiting; otherwise they are
                            ' skipped.
                            If ExitingSmartData Then CleanUp.DisposableObject.Dispose()
                        Case FileCleanUpObjectType.ImportedFromScriptParameter, FileCleanUpObjectType.ExportedToScriptParameter,
                             FileCleanUpObjectType.ImportedFromExternalSystem, FileCleanUpObjectType.ExportedToExternalSystem,
                             FileCleanUpObjectType.LocalGeneratedFile
                            If IO.File.Exists(CleanUp.Path) Then IO.File.Delete(CleanUp.Path)
                        Case FileCleanUpObjectType.InternalTemporaryFile
                            If IO.File.Exists(CleanUp.Path) Then IO.File.Delete(CleanUp.Path)
                        Case FileCleanUpObjectType.CreatedTemporaryDirectory
                            ' Non-recursive delete, so a directory that still holds files throws,
                            ' and the item catch stops the cleanup.
                            If IO.Directory.Exists(CleanUp.Path) Then IO.Directory.Delete(CleanUp.Path)
                        Case Else
                            ' Reached only for values outside the enum; the error goes to the
                            ' script status, and the item is still logged as processed.
                            MyDXScript.DXstatus.Add(C_Message.Level.xError, $"Unable to clean up object {CleanUp.ObjectType} / {CleanUp.Name} / {CleanUp.Path}", C_Message.InteractionLevel.TechnicalSilent)
                    End Select
                    Add(C_Message.Level.xInformation, $"Cleanup processed {CleanUp.ObjectType} / {CleanUp.Name} / {CleanUp.Path}")
                Catch CleanUpEx As Exception
                    Add(C_Message.Level.xError, $"Unable to clean up object {CleanUp.ObjectType} / {CleanUp.Name} / {CleanUp.Path}")
                    Return False
                End Try
            Next
            ' Deletes the process directory recursively; if it is Nothing, as
            ' NewDXScriptStatusAsync leaves it, Directory.Delete throws and the outer catch
            ' returns False.
            IO.Directory.Delete(CScriptWorker.ScriptWorkerCurrentDirectory, True)
            Add(C_Message.Level.xInformation, $"Cleanup processed for Process Direcotry {CScriptWorker.ScriptWorkerCurrentDirectory}")
            ' The list is cleared only after every item and the process directory are gone, so a
            ' later call starts again with the same entries. Disposables not yet disposed stay
            ' listed so that a call made when exiting can still dispose them.
            CleanUpList.RemoveAll(Function(x) ExitingSmartData OrElse x.ObjectType <> FileCleanUpObjectType.DisposableObject)
            Return True
        Catch ex As Exception
            C_DXLog.AddtoEventLog($"Unable to perform closing tasks on the Script: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps run in order: load the local process, write non-input constants into it, settle the
    ''' status, delete a dirty autosave copy, close and upload the log, clean files and delete the
    ''' database. FileCleanUp gets False, so disposables remain, and its result is ignored.
    ''' </summary>
    Public Async Function CloseAsync() As Task(Of Boolean)
        Dim CloseFailed As Boolean = False
        Try
            Dim MyProcess As SDCustomerProcess = Await MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly)
            For Each UserConstant In MyDXScript.UserConstants.Where(Function(x) Not x.IsInput)
                Await UserConstant.TransferConstantToParameterKeyPair(MyProcess)
            Next
            ' For example, Processing becomes Failed in background runs and Exited otherwise;
            ' statuses above Processing are kept.
            If ProcessStatus <= SDCustomerProcess.EnumProcessStatus.Processing Then
                If DX.InitialGlobalExecutionParameters.Background Then
                    ProcessStatus = SDCustomerProcess.EnumProcessStatus.Failed
                Else
                    ProcessStatus = SDCustomerProcess.EnumProcessStatus.Exited
                End If
            End If
            ' The autosave copy is deleted only when its key exists and is Dirty; the delete
            ' status is not checked.
            Dim AutoSaveKey As SSObjectKey = MyDXScript.MyPTVSSKey?.AsAutoSaveObjectKey
            If AutoSaveKey IsNot Nothing AndAlso AutoSaveKey.Dirty Then
                Dim DeleteStatus As SSAPI.EnumAPIStatus = Await MyDXScript.MyPTVSSKey.AsAutoSaveObjectKey.Delete(True)
            End If
            Add(C_Message.Level.xInformation, $"Closing Process {MyProcess.ToString} {MyProcess.MyObjectKey.ToKeyString}")
            Await CScriptWorker.Log.CloseLog()
            ' A strict update can throw DXOperationCanceledException, which ends in the catch
            ' below.
            Await UpdateCloudProcessStatusAsync(True)
            ' Replaces the closed log so later logging has a live instance.
            CScriptWorker.Log = New C_DXLog
            Await FileCleanUp(False)
            If MyDXScript.MyIntDataConn IsNot Nothing Then
                Await MyDXScript.MyIntDataConn.DeleteDB()
            End If
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Failure while closing Process", ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
            ' Any failure while closing marks the process Failed, sends that status to the
            ' cloud and returns False.
            ProcessStatus = SDCustomerProcess.EnumProcessStatus.Failed
            CloseFailed = True
        End Try
        ' Tries once more to send the Failed status; a failure here goes only to the event log.
        If CloseFailed Then
            Try
                Await UpdateCloudProcessStatusAsync(True)
            Catch UpdateEx As Exception
                C_DXLog.AddtoEventLog("Failure while updating online status")
            End Try
            Return False
        End If
        Return True
    End Function

#End Region

#Region "ChildOverloads"


    ''' <summary>
    ''' Checks the family's most important message: any error when stopping on any error, technical
    ''' errors only when user errors are ignored, and never when all errors are ignored. An unknown
    ''' value also returns False.
    ''' </summary>
    Public Overrides Function StopOnError(ErrorIgnoringBehavior As EnumErrorIgnoringBehavior) As Boolean
        Select Case ErrorIgnoringBehavior
            Case EnumErrorIgnoringBehavior.StopOnAnyErrors : Return C_Message.CheckAnyError(MyFamilyMostImportantMessage)
            Case EnumErrorIgnoringBehavior.IgnoreAllUserErrors : Return C_Message.CheckTechError(MyFamilyMostImportantMessage)
            Case EnumErrorIgnoringBehavior.IgnoreAllErrors : Return False
        End Select
        Return False
    End Function

    Public Overrides Function GetStatusMessageString(DetailLevel As EnumMessageDetail) As String
        Return _StatusMessageString
    End Function

    ''' <summary>
    ''' The base reset runs first. Every DX object is reset even after one returns False, because
    ''' the Await runs before And combines the results.
    ''' </summary>
    Public Overrides Async Function Reset(ResetOption As _BL_GenericItem_Interface.DXResetOptions) As Task(Of Boolean)
        Dim Result As Boolean = Await MyBase.Reset(ResetOption)
        TechnicalErrorCount = 0
        UserErrorCount = 0
        SuccessCount = 0
        UserProgressInformation = Nothing
        ProcessStatus = SDCustomerProcess.EnumProcessStatus.Missing
        For Each Item In MyDXScript.DXObjects
            Result = Result And Await Item.Value.DXstatus.Reset(ResetOption)
        Next
        Return Result
    End Function

    Public Sub AddMiniLog(MyMessage As C_Message)
        ' The first character of the severity name is dropped, so a severity of xError gives
        ' "Error".
        Dim MsgType As String = $"{MyMessage.MsgInteractionLevel} {MyMessage.Severity.ToString.Substring(1)}"
        ' Text over 100 characters is cut to 100 and gets "..."; for example, 130 characters
        ' become 100 plus the dots.
        Dim MyMiniLog As New MiniMessage With {.MessageText = $"{Left(MyMessage.MessageText, 100)}{If(MyMessage.MessageText.Length > 100, "...", "")}", .ObjectName = $"{MyMessage.ObjectName}", .DateTime = MyMessage.MessageDate, .Type = MsgType}
        MyMiniLog.ParentSSObjectKey = MyOwner.MyLocalProcess.MyProcessKey
        Dim length As Integer = MyProcessKey.ToSSObjectNonAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud).Log.Count
        ' With MaxMessageCount 50, a log holding 50 entries gets one notice and grows to 51; any
        ' later message is dropped. Below 50, the mini log is added.
        Select Case True
            Case length = MyOwner.MyScript.MaxMessageCount
                MyProcessKey.ToSSObjectNonAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud).Log.Add(New MiniMessage With {.MessageText = $"Cannot add more than {MyOwner.MyScript.MaxMessageCount} mini logs", .DateTime = Now.ToUniversalTime, .ParentSSObjectKey = MyMiniLog.ParentSSObjectKey})
            Case length > MyOwner.MyScript.MaxMessageCount ''Do Nothing
            Case Else
                MyProcessKey.ToSSObjectNonAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOrCloud).Log.Add(MyMiniLog)
        End Select
    End Sub

#End Region

#Region "Cloud Process Update"
    ''' <summary>
    ''' Serializes the check and stamp of LastModifiedAt in the throttled path.
    ''' </summary>
    Private ProcessLockObject As Object = New Object
    Private ProcessLockedFlag As Boolean = False
    ''' <summary>
    ''' A non-strict update within this many seconds of the last one is skipped.
    ''' </summary>
    Private Const ConstProcessUpdateFrequencySeconds As Integer = 16
    ''' <summary>
    ''' Number of save attempts in a strict update.
    ''' </summary>
    Private Const ConstProcessUpdateRetryAttemptCount As Integer = 3
    Private Const ConstProcessUpdateRetryDelaySeconds As Integer = 11

    ''' <summary>
    ''' The status is pushed before the cancellation check, so the cloud sees the latest state
    ''' before DXOperationCanceledException is thrown.
    ''' </summary>
    Public Async Function UpdateProcessAsync(CT As Threading.CancellationToken, TaskTechnicalProgress As String, ForceCloudUpdate As Boolean) As Task(Of Boolean)
        Await MyDXScriptStatus.UpdateCloudProcessStatusAsync(ForceCloudUpdate)
        If CT.CanBeCanceled Then DX.UpdateProgress(MyOwner.ObjectName, TaskTechnicalProgress, CT)
        If CT.IsCancellationRequested Then Throw New DXOperationCanceledException
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when there is no key; otherwise it returns True or throws.
    ''' </summary>
    Public Async Function UpdateCloudProcessStatusAsync(StrictUpdate As Boolean) As Task(Of Boolean)
        If MyProcessKey Is Nothing Then Return False
        If ProcessStatus < SDCustomerProcess.EnumProcessStatus.Processing Then ProcessStatus = SDCustomerProcess.EnumProcessStatus.Processing
        Dim MyProcess As SDCustomerProcess = Await MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.LocalOnly)
        ' Falls back to "Local PC:" plus the machine name when no executor info is given.
        MyProcess.ExecutingInstance = If(DX.InitialGlobalExecutionParameters.ExecutorInfo, $"Local PC:{My.Computer.Name}")
        MyProcess.StatusEnum = ProcessStatus
        MyProcess.SuccessCount = SuccessCount
        MyProcess.ErrorCount = TechnicalErrorCount
        MyProcess.UserErrorCount = UserErrorCount
        MyProcess.ProgressInformation = UserProgressInformation
        ' A strict update, or a process never modified, always uploads. Otherwise, if the last
        ' change was 10 seconds ago the call returns True with no upload or save; at 20 seconds it
        ' stamps the time and uploads. Abs also covers a timestamp in the future.
        If StrictUpdate OrElse MyProcess.LastModifiedAt = Date.MinValue Then
            Await CScriptWorker.Log.UploadLogFile(MyDXScript, MyProcess)
        Else
            ' VB does not allow Await inside SyncLock, so only the check and stamp are locked and
            ' the upload runs after the lock.
            SyncLock ProcessLockObject
                Dim SecondsSinceLastUpdate As Long = Math.Abs(DateDiff(DateInterval.Second, MyProcess.LastModifiedAt, Now.ToUniversalTime))
                If SecondsSinceLastUpdate < ConstProcessUpdateFrequencySeconds Then Return True
                MyProcess.LastModifiedAt = Now.ToUniversalTime
            End SyncLock
            Await CScriptWorker.Log.UploadLogFile(MyDXScript, MyProcess)
        End If
        Dim CloudProcess As SDCustomerProcess = Await MyProcessKey.ToSSObjectAsync(Of SDCustomerProcess)(SSObjectKey.EnumRetrievalMode.CloudOnly)
        ' Canceled or Canceling in the cloud copy stops the run in either mode.
        If CloudProcess?.Status = SDCustomerProcess.EnumProcessStatus.Canceled.ToString Or CloudProcess?.Status = SDCustomerProcess.EnumProcessStatus.Canceling.ToString Then Throw New DXOperationCanceledException("Process has been canceled")
        ' Non-strict updates save once and ignore the save status.
        If Not StrictUpdate Then
            Await MyProcessKey.Save(True)
            Return True
        End If
        ' OK returns at once. Offline blocks the thread for 5.5 seconds and tries again. Any other
        ' status throws at once, and three offline results lead to the throw after the loop.
        For Attempt As Integer = 1 To ConstProcessUpdateRetryAttemptCount
            Try
                Dim SaveStatus As SSAPI.EnumAPIStatus = Await MyProcessKey.Save(True)
                Select Case SaveStatus
                    Case SSAPI.EnumAPIStatus.OK
                        Return True
                    Case SSAPI.EnumAPIStatus.Error_NotAuthorized, SSAPI.EnumAPIStatus.Error_SSObject
                        Throw New DXOperationCanceledException($"Cloud Process Update Error: {SaveStatus}")
                    Case SSAPI.EnumAPIStatus.Error_OffLine
                        Threading.Thread.Sleep(5500)
                    Case Else
                        Throw New DXOperationCanceledException($"Cloud Process Update Error: {SaveStatus}")
                End Select
            Catch ex As Exception
                Throw
            End Try
        Next
        Throw New DXOperationCanceledException("Cloud Process Update Error: Unable to update process even after three times ")
    End Function
#End Region
End Class
