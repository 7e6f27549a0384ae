Imports System.Net
Imports System.Net.Sockets

<Assembly: Xunit.TestCollectionOrderer("BririNia.Tests.StartCloudFirst", "BririNia.Tests")>
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared pieces of the tests: the repository's folders, a stand-in server started under Mono on a free
''' port, and one signed-in session against the cloud API stand-in for the whole test run.
''' </summary>
Public Module TestSupport

    Public ReadOnly Property RepoRoot As String
        Get
            Dim Dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Do Until Dir Is Nothing OrElse File.Exists(Path.Combine(Dir.FullName, "BririNia.sln"))
                Dir = Dir.Parent
            Loop
            Return Dir.FullName
        End Get
    End Property

    Public Function StubExe(Project As String) As String
        Dim Bin = Path.Combine(RepoRoot, "stubs", Project, "bin", "Debug")
        Return If(File.Exists(Path.Combine(Bin, Project & ".exe")), Path.Combine(Bin, Project & ".exe"), Path.Combine(Bin, "net48", Project & ".exe"))
    End Function

    Public Function FreePort() As Integer
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Dim Port = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
        Return Port
    End Function

    Public Function NewTempFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), "dxtest-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' The cloud API stand-in with its seed data, started once, and the program signed in against it the way a
    ''' background run signs in (EC2USER and EC2LICENCE). SSAPI reads the SmartSuiteAPI setting once, so every
    ''' test that talks to the cloud shares this session.
    ''' </summary>
    Public ReadOnly CloudPort As Integer = StartCloud()
    Public Const CloudUser As String = "test@example.com"
    Public Const CloudPassword As String = "Test-Passw0rd!"
    Private CloudSignedIn As Boolean

    Private Function StartCloud() As Integer
        Dim Port = FreePort()
        Dim Server = New StubProcess(StubExe("CloudApi"), $"{Port} ""{NewTempFolder()}"" --seed ""{Path.Combine(RepoRoot, "stubs", "CloudApi", "data")}""", Port)
        Global.BririNia.My.MySettings.Default.SmartSuiteAPI = $"http://127.0.0.1:{Port}/"
        Return Port
    End Function

    Public Function SignInToCloud() As Boolean
        SyncLock GetType(TestSupport)
            If CloudPort > 0 AndAlso Not CloudSignedIn Then
                Environment.SetEnvironmentVariable("DX_COGNITO_USERS", Path.Combine(RepoRoot, "stubs", "cognito-users.json"))
                Environment.SetEnvironmentVariable("EC2USER", CloudUser)
                Environment.SetEnvironmentVariable("EC2LICENCE", BL_DXSecurityAES.EncryptPassword(CloudPassword, "DX"))
                CloudSignedIn = Task.Run(Function() SSAPI.LogIn()).GetAwaiter.GetResult()
            End If
            Return CloudSignedIn
        End SyncLock
    End Function

    ''' <summary>
    ''' Types each text into a grid as a user does: a click on the given column of the grid's new row (Tab moves on to
    ''' that column if the click leaves an earlier one current), then each text ended with the key given (Return or Tab).
    ''' </summary>
    Public Sub TypeIntoNewRow(Grid As System.Windows.Forms.DataGridView, Column As Integer, EndKey As System.Windows.Forms.Keys, ParamArray Texts As String())
        Dim GridMethod = Function(Name As String) GetType(System.Windows.Forms.DataGridView).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ClickCell(Grid, Column, Grid.NewRowIndex, System.Windows.Forms.MouseButtons.Left)
        Do While Grid.CurrentCell.ColumnIndex < Column
            GridMethod("ProcessDialogKey").Invoke(Grid, {System.Windows.Forms.Keys.Tab})
        Loop
        For Each Typed In Texts
            Grid.BeginEdit(True)
            Grid.EditingControl.Text = Typed
            GridMethod("ProcessDialogKey").Invoke(Grid, {EndKey})
        Next
    End Sub

    ''' <summary>
    ''' Clicks a grid's cell with the given mouse button, as a user does.
    ''' </summary>
    Public Sub ClickCell(Grid As System.Windows.Forms.DataGridView, Column As Integer, Row As Integer, Button As System.Windows.Forms.MouseButtons)
        Dim Cell = Grid.GetCellDisplayRectangle(Column, Row, False)
        For Each Name In {"OnMouseDown", "OnMouseUp"}
            RaiseMouse(Grid, Name, Cell.X + 5, Cell.Y + 5, Button)
        Next
    End Sub

    ''' <summary>
    ''' Raises a control's mouse event (OnMouseDown, OnMouseClick, ...) at a point of the control, as a click does.
    ''' </summary>
    Public Sub RaiseMouse(Target As System.Windows.Forms.Control, Name As String, X As Integer, Y As Integer, Optional Button As System.Windows.Forms.MouseButtons = System.Windows.Forms.MouseButtons.Left)
        GetType(System.Windows.Forms.Control).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {New System.Windows.Forms.MouseEventArgs(Button, 1, X, Y, 0)})
    End Sub
End Module

''' <summary>
''' A stand-in server (stubs/) run under Mono until the test process ends.
''' </summary>
Public Class StubProcess
    Implements IDisposable

    Private ReadOnly Proc As Process

    Public Sub New(Exe As String, Arguments As String, Port As Integer)
        Proc = Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" {Arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        AddHandler Proc.OutputDataReceived, Sub(s, e) Return
        AddHandler Proc.ErrorDataReceived, Sub(s, e) Return
        Proc.BeginOutputReadLine()
        Proc.BeginErrorReadLine()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) Dispose()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(s, e) Dispose()
        Dim Until = Date.UtcNow.AddSeconds(30)
        Do
            Try
                Using C As New TcpClient("127.0.0.1", Port)
                    Exit Do
                End Using
            Catch ex As SocketException
                If Proc.HasExited OrElse Date.UtcNow > Until Then Throw New InvalidOperationException($"{Exe} did not start on port {Port}")
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Proc.HasExited Then Proc.Kill()
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' xunit creates the assembly's collection orderer before any test runs: it starts the cloud stand-in first, so that
''' SSAPI, which reads the SmartSuiteAPI setting once, points at it whatever test touches the program first.
''' </summary>
Public Class StartCloudFirst
    Implements Xunit.ITestCollectionOrderer

    Public Sub New()
        If CloudPort = 0 Then Throw New InvalidOperationException("The cloud stand-in did not start")
    End Sub

    Public Function OrderTestCollections(TestCollections As IEnumerable(Of Xunit.Abstractions.ITestCollection)) As IEnumerable(Of Xunit.Abstractions.ITestCollection) Implements Xunit.ITestCollectionOrderer.OrderTestCollections
        Return TestCollections
    End Function

End Class
