' Stand-ins for the servers behind the program's HTTP API, SuccessFactors OData (V2 and V4) and SAP
' SOAP connections: start-up. One program, the first argument chooses the server:
'   mono ServiceStubs.exe api   PORT DATAFOLDER --user U --password P [--header Name:Value]...
'                               [--array-root NAME] [--key FIELD] [--seed FOLDER]
'   mono ServiceStubs.exe odata PORT DATAFOLDER --user U --password P [--company C] [--client-id ID]
'                               [--client-cert FILE] [--page-size N] [--v2-path P] [--v4-path P] [--seed FOLDER]
'   mono ServiceStubs.exe sap   PORT DATAFOLDER --user U --password P [--http] [--seed FOLDER]
' Each listens on 127.0.0.1:PORT and keeps its data as JSON files in DATAFOLDER. --seed copies the
' files of a seed folder into DATAFOLDER first (same-named files are overwritten, others kept).
Imports System.IO

Public Module Program

    Public Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 3 OrElse Not Integer.TryParse(args(1), port) Then
            Console.Error.WriteLine("usage: ServiceStubs.exe api|odata|sap PORT DATAFOLDER --user U --password P [options] (see Program.vb)")
            Return 2
        End If
        Dim options As New StubOptions(args.Skip(3))
        Dim dataFolder = Path.GetFullPath(args(2))
        Directory.CreateDirectory(dataFolder)
        If options.Has("seed") Then CopyFolder(Path.GetFullPath(options.Value("seed")), dataFolder)
        If Not options.Has("user") OrElse Not options.Has("password") Then
            Console.Error.WriteLine("--user and --password are required")
            Return 2
        End If

        Dim server As StubServer
        Select Case args(0).ToLowerInvariant()
            Case "api"
                server = New ApiServer(dataFolder, options)
            Case "odata"
                server = New ODataServer(dataFolder, options)
            Case "sap"
                server = New SapServer(dataFolder, options)
            Case Else
                Console.Error.WriteLine($"Unknown mode {args(0)}: use api, odata or sap")
                Return 2
        End Select
        Dim scheme = If(args(0).ToLowerInvariant() = "sap" AndAlso Not options.Has("http"), "https", "http")
        server.Run(scheme, port)
        Return 0
    End Function

    Private Sub CopyFolder(source As String, target As String)
        If Not Directory.Exists(source) Then Throw New DirectoryNotFoundException($"Seed folder not found: {source}")
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim destination = Path.Combine(target, file.Substring(source.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(destination))
            IO.File.Copy(file, destination, True)
        Next
    End Sub

End Module

''' <summary>
''' The "--name value" and "--flag" options after the data folder; a name may repeat.
''' </summary>
Public Class StubOptions
    Private ReadOnly Values As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(args As IEnumerable(Of String))
        Dim list = args.ToList()
        Dim i = 0
        Do While i < list.Count
            If Not list(i).StartsWith("--") Then Throw New ArgumentException($"Unexpected argument {list(i)}")
            Dim name = list(i).Substring(2)
            If Not Values.ContainsKey(name) Then Values(name) = New List(Of String)
            If i + 1 < list.Count AndAlso Not list(i + 1).StartsWith("--") Then
                Values(name).Add(list(i + 1))
                i += 2
            Else
                i += 1
            End If
        Loop
    End Sub

    Public Function Has(name As String) As Boolean
        Return Values.ContainsKey(name)
    End Function

    Public Function Value(name As String, Optional defaultValue As String = Nothing) As String
        If Not Values.ContainsKey(name) OrElse Values(name).Count = 0 Then Return defaultValue
        Return Values(name).Last()
    End Function

    Public Function All(name As String) As List(Of String)
        If Not Values.ContainsKey(name) Then Return New List(Of String)
        Return Values(name)
    End Function
End Class
