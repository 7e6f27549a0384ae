' Stand-in for the program's cloud API: start-up. Usage:
'   mono CloudApi.exe PORT DATAFOLDER [--seed SEEDFOLDER]
' Serves http://127.0.0.1:PORT/ with objects, documents and schedules kept in DATAFOLDER. With
' --seed, the files of SEEDFOLDER are copied into DATAFOLDER first (same-named files are
' overwritten, others kept); its objects are stored the way a save stores them, so each gets
' the time it was stored as lastModifiedAt and its owner as lastModifiedBy.
Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes

Public Module Program

    Public Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 2 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: CloudApi.exe PORT DATAFOLDER [--seed SEEDFOLDER]")
            Return 2
        End If
        Dim dataFolder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(dataFolder)
        For i = 2 To args.Length - 2
            If args(i) = "--seed" Then CopyFolder(Path.GetFullPath(args(i + 1)), dataFolder)
        Next
        Dim server As New CloudServer(port, dataFolder)
        server.Run()
        Return 0
    End Function

    Private Sub CopyFolder(source As String, target As String)
        If Not Directory.Exists(source) Then Throw New DirectoryNotFoundException($"Seed folder not found: {source}")
        Dim objects As New ObjectStore(target)
        Dim objectFolder = Path.Combine(source, "objects")
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            If file.StartsWith(objectFolder & Path.DirectorySeparatorChar, StringComparison.Ordinal) AndAlso file.EndsWith(".json", StringComparison.Ordinal) Then
                Dim item = CType(JsonNode.Parse(IO.File.ReadAllText(file, Encoding.UTF8)), JsonObject)
                Dim saved As JsonObject = Nothing
                objects.Save(GetText(item, "PK"), GetText(item, "SK"), item, "new", GetText(item, "Owner"), saved)
            Else
                Dim destination = Path.Combine(target, file.Substring(source.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
                Directory.CreateDirectory(Path.GetDirectoryName(destination))
                IO.File.Copy(file, destination, True)
            End If
        Next
    End Sub

End Module
