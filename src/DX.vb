' Keeps application-wide state for the DX process: the script worker, the main form, a per-run
' working folder, timeout-bound cancellation sources and a thread-safe registry of running
' background tasks. Tasks enter the registry through StartAndTrack (or Register for tasks that
' already exist) and leave it through a continuation that also disposes their cancellation source,
' so lookups, cancellation, progress updates and waits only see tasks that are still running.
' TorvaVioEntry is the startup path: it picks a form or headless flow from the execution mode and
' hands off to InitializeScriptWorker. That method checks the local SQL instance, logs in and
' loads the script, and in background mode also runs it.
Imports System.ComponentModel
Imports System.Threading

Public Class DX

    Public Const ApplicationName As String = "DX"
    ''' <summary>
    ''' Shared worker used by the whole process, and InitializeScriptWorker fails at once if it is
    ''' Nothing.
    ''' </summary>
    Public Shared Property ScriptWorker As New CScriptWorker
    Public Shared Property MainForm As Form


    Public Shared Property InitialGlobalExecutionParameters As New ExecutionParameters


    <Browsable(True)>
    <[ReadOnly](True)>
    <DisplayName("Current DX Executable Path")>
    <Category("TorvaVio Application")>
    <Description("This is the current executable of DX Automate on the PC")>
    Public Shared ReadOnly Property DXExecutableApplicationPath As String = Application.ExecutablePath

    ''' <summary>
    ''' Packaged (MSIX) installs use the package's local data folder, and other installs use the
    ''' user's LocalApplicationData folder.
    ''' </summary>
    Public Shared Function ApplicationMainDirectory() As String
        If My.Application.IsRunningAsMsix Then
            Return Windows.Storage.ApplicationData.Current.LocalFolder.Path
        Else
            Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        End If
    End Function
    ''' <summary>
    ''' Caches the run folder, so it stays Nothing until TorvaVioMainDirectory is first read.
    ''' </summary>
    Private Shared Property _TorvaVioMainDirectory As String

    <Browsable(False)>
    Public Shared ReadOnly Property TorvaVioMainDirectory As String
        Get
            ' The first read builds a path such as LocalAppData\DX\<new guid> and creates it, so
            ' each process run gets its own fresh folder that later reads reuse.
            If _TorvaVioMainDirectory IsNot Nothing Then
                Return _TorvaVioMainDirectory
            Else
                _TorvaVioMainDirectory = IO.Path.Combine(ApplicationMainDirectory(), ApplicationName, Guid.NewGuid.ToString)
                If Not IO.Directory.Exists(_TorvaVioMainDirectory) Then
                    IO.Directory.CreateDirectory(_TorvaVioMainDirectory)
                End If
                Return _TorvaVioMainDirectory
            End If
        End Get
    End Property

    Public Enum CancellationTimeOut
        UI = 0
        Connection = 1
        Cloud = 2
        SQL = 3
        None = 4

    End Enum

    ''' <summary>
    ''' Parent of every source returned by GetCT, so cancelling it reaches all of them at once.
    ''' </summary>
    Private Shared MainApplicationCST As New CancellationTokenSource
    Private Shared _opCts As CancellationTokenSource

    ''' <summary>
    ''' Returns a new source linked to the application-wide parent, so it is cancelled either by
    ''' CancelCT or by its own timeout. It is not put in the task registry, so the caller owns it
    ''' and must dispose it.
    ''' </summary>
    Public Shared Function GetCT(CTType As CancellationTimeOut) As CancellationTokenSource

        Dim res = CancellationTokenSource.CreateLinkedTokenSource(MainApplicationCST.Token)

        Select Case CTType
            Case CancellationTimeOut.UI
                ' CancelAfter takes milliseconds, so 30 seconds becomes 30000.
                res.CancelAfter(30 * 1000)

            Case CancellationTimeOut.Connection
                ' A setting of 15 seconds gives CancelAfter(15000). The same conversion applies to
                ' the Cloud and SQL settings.
                res.CancelAfter(My.Settings.ConnectionTimeOutInSeconds * 1000)

            Case CancellationTimeOut.Cloud
                res.CancelAfter(My.Settings.CloudTimeOutInSeconds * 1000)

            Case CancellationTimeOut.SQL
                res.CancelAfter(My.Settings.SQLTimeOutInSeconds * 1000)

            ' None sets no timeout, and so does any value not listed, so these sources end only
            ' through CancelCT.
            Case CancellationTimeOut.None

            Case Else
        End Select

        Return res

    End Function

    ''' <summary>
    ''' Cancels every source made by GetCT so far, then replaces the parent so that sources created
    ''' later start uncancelled.
    ''' </summary>
    Public Shared Sub CancelCT()
        MainApplicationCST?.Cancel()
        MainApplicationCST = New CancellationTokenSource
    End Sub


    ' public API:
    Public Shared ReadOnly Property GetTasks As IEnumerable(Of TrackedTask)
        Get

            ' Returns a live view of the dictionary's values, and entries disappear from it as
            ' their tasks complete.
            Return _tasks.Values
        End Get

    End Property
    ''' <summary>
    ''' Stores progress text on the tracked task that owns the given token, and is meant to be
    ''' called from inside the work delegate with the token it was given.
    ''' </summary>
    Public Shared Sub UpdateProgress(progressstep As String, progressdetail As String, CT As Threading.CancellationToken)
        Try
            ' Once cancellation is requested, progress updates are dropped.
            If CT.IsCancellationRequested Then Exit Sub
            ' Tokens compare equal only when they come from the same source, so a token from some
            ' other linked source matches no entry and the call does nothing.
            Dim ta = _tasks.Values.FirstOrDefault(Function(t) CT.Equals(t.Cts.Token), Nothing)
            If ta Is Nothing Then Exit Sub
            ta.ProgressStep = progressstep
            ta.ProgressDetail = progressdetail
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Name lookup follows the usual Try pattern, and it fails once the task has finished, because
    ''' completed tasks are removed from the registry.
    ''' </summary>
    Public Shared Function TryGetTaskName(id As Guid, ByRef name As String) As Boolean
        Dim found As TrackedTask = Nothing
        If _tasks.TryGetValue(id, found) Then

            name = found.Name
            Return True
        End If
        name = Nothing
        Return False
    End Function
    Public Shared Function GetTaskName(id As Guid) As String
        Dim found As TrackedTask = Nothing
        If _tasks.TryGetValue(id, found) Then
            Return found.Name
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Adopts a task that was started elsewhere, together with its source. The registry then owns
    ''' the source and disposes it when the task ends, so the caller must not dispose it.
    ''' </summary>
    Public Shared Function Register(existing As Task, name As String, cts As CancellationTokenSource) As Guid
        If existing Is Nothing Then Throw New ArgumentNullException(NameOf(existing))
        If cts Is Nothing Then Throw New ArgumentNullException(NameOf(cts))
        Dim id = Guid.NewGuid()
        Dim tt = New TrackedTask() With {.Id = id, .Name = name, .Task = existing, .Cts = cts, .Started = Now.ToUniversalTime}
        ' The entry is added before the continuation is attached, so a task that has already
        ' finished is still removed straight away rather than left behind.
        _tasks.TryAdd(id, tt)
        ' The continuation has no options, so it runs whether the task succeeded, faulted or was
        ' cancelled, and it always cleans up.
        existing.ContinueWith(Sub()
                                  Dim tmp As TrackedTask = Nothing
                                  _tasks.TryRemove(id, tmp)
                                  tt.Cts.Dispose()
                              End Sub,
                              TaskScheduler.Default)
        Return id
    End Function
    ''' <summary>
    ''' Same as StartAndTrack, but returns only the id.
    ''' </summary>
    Public Shared Function Start(work As Func(Of CancellationToken, Task),
    Optional name As String = Nothing,
    Optional linkedToken As CancellationToken = Nothing) As Guid
        Return StartAndTrack(work, name, linkedToken).Item1
    End Function

    ' If you need the Task, use Track(...). Returns both the id and the Task for convenience.
    Public Shared Function StartAndTrack(work As Func(Of CancellationToken, Task),
    Optional name As String = Nothing,
    Optional linkedToken As CancellationToken = Nothing) _
    As (id As Guid, task As Task)

        ' Without a token, the task gets its own independent source. With a token, it gets a
        ' linked source that is cancelled when the caller's token or Cancel(id) fires.
        Dim cts = If(linkedToken = CancellationToken.None,
                 New CancellationTokenSource(),
                 CancellationTokenSource.CreateLinkedTokenSource(linkedToken))

        Dim id = Guid.NewGuid()

        ' Passing cts.Token to Task.Run means that a source cancelled before scheduling leaves the
        ' work unrun and the task cancelled.
        Dim t = Task.Run(Async Function()
                             ' Sets the task id on TaskContext for the duration of the work, and
                             ' the Finally block clears it even when the work throws.
                             TaskContext.SetCurrentTaskId(id)
                             Try
                                 Await work(cts.Token).ConfigureAwait(False)
                             Finally
                                 TaskContext.ClearCurrentTaskId()
                             End Try
                         End Function, cts.Token)

        ' Started is recorded in UTC.
        Dim tt = New TrackedTask() With {.Id = id, .Name = name, .Task = t, .Cts = cts, .Started = Now.ToUniversalTime}

        _tasks.TryAdd(id, tt)

        t.ContinueWith(Sub()
                           Dim tmp As TrackedTask = Nothing
                           _tasks.TryRemove(id, tmp)
                           tt.Cts.Dispose()
                       End Sub,
                       TaskScheduler.Default)
        Return (id, t)
    End Function
    Public Shared Function Track(work As Func(Of CancellationToken, Task),
                             Optional name As String = Nothing,
                             Optional linkedToken As CancellationToken = Nothing) As Task

        Return StartAndTrack(work, name, linkedToken).task
    End Function
    ''' <summary>
    ''' Same lookup as GetTaskName: the name while the task is registered, otherwise Nothing.
    ''' </summary>
    Public Shared Function getName(IDataAdapter As Guid) As String
        Dim found As TrackedTask = Nothing
        If _tasks.TryGetValue(IDataAdapter, found) Then
            Return found.Name
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Only signals cancellation, and the entry stays until the task actually completes. It returns
    ''' False for unknown ids, including tasks that have already finished and been removed.
    ''' </summary>
    Public Shared Function Cancel(id As Guid) As Boolean
        Dim found As TrackedTask = Nothing
        If _tasks.TryGetValue(id, found) Then
            found.Cts.Cancel()
            Return True
        Else
            Return False
        End If
    End Function

    ' Return number of canceled tasks with the given name (case-insensitive). Safe no-op otherwise.
    Public Shared Function CancelByName(name As String) As Integer
        If name Is Nothing Then Return 0
        Dim canceled = 0
        ' Enumerating a ConcurrentDictionary while tasks are being added or removed does not
        ' throw, but it may miss or include entries that change during the loop.
        For Each kvp In _tasks
            ' With name "Sync", tasks named "SYNC" and "sync" both count, and tasks with no name
            ' never match.
            If String.Equals(kvp.Value.Name, name, StringComparison.OrdinalIgnoreCase) Then
                kvp.Value.Cts.Cancel()
                canceled += 1
            End If
        Next
        Return canceled
    End Function

    ''' <summary>
    ''' Signals every registered task, and each one is removed by its own continuation as it ends.
    ''' </summary>
    Public Shared Sub CancelAll()
        For Each tt In _tasks.Values
            tt.Cts.Cancel()
        Next
    End Sub

    Public Shared Function Count() As Integer
        Return _tasks.Count
    End Function
    ''' <summary>
    ''' Registry entry pairing a task with its source and display data. ToString gives "Name -
    ''' ProgressDetail" for list display.
    ''' </summary>
    Class TrackedTask

        Public Property Id As Guid
        Public Property Name As String
        Public Property Task As Task
        Public Property Cts As CancellationTokenSource

        <DisplayName("Date and Time Task Started")>
        Public Property Started As Date
        <DisplayName("Progress Information")>
        Public Property ProgressStep As String
        Public Property ProgressDetail As String

        Public Overrides Function ToString() As String
            Return $"{Name} - {ProgressDetail}"
        End Function

    End Class
    ''' <summary>
    ''' Keyed by the Guid that the start and register methods return, and shared by every member
    ''' above.
    ''' </summary>
    Private Shared ReadOnly _tasks As New Concurrent.ConcurrentDictionary(Of Guid, TrackedTask)


