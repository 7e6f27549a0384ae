' Stand-in for SQL Server Express LocalDB's command-line tool (SqlLocalDB.exe): it keeps the list of
' instances that create/delete change and prints it for info. No SQL Server runs on these machines, so
' connecting to an instance still fails. Commands the program uses: info, create, start, stop, delete.
' The list is a text file, one instance name a line: the environment variable DX_SQLLOCALDB_INSTANCES
' names it, else it is <local application data>/SqlLocalDB/instances.txt.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        Dim command = If(args.Length > 0, args(0).ToLowerInvariant, "")
        Dim name = If(args.Length > 1, args(1), "")
        Dim instances = ReadInstances()
        Dim known = instances.FirstOrDefault(Function(i) String.Equals(i, name, StringComparison.OrdinalIgnoreCase))

        Select Case command
            Case "info"
                ' Lines end in CR LF as on Windows: callers split the output on vbCrLf.
                For Each instance In instances
                    WriteLine(Console.Out, instance)
                Next
                Return 0

            Case "create"
                If name = "" Then Return Fail("Creation of LocalDB instance failed: no instance name given.")
                ' An instance that already exists is left as it is.
                If known Is Nothing Then
                    instances.Add(name)
                    WriteInstances(instances)
                End If
                WriteLine(Console.Out, $"LocalDB instance ""{name}"" created with version 16.0.1000.6.")
                Return 0

            Case "start", "stop", "delete"
                If known Is Nothing Then
                    Return Fail($"{StrConv(command, VbStrConv.ProperCase)} of LocalDB instance ""{name}"" failed because of the following error:" & vbCrLf &
                                "The specified LocalDB instance does not exist.")
                End If
                If command = "delete" Then
                    instances.Remove(known)
                    WriteInstances(instances)
                End If
                WriteLine(Console.Out, $"LocalDB instance ""{known}"" {If(command = "stop", "stopped", command.TrimEnd("e"c) & "ed")}.")
                Return 0

            Case Else
                Return Fail("Usage: SqlLocalDB info | create <instance> | start <instance> | stop <instance> | delete <instance>")
        End Select
    End Function

    Private Function InstanceFile() As String
        Dim path = Environment.GetEnvironmentVariable("DX_SQLLOCALDB_INSTANCES")
        If String.IsNullOrEmpty(path) Then
            path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SqlLocalDB", "instances.txt")
        End If
        Return path
    End Function

    Private Function ReadInstances() As List(Of String)
        Dim path = InstanceFile()
        If Not File.Exists(path) Then Return New List(Of String)
        Return File.ReadAllLines(path).Where(Function(l) l.Trim <> "").ToList
    End Function

    Private Sub WriteInstances(instances As List(Of String))
        Dim path = InstanceFile()
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllLines(path, instances)
    End Sub

    Private Function Fail(message As String) As Integer
        WriteLine(Console.Error, message)
        Return 1
    End Function

    Private Sub WriteLine(writer As TextWriter, text As String)
        writer.Write(text & vbCrLf)
    End Sub

End Module
