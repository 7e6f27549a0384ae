Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports BririNia
Imports Microsoft.VisualBasic.ApplicationServices
Imports Xunit

''' <summary>
''' The start tests change the program's process-wide state (start parameters, sign-in, environment), so they run
''' on their own, after the tests that run in parallel.
''' </summary>
<CollectionDefinition("Program start", DisableParallelization:=True)>
Public Class ProgramStartCollection
End Class

''' <summary>
''' The program's four start modes, from the first command-line argument (My.MyApplication's Startup and
''' HandleProtocolActivation) through DX.TorvaVioEntry, against the cloud API and LocalDB tool stand-ins.
''' The windowed modes run in this process on a thread with a message loop; the background and chat modes
''' start the program itself, as its users do.
''' </summary>
<Collection("Program start")>
Public Class StartTests

    Private Const SeedOrg As String = "Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01#Org#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a01"
    Private Const SeedScript As String = "PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05#PTM#6f1c2a40-5b7e-4c1d-9a3e-0c5d8e7f1a05"

    Private Shared Function Url(ParamArray Pairs As String()) As String
        Dim Query As New List(Of String)
        For i = 0 To Pairs.Length - 1 Step 2
            Query.Add($"{Uri.EscapeDataString(Pairs(i))}={Uri.EscapeDataString(Pairs(i + 1))}")
        Next
        Return "SMARTDATA://open?" & String.Join("&", Query)
    End Function

    ''' <summary>
    ''' What the program does when it starts: its Startup handler with the command line, on fresh start parameters.
    ''' </summary>
    Private Shared Sub Startup(ParamArray CommandLine As String())
        ' The cloud stand-in first: the program reads its address once, when it first uses the cloud API.
        Assert.True(CloudPort > 0)
        DX.InitialGlobalExecutionParameters = New ExecutionParameters
        Dim Handler = GetType(Global.BririNia.My.MyApplication).GetMethod("MyApplication_Startup", BindingFlags.NonPublic Or BindingFlags.Instance)
        Handler.Invoke(New Global.BririNia.My.MyApplication, {Nothing, New StartupEventArgs(New ReadOnlyCollection(Of String)(CommandLine))})
        ' Startup reloads the settings; this test process has no settings file of the program's, so the settings take
        ' the program's defaults, as the program's own settings do.
        For Each Setting In GetType(Global.BririNia.My.MySettings).GetProperties.Where(Function(p) p.GetCustomAttribute(Of Configuration.DefaultSettingValueAttribute) IsNot Nothing AndAlso p.CanWrite)
            If String.IsNullOrEmpty(CStr(Setting.GetValue(Global.BririNia.My.MySettings.Default))) Then
                Setting.SetValue(Global.BririNia.My.MySettings.Default, Convert.ChangeType(Setting.GetCustomAttribute(Of Configuration.DefaultSettingValueAttribute).Value, Setting.PropertyType, Globalization.CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

    <Theory>
    <InlineData("", ExecutionParameters.EnumSmartDataApplicationMode.UserCloudObjectMaintenance, "", "")>
    <InlineData("SMARTDATA://open?LocalScript=%2Ftmp%2Fmy%20script.dxt&CustomerSSObjectKey=Org%23A%23Org%23A", ExecutionParameters.EnumSmartDataApplicationMode.DXStartFromShortCut, "LocalScript", "/tmp/my script.dxt")>
    <InlineData("SMARTDATA://open?Background=yes&ExecutingSSObjectKey=PTM%23B%23PTM%23B&Info=EC2", ExecutionParameters.EnumSmartDataApplicationMode.DXBackgroundExecution, "ExecutingSSObjectKeyString", "PTM#B#PTM#B")>
    <InlineData("SMARTDATA://open?FRG8=AIChat", ExecutionParameters.EnumSmartDataApplicationMode.UserCloudObjectMaintenance, "FRG8", "AIChat")>
    Public Sub Startup_TakesTheModeAndItsValuesFromTheProtocolUrl(CommandLine As String, Mode As ExecutionParameters.EnumSmartDataApplicationMode, Parameter As String, Expected As String)
        Startup(If(CommandLine = "", New String() {}, {CommandLine}))
        Assert.Equal(Mode, DX.InitialGlobalExecutionParameters.ExecutionMode)
        If Parameter <> "" Then Assert.Equal(Expected, GetType(ExecutionParameters).GetProperty(Parameter).GetValue(DX.InitialGlobalExecutionParameters))
    End Sub

#Region "Windowed modes, in this process"

    ''' <summary>
    ''' One thread with a message loop for all the windowed starts, as the program's forms have (Mono's forms keep to
    ''' the thread that runs the loop). Every 100 ms the open forms are handed to the current Answer, which stands in for
    ''' the user at dialogs (the sign-in dialog, message boxes) and returns True for a form it has answered.
    ''' </summary>
    Private Shared ReadOnly UiThread As Control = StartUiThread()
    Private Shared Answer As Func(Of Form, Boolean) = Function(f) False

    Private Shared Function StartUiThread() As Control
        Dim Ready As New ManualResetEventSlim
        Dim Marshal As Control = Nothing
        Dim LoopThread As New Thread(
            Sub()
                Marshal = New Control
                Marshal.CreateControl()
                Dim Answered As New HashSet(Of Form)
                Dim UserAtTheScreen As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler UserAtTheScreen.Tick, Sub()
                                                     For Each Open In Application.OpenForms.Cast(Of Form).ToList
                                                         If Not Answered.Contains(Open) AndAlso Answer(Open) Then Answered.Add(Open)
                                                     Next
                                                 End Sub
                UserAtTheScreen.Start()
                Ready.Set()
                Application.Run()
            End Sub) With {.IsBackground = True}
        LoopThread.SetApartmentState(ApartmentState.STA)
        LoopThread.Start()
        Ready.Wait()
        Return Marshal
    End Function

    ''' <summary>
    ''' Runs Work on the message-loop thread, with Answer at the screen, and returns when Work is done.
    ''' </summary>
    Private Shared Sub WithMessageLoop(Work As Func(Of Task), AnswerWith As Func(Of Form, Boolean))
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Done As New ManualResetEventSlim
        Answer = AnswerWith
        UiThread.BeginInvoke(New Action(Async Sub()
                                            Try
                                                Await Work()
                                            Catch ex As Exception
                                                Failure = ExceptionDispatchInfo.Capture(ex)
                                            End Try
                                            Done.Set()
                                        End Sub))
        Assert.True(Done.Wait(TimeSpan.FromMinutes(2)), "The start did not finish within two minutes")
        Answer = Function(f) False
        Failure?.Throw()
    End Sub

    ''' <summary>
    ''' Answers a message box (Mono's MessageBox form) with No, which also closes a box that has only OK.
    ''' </summary>
    Private Shared Function AnswerMessageBox(Open As Form) As Boolean
        If Open.GetType.Name <> "MessageBoxForm" Then Return False
        Open.DialogResult = DialogResult.No
        Return True
    End Function

    ''' <summary>
    ''' Types the password into the program's sign-in dialog and presses OK (Nothing: closes the dialog unanswered).
    ''' </summary>
    Private Shared Function AnswerSignIn(Password As String) As Func(Of Form, Boolean)
        Return Function(Open)
                   If AnswerMessageBox(Open) Then Return True
                   Dim SignIn = TryCast(Open, VDXPassWord)
                   If SignIn Is Nothing OrElse Not SignIn.Visible Then Return False
                   If Password Is Nothing Then
                       SignIn.Close()
                   Else
                       SignIn.TextBoxPassword.Text = Password
                       SignIn.ButtonOK.PerformClick()
                   End If
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' A start without EC2USER signs in as a user, through the sign-in dialog; the tests' shared session uses EC2USER.
    ''' </summary>
    Private Shared Sub AsAUserAtTheScreen(Work As Action)
        Dim Ec2User = Environment.GetEnvironmentVariable("EC2USER")
        Environment.SetEnvironmentVariable("EC2USER", Nothing)
        SSAPI.LogOff()
        Try
            Work()
        Finally
            Environment.SetEnvironmentVariable("EC2USER", Ec2User)
            Task.Run(Function() SSAPI.LogIn()).GetAwaiter.GetResult()
        End Try
    End Sub

    Private Shared Async Function Eventually(Condition As Func(Of Boolean)) As Task
        Dim Until = Date.UtcNow.AddSeconds(30)
        Do Until Condition() OrElse Date.UtcNow > Until
            Await Task.Delay(100)
        Loop
    End Function

    <Fact>
    Public Sub NoArgument_SignInDialogThenTheCloudWindowWithTheCustomersTree()
        Assert.True(SignInToCloud())
        AsAUserAtTheScreen(
            Sub()
                Startup()
                ' Startup reloads the settings from the user's settings file; these are the values it would hold.
                Global.BririNia.My.MySettings.Default.RegisteredEmail = CloudUser
                Global.BririNia.My.MySettings.Default.LastCustomerKey = SeedOrg
                WithMessageLoop(
                    Async Function()
                        Assert.True(Await DX.TorvaVioEntry(DX.InitialGlobalExecutionParameters))
                        Dim Window = Assert.IsType(Of VMainCloudWorker)(DX.MainForm)
                        Try
                            Assert.True(Window.Visible)
                            Assert.Equal(SSAPI.EnumAuthenticationMode.User, SSAPI.AuthenticationMode)
                            ' The window fills its tree after it is shown: the Default Development view, whose filters
                            ' keep the user's scripts changed in the last 30 days, shows the seeded customer.
                            Await Eventually(Function() Window.TreeViewCustomer.Nodes.Count > 0 AndAlso Window.TreeViewCustomer.Nodes(0).Nodes.Count > 0)
                            Assert.Equal("Customer", Window.TreeViewCustomer.Nodes(0).Text)
                            Assert.Equal("Demo Customer", Window.TreeViewCustomer.Nodes(0).Nodes(0).Text)
                        Finally
                            Window.Dispose()
                        End Try
                    End Function, AnswerSignIn(CloudPassword))
            End Sub)
    End Sub

    <Theory>
    <InlineData("Wrong-Passw0rd!")>
    <InlineData(Nothing)>
    Public Sub NoArgument_AFailedOrCancelledSignIn_OpensTheCloudWindowOffline(Password As String)
        Assert.True(SignInToCloud())
        AsAUserAtTheScreen(
            Sub()
                Startup()
                Global.BririNia.My.MySettings.Default.RegisteredEmail = CloudUser
                WithMessageLoop(
                    Async Function()
                        Assert.True(Await DX.TorvaVioEntry(DX.InitialGlobalExecutionParameters))
                        Dim Window = Assert.IsType(Of VMainCloudWorker)(DX.MainForm)
                        Try
                            Assert.True(Window.Visible)
                            Assert.Equal(SSAPI.EnumAuthenticationMode.WorkingOffLine, SSAPI.AuthenticationMode)
                        Finally
                            Window.Dispose()
                        End Try
                    End Function, AnswerSignIn(Password))
            End Sub)
    End Sub

    ''' <summary>
    ''' The LocalDB tool stand-in on PATH: the program looks for SqlLocalDB.exe in PATH split on ';' and starts
    ''' "sqllocaldb" through the system's ':'-separated PATH, so the folder goes first with a ';' and again after it.
    ''' </summary>
    Private Shared Sub WithLocalDbTool(Work As Action)
        Dim Tool = IO.Path.GetDirectoryName(StubExe("SqlLocalDB"))
        Dim OldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", $"{Tool};:{Tool}:{OldPath}")
        Environment.SetEnvironmentVariable("DX_SQLLOCALDB_INSTANCES", IO.Path.Combine(NewTempFolder(), "instances.txt"))
        Try
            Work()
        Finally
            Environment.SetEnvironmentVariable("PATH", OldPath)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the shortcut mode with the URL and returns the name of the script the script window opened with.
    ''' </summary>
    Private Shared Function ScriptWindowStartedWith(StartUrl As String) As String
        Dim ScriptName As String = Nothing
        WithLocalDbTool(
            Sub()
                AsAUserAtTheScreen(
                    Sub()
                        Startup(StartUrl)
                        Global.BririNia.My.MySettings.Default.RegisteredEmail = CloudUser
                        WithMessageLoop(
                            Async Function()
                                Assert.True(Await DX.TorvaVioEntry(DX.InitialGlobalExecutionParameters))
                                Dim Window = Assert.IsType(Of VScriptWorker)(DX.MainForm)
                                Try
                                    Assert.True(Window.Visible)
                                    ScriptName = VScriptWorker.MyScript.ObjectName
                                Finally
                                    Window.Dispose()
                                End Try
                            End Function, AnswerSignIn(CloudPassword))
                    End Sub)
            End Sub)
        Return ScriptName
    End Function

    ''' <summary>
    ''' A script saved by the program's own local save (no dialog: the project was saved before, so the save reuses
    ''' its folder), read back by the shortcut start.
    ''' </summary>
    <Fact>
    Public Sub Shortcut_LocalScript_OpensTheScriptWindowWithThatScript()
        Assert.True(SignInToCloud())
        Dim Script As New BL_Project With {.Name = "Start Test Script", .LastSavedPath = IO.Path.Combine(NewTempFolder(), "earlier.dxt")}
        DX.ScriptWorker.SaveScriptLocally(Script, CScriptWorker.DXFileTypeOption.Template, False)
        Dim File = IO.Path.Combine(IO.Path.GetDirectoryName(Script.LastSavedPath), "Start Test Script.dxt")
        Assert.True(IO.File.Exists(File))

        Assert.Equal("Start Test Script", ScriptWindowStartedWith(Url("LocalScript", File, "CustomerSSObjectKey", SeedOrg)))
    End Sub

    <Fact>
    Public Sub Shortcut_ScriptKeyInTheCloud_OpensTheScriptWindowWithTheCloudScript()
        Assert.True(SignInToCloud())
        Assert.Equal("Hello Script", ScriptWindowStartedWith(Url("ExecutingSSObjectKey", SeedScript, "CustomerSSObjectKey", SeedOrg)))
    End Sub

    <Fact>
    Public Sub Shortcut_WhileSignedIn_OpensTheScriptWindowWithTheCloudScript()
        Assert.True(SignInToCloud())
        VScriptWorker.MyScript = Nothing
        Dim ScriptName As String = Nothing
        WithLocalDbTool(
            Sub()
                Startup(Url("ExecutingSSObjectKey", SeedScript, "CustomerSSObjectKey", SeedOrg))
                WithMessageLoop(
                    Async Function()
                        Assert.True(Await DX.TorvaVioEntry(DX.InitialGlobalExecutionParameters))
                        Dim Window = Assert.IsType(Of VScriptWorker)(DX.MainForm)
                        Try
                            ScriptName = VScriptWorker.MyScript?.ObjectName
                        Finally
                            Window.Dispose()
                        End Try
                    End Function, AddressOf AnswerMessageBox)
            End Sub)
        Assert.Equal("Hello Script", ScriptName)
    End Sub

#End Region

#Region "Background and chat modes: the program itself"

    ''' <summary>
    ''' Starts the program (the assembly these tests load) under Mono with the URL, its settings pointed at the cloud
    ''' stand-in through a user.config, its data folder (settings, logs) in a folder of its own and the LocalDB tool
    ''' stand-in on PATH. Returns the data folder.
    ''' </summary>
    Private Shared Function StartProgram(StartUrl As String, ByRef Program As Process) As String
        Dim Exe = GetType(DX).Assembly.Location
        Dim DataHome = NewTempFolder()
        ' Mono keeps user-scoped settings in <local data>/<company>/<exe>_Url_<SHA-1 of the exe's code base>/user.config.
        Dim Hash = String.Concat(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(AssemblyName.GetAssemblyName(Exe).EscapedCodeBase)).Select(Function(b) b.ToString("x2")))
        Dim SettingsFolder = IO.Path.Combine(DataHome, "BririNia", $"BririNia.exe_Url_{Hash}")
        IO.Directory.CreateDirectory(SettingsFolder)
        IO.File.WriteAllText(IO.Path.Combine(SettingsFolder, "user.config"),
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><userSettings><BririNia.My.MySettings>" &
            $"<setting name=""SmartSuiteAPI"" serializeAs=""String""><value>http://127.0.0.1:{CloudPort}/</value></setting>" &
            "</BririNia.My.MySettings></userSettings></configuration>")

        Dim Tool = IO.Path.GetDirectoryName(StubExe("SqlLocalDB"))
        Dim Start As New ProcessStartInfo("mono", $"""{Exe}"" ""{StartUrl}""") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Start.EnvironmentVariables("XDG_DATA_HOME") = DataHome
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Start.EnvironmentVariables("PATH") = $"{Tool};:{Tool}:{Environment.GetEnvironmentVariable("PATH")}"
        Start.EnvironmentVariables("DX_SQLLOCALDB_INSTANCES") = IO.Path.Combine(DataHome, "instances.txt")
        Start.EnvironmentVariables("DX_COGNITO_USERS") = IO.Path.Combine(RepoRoot, "stubs", "cognito-users.json")
        Start.EnvironmentVariables("EC2USER") = CloudUser
        Start.EnvironmentVariables("EC2LICENCE") = BL_DXSecurityAES.EncryptPassword(CloudPassword, "DX")
        Program = Process.Start(Start)
        AddHandler Program.OutputDataReceived, Sub(s, e) Return
        AddHandler Program.ErrorDataReceived, Sub(s, e) Return
        Program.BeginOutputReadLine()
        Program.BeginErrorReadLine()
        Return DataHome
    End Function

    Private Shared Function ProgramLog(DataHome As String) As String
        Dim Logs = IO.Path.Combine(DataHome, "DX")
        If Not IO.Directory.Exists(Logs) Then Return ""
        Return String.Concat(IO.Directory.GetFiles(Logs, "*.log", IO.SearchOption.AllDirectories).Select(
                             Function(f)
                                 Using Reader As New IO.StreamReader(New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                                     Return Reader.ReadToEnd
                                 End Using
                             End Function))
    End Function

    ''' <summary>
    ''' The background start opens no window: it signs in (EC2USER), loads the script, runs it and ends, with the run's
    ''' outcome in its log; the outcome is the run's own.
    ''' </summary>
    <Fact>
    Public Sub Background_RunsTheScriptEndsAndLogsTheOutcome()
        Assert.True(SignInToCloud())
        Dim Program As Process = Nothing
        Dim DataHome = StartProgram(Url("Background", "YES", "ExecutingSSObjectKey", SeedScript, "CustomerSSObjectKey", SeedOrg), Program)
        Assert.True(Program.WaitForExit(90000), "the background run did not end")
        Assert.Equal(0, Program.ExitCode)
        Dim Log = ProgramLog(DataHome)
        Assert.Contains("Starting AutoStart Script in Background Mode", Log)
        Assert.Contains("Execution finished successfully", Log)
    End Sub

    <Fact>
    Public Sub Background_AFailingRunIsLoggedAsNotFinished()
        Assert.True(SignInToCloud())
        ' A process of the script in the cloud, run from a local copy whose condition cannot be evaluated here.
        Dim Created = Task.Run(Function() SSAPI.CreateProcessForSSObjectAsync(SSObjectKey.GetObjectKey(SeedScript))).GetAwaiter.GetResult()
        Assert.Equal(SSAPI.EnumAPIStatus.OK, Created.APIStatus)
        Dim Script As New BL_Project With {.Name = "Failing Script", .Condition = "1 = 0", .LastSavedPath = IO.Path.Combine(NewTempFolder(), "earlier.dxt")}
        DX.ScriptWorker.SaveScriptLocally(Script, CScriptWorker.DXFileTypeOption.Template, False)

        Dim Program As Process = Nothing
        Dim DataHome = StartProgram(Url("Background", "YES", "ExecutingSSObjectKey", Created.ProcessObject.ToKeyString,
                                        "LocalScript", IO.Path.Combine(IO.Path.GetDirectoryName(Script.LastSavedPath), "Failing Script.dxt")), Program)
        Assert.True(Program.WaitForExit(90000), "the background run did not end")
        Dim Log = ProgramLog(DataHome)
        Assert.Contains("Starting AutoStart Script in Background Mode", Log)
        Assert.Contains("Execution did not finish correctly", Log)
        Assert.DoesNotContain("Execution finished successfully", Log)
    End Sub

    ''' <summary>
    ''' The chat window's page needs the WebView2 runtime, which only Windows has: the window opens and its control's
    ''' failure goes to the program's unexpected-error handler, which logs it.
    ''' </summary>
    <Fact>
    Public Sub AIChat_OpensTheChatWindow_WhosePageCannotBeShownHere()
        Assert.True(SignInToCloud())
        Dim Program As Process = Nothing
        Dim DataHome = StartProgram(Url("FRG8", "AIChat"), Program)
        Try
            Dim Until = Date.UtcNow.AddSeconds(30)
            Do Until ProgramLog(DataHome).Contains("Unexpected Application Error") OrElse Program.HasExited OrElse Date.UtcNow > Until
                Thread.Sleep(200)
            Loop
            Assert.False(Program.HasExited, "the chat window closed")
            Dim Log = ProgramLog(DataHome)
            Assert.Contains("Unexpected Application Error", Log)
            Assert.Contains("WebView2", Log)
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
    End Sub

#End Region

End Class