#Region "Application Entry and Initialize"
    ''' <summary>
    ''' Returns True when the chosen mode started successfully, and False for a failed
    ''' initialization or an unhandled mode.
    ''' </summary>
    Public Shared Async Function TorvaVioEntry(EP As ExecutionParameters) As Task(Of Boolean)

        C_DXLog.AddtoEventLog("EventMode: " & EP.ExecutionMode)

        Select Case EP.ExecutionMode

            Case ExecutionParameters.EnumSmartDataApplicationMode.UserCloudObjectMaintenance
                Dim cloudWorkerForm = New VMainCloudWorker

                ' A failed login does not stop this mode: it switches to offline authentication
                ' and the form still opens.
                Dim resultLogin = Await SSAPI.LogIn
                If resultLogin = False Then
                    SSAPI.AuthenticationMode = SSAPI.EnumAuthenticationMode.WorkingOffLine
                End If
                DX.MainForm = cloudWorkerForm
                cloudWorkerForm.Show()
                Return True

            Case ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut
                Dim scriptworkerform = New VScriptWorker()

                ' The form is shown only after initialization succeeds, and a failure leaves the
                ' application without a main form.
                Dim resultinintialize = Await InitializeScriptWorker(scriptworkerform, EP)
                If resultinintialize = False Then
                    Return False
                End If
                DX.MainForm = scriptworkerform
                scriptworkerform.Show()
                Return True


            Case ExecutionParameters.EnumSmartDataApplicationMode.DXBackgroundExecution
                ' Headless mode has no form, so the returned result is the result of the script
                ' run itself.
                Dim result = Await InitializeScriptWorker(Nothing, EP)
                If result Then
                    Return True
                Else
                    Return False
                End If

            Case Else 'unknown process or application mode not defined or not handled here
                Return False
        End Select


    End Function



    Private Shared Async Function InitializeScriptWorker(withForm As VScriptWorker, EP As ExecutionParameters) As Task(Of Boolean)
        Try

            If ScriptWorker Is Nothing Then
                C_DXLog.AddtoEventLog("No Worker")
                Return False
            End If


            ' The two keys and the background flag are written as silent technical messages for
            ' diagnostics only.
            If EP.ExecutingSSObjectKeyString IsNot Nothing Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Execution SSObjectKey: {EP.ExecutingSSObjectKeyString}", C_Message.InteractionLevel.TechnicalSilent)
            End If

            If EP.CustomerSSObjectKeyString IsNot Nothing Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Customer SSObjectKey: {EP.CustomerSSObjectKeyString}", C_Message.InteractionLevel.TechnicalSilent)
            End If

            If EP.Background Then
                ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Background Execution", C_Message.InteractionLevel.TechnicalSilent)
            End If

            Dim status = Await BLC_SQLLocalDB.CheckMyInternalSQLServer

            Select Case status

                ' If the configured instance is unreachable or missing, a new instance name is
                ' generated and that instance is created. Initialization stops only if creating it
                ' fails.
                Case BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_UnableToConnectToInstance, BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_InstanceMissingOrUnavailable
                    ' The old name is captured before the new name is generated, so the message
                    ' can show both the new instance and the one that failed.
                    Dim previousinstancename = ScriptWorker.SQLInstanceName
                    BLC_SQLLocalDB.GenerateNewSqlLocalDBInstanceName()

                    ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, $"Generating new SQL server Instance: {ScriptWorker.SQLInstanceName}   (could not reach Instance {previousinstancename} specififed in settings)", C_Message.InteractionLevel.TechnicalForceInteraction)
                    Dim resultOfCreatingInstance = Await BLC_SQLLocalDB.CreateLocalDbInstance
                    If resultOfCreatingInstance = False Then Return False

                Case BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_Running
                    ' do nothing
                Case BLC_SQLLocalDB.SQLServerInstanceState.SqlLocalDb_Not_Installed, BLC_SQLLocalDB.SQLServerInstanceState.unknown_error
                    Return False
                ' SQL states not listed here fall through and initialization goes on.
                Case Else

            End Select

            Select Case EP.ExecutionMode
                Case ExecutionParameters.EnumSmartDataApplicationMode.UserCloudObjectMaintenance,
                 ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut

                    ' connexion to AWS
                    If Await SSAPI.IsAuthenticated Then
                        ' all good, proceed
                    Else
                        Dim resultLogin As Boolean = Await SSAPI.LogIn
                        If resultLogin = False Then
                            C_DXLog.AddtoEventLog("Could not log in")
                            Return False
                        End If
                    End If
                    ' Whatever comes back is stored, even Nothing, and the method returns True.
                    Dim result = Await ScriptWorker.GetScriptFromExecutionParametersAsync(EP)
                    VScriptWorker.MyScript = result

                    Return True


                Case ExecutionParameters.EnumSmartDataApplicationMode.DXBackgroundExecution
                    ' connexion to AWS
                    Dim result = Await SSAPI.LogIn
                    If result = False Then Return False

                    Dim Script = Await ScriptWorker.GetScriptFromExecutionParametersAsync(EP)
                    If Script Is Nothing Then Return False   ' not part of the if because maybe we don't need to evaluate the returned value.

                    VScriptWorker.MyScript = Script

                    ' AutoStart's Boolean result decides both the logged outcome and the return
                    ' value.
                    result = Await ScriptWorker.AutoStart(Script)
                    If result Then
                        ScriptWorker.DXStatus.Add(C_Message.Level.xInformation, "Execution finished successfully", "", C_Message.InteractionLevel.TechnicalSilent)
                        Return True
                    Else
                        ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Execution did not finish correctly", "", C_Message.InteractionLevel.TechnicalSilent)
                        Return False
                    End If
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            ' Every exception is turned into False, and it goes to the status log as well as the
            ' event log when a worker exists.
            If ScriptWorker IsNot Nothing Then
                C_DXLog.AddtoEventLog("Application Failure: " & ex.Message)
                ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Application Failure", ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)

            Else
                C_DXLog.AddtoEventLog("Application Failure: " & ex.Message)
            End If
            Return False
        End Try


    End Function


    ''' <summary>
    ''' With no list, waits on every registered task. With a list, ids that are no longer registered
    ''' are skipped as already finished, and if nothing is left to wait on it returns True.
    ''' </summary>
    Public Shared Async Function AwaitAllAsync(Optional ListOfTaskGuids As List(Of Guid) = Nothing) As Task(Of Boolean)
        Dim tasksArray As Task()

        If ListOfTaskGuids Is Nothing Then
            tasksArray = DX._tasks.Values.Select(Function(v) v.Task).ToArray()
        Else
            Dim tasks As New List(Of Task)()

            For Each id As Guid In ListOfTaskGuids
                Dim taskGuid As TrackedTask = Nothing
                If DX._tasks.TryGetValue(id, taskGuid) Then

                    tasks.Add(taskGuid.Task)
                Else
                    ' task rejected (Task already removed), ignore
                End If
            Next

            tasksArray = tasks.ToArray()
        End If

        If tasksArray.Length = 0 Then Return True ' nothing to wait for, consider success or handle as needed

        ' Wait for cancellation (optional) or until all tasks complete.
        Dim combined = Task.WhenAll(tasksArray)

        ' If you want to bail on cancel, use WhenAny with a cancellation task or catch TaskCanceledException.
        Dim completed = Await Task.WhenAny(combined)

        ' Retrieve results/propagate exceptions
        If completed Is combined Then

            Try
                ' Awaiting the combined task would rethrow the first fault or cancellation, but
                ' the exception is discarded, so True is returned however the tasks ended.
                Await combined
            Catch
            End Try
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' WhenAny does not rethrow, so this returns True once the task ends, whether it succeeded,
    ''' faulted or was cancelled. An unknown id also returns True, because it is treated as already
    ''' finished.
    ''' </summary>
    Public Shared Async Function AwaitOneAsync(id As Guid) As Task(Of Boolean)

        Dim found As TrackedTask = Nothing
        If DX._tasks.TryGetValue(id, found) Then

            Dim completedTask = Await Task.WhenAny(found.Task)
            Return completedTask Is found.Task
        Else
            ' Task could be rejected (removed already)
            Return True
        End If

    End Function

#End Region
End Class
