' Moves files between local disk and an SFTP server and lists directory contents on either side.
' Failures are reported through the caller's DXstatus rather than thrown. Both directory readers
' fill the same four-column table from GetFieldsForDirectory. SendSFTP either compresses the local
' source and uploads the result, or downloads into a local file and decompresses it into the
' target. The source of the transfer (local when sending, remote when receiving) can then get a
' timestamp suffix or move into an Archived folder beside it. Each call opens and closes its own
' SftpClient, so no connection is shared between calls.
Imports System.IO
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports System.Threading
Public Class SFTPCommunication
    ''' <summary>
    ''' Builds the empty schema shared by ReadLocalDirectory and ReadDirectory, so callers can
    ''' handle local and remote listings the same way.
    ''' </summary>
    Public Shared Function GetFieldsForDirectory() As DataTable
        Dim DT As New DataTable
        DT.Columns.AddRange(New List(Of DataColumn) From {
        New DataColumn("FileName", GetType(String)),
        New DataColumn("FileSize", GetType(Long)),
        New DataColumn("LastWriteTime", GetType(DateTime)),
        New DataColumn("IsDirectory", GetType(Boolean))}.ToArray)
        ' Only FileSize may be null, because directory rows are added without a size.
        DT.Columns("FileSize").AllowDBNull = True
        Return DT
    End Function
    ''' <summary>
    ''' Lists subfolders first, then files, using full paths. On any error it logs and returns
    ''' Nothing instead of a partial table, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function ReadLocalDirectory(DXO As _BL_GENERICITem_BaseClass, FilePath As String) As DataTable
        Dim DT As DataTable = GetFieldsForDirectory()
        Try
            Dim DI As DirectoryInfo = New DirectoryInfo(FilePath)
            Dim DIlistdir As IEnumerable(Of DirectoryInfo) = DI.GetDirectories().AsEnumerable
            Dim DIlistfile As IEnumerable(Of FileInfo) = DI.GetFiles.AsEnumerable

            For Each Dir As DirectoryInfo In DIlistdir
                DT.Rows.Add(Dir.FullName, Nothing, Dir.LastWriteTime, True)
            Next
            For Each Fil As FileInfo In DIlistfile
                DT.Rows.Add(Fil.FullName, Fil.Length, Fil.LastWriteTime, False)
            Next
            Return DT

        Catch ex As Exception
            DXO.DXstatus.Add(C_Message.Level.xError, $"Unable to get Local Directory Information", ex, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True when the transfer and the post-processing finished, and False after logging any
    ''' failure. A Direction other than Send or Receive does nothing and still returns True.
    ''' </summary>
    Public Shared Async Function SendSFTP(DXO As BLS_NewSend_SFTPFile, DXC As BLC_SFTP, Direction As BLS_NewSend_SFTPFile.EnumSendReceive, CompressionMethod As DXCompression.EnumCompressionType, CompressionJelszo As String, SourceFilePath As String, TargetFilePath As String, CT As CancellationToken) As Task(Of Boolean)
        Dim TmpCompressedOrDecompressedFile As String = Nothing
        ' This call sits outside the Try, so an exception here reaches the caller instead of being
        ' logged.
        Dim SFTPFileConnectionInfo As Renci.SshNet.ConnectionInfo = DXC.GetConnectionInfo()
        Try
            Using Client As SftpClient = New SftpClient(SFTPFileConnectionInfo)
                Try
                    Client.Connect()
                    Select Case Direction
                        Case BLS_NewSend_SFTPFile.EnumSendReceive.Send
                            ' ConvertFile yields the path of the file to upload, or Nothing on
                            ' failure, in which case nothing is sent.
                            Dim TmpFileName As String = CommonConvertFile.ConvertFile(DXO, CommonConvertFile.Compressiondirection.Compress, CompressionMethod, SourceFilePath, CompressionJelszo, TmpCompressedOrDecompressedFile)
                            If TmpFileName Is Nothing Then
                                DXO.DXstatus.Add(C_Message.Level.xError, "File copy/compression failed", C_Message.InteractionLevel.TechnicalSilent)
                                Return False
                            Else
                                DXO.DXstatus.Add(C_Message.Level.xInformation, "File copy/decompression succeeded", C_Message.InteractionLevel.TechnicalSilent)
                            End If
                            ' The converted file is uploaded, not SourceFilePath itself, so
                            ' compression is applied before the transfer.
                            Using FStr As System.IO.FileStream = File.OpenRead(TmpFileName)
                                Await Client.UploadFileAsync(FStr, TargetFilePath, CT)
                            End Using
                            'upload file
                            Dim LocalRenameSuffix As String = $"_{Format(Now, "yyyyMMdd_HHmmss")}"
                            ' The local source is renamed only after the upload completed. If the
                            ' move fails, the outer Catch returns False even though the remote
                            ' copy exists.
                            Select Case DXO.PostFileProcessing
                                Case BLS_NewSend_SFTPFile.PostFileProcessingMode.Rename
                                    File.Move(SourceFilePath, SourceFilePath & LocalRenameSuffix)
                                Case BLS_NewSend_SFTPFile.PostFileProcessingMode.RenameAndArchive
                                    ' Archiving puts the file in an Archived subfolder of its own
                                    ' folder, for example report.csv moves to
                                    ' Archived\report.csv_yyyyMMdd_HHmmss.
                                    Dim LocalArchiveFolder As String = Path.GetDirectoryName(SourceFilePath) & "\Archived\"
                                    If Not Directory.Exists(LocalArchiveFolder) Then Directory.CreateDirectory(LocalArchiveFolder)
                                    File.Move(SourceFilePath, Path.Combine(LocalArchiveFolder, Path.GetFileName(SourceFilePath) & LocalRenameSuffix))
                            End Select
#Disable Warning IDE0035 ' Remove unreachable code
                        Case BLS_NewSend_SFTPFile.EnumSendReceive.Receive
#Enable Warning IDE0035 ' Remove unreachable code
                            ' The download lands in a temporary name chosen by compression type.
                            ' With None it is TargetFilePath itself, and no extra suffix is added.
                            Dim ReceivedZip As String = Nothing
                            Select Case CompressionMethod
                                Case DXCompression.EnumCompressionType.None
                                    ReceivedZip = TargetFilePath
                                Case DXCompression.EnumCompressionType.ZipCompression, DXCompression.EnumCompressionType.ZipCompressionWithPassword, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword
                                    ReceivedZip = $"{TargetFilePath}.Zip"
                                Case Else
                                    ReceivedZip = $"{TargetFilePath}Compressed"
                            End Select

                            Using FStr As FileStream = File.Create(ReceivedZip)
                                Await Client.DownloadFileAsync(SourceFilePath, FStr, CT)
                                'donwload file
                            End Using
                            ' The downloaded file is registered for cleanup before decompression,
                            ' so it is listed even if decompression fails. With no compression,
                            ' this entry is the target file.
                            DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.ImportedFromExternalSystem, "SFTP Received File", ReceivedZip)
                            Dim DECFilename As String = CommonConvertFile.ConvertFile(DXO, CommonConvertFile.Compressiondirection.Decompress, CompressionMethod, ReceivedZip, CompressionJelszo, TargetFilePath)
                            If DECFilename Is Nothing Then
                                DXO.DXstatus.Add(C_Message.Level.xError, "File copy/decompression failed", C_Message.InteractionLevel.TechnicalSilent)
                                Return False
                            Else
                                DXO.DXstatus.Add(C_Message.Level.xInformation, "File copy/decompression succeeded", C_Message.InteractionLevel.TechnicalSilent)
                            End If
                            Dim RemoteRenameSuffix As String = $"_{Format(Now, "yyyyMMdd_HHmmss")}"
                            Select Case DXO.PostFileProcessing
                                Case BLS_NewSend_SFTPFile.PostFileProcessingMode.RenameAndArchive
                                    ' GetDirectoryName may return local separators, so they are
                                    ' turned back into forward slashes. A path with no directory
                                    ' part gives "/Archived/". For example, "/in/data.csv" yields
                                    ' "/in/Archived/".
                                    Dim RemoteArchiveFolder As String = If(Path.GetDirectoryName(SourceFilePath), "").Replace("\", "/") & "/Archived/"
                                    If Not Await Client.ExistsAsync(RemoteArchiveFolder, CT) Then
                                        Await Client.CreateDirectoryAsync(RemoteArchiveFolder, CT)
                                    End If
                                    ' RenameFileAsync moves the remote source into the archive
                                    ' folder with the same timestamp suffix form used for local
                                    ' files.
                                    Await Client.RenameFileAsync(SourceFilePath, RemoteArchiveFolder & Path.GetFileName(SourceFilePath) & RemoteRenameSuffix, CT)
                                Case BLS_NewSend_SFTPFile.PostFileProcessingMode.Rename
                                    Await Client.RenameFileAsync(SourceFilePath, SourceFilePath & RemoteRenameSuffix, CT)
                            End Select
                        Case Else
                    End Select
                Catch ex As Exception
                    ' Rethrowing lets the Finally disconnect first, then the outer Catch logs the
                    ' exception and returns False. Cancellation through CT ends the same way.
                    Throw
                Finally
                    Client.Disconnect()
                End Try
                ' Reached only when no exception occurred and no earlier Return ran.
                Return True
            End Using
        Catch ex As Exception
            DXO.DXstatus.Add(C_Message.Level.xError, $"SFTP transfer failed {ex.ToString}", C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try
    End Function

    Public Shared Async Function ReadDirectory(DXO As _BL_GENERICITem_BaseClass, DXC As BLC_SFTP, FilePath As String, CT As CancellationToken) As Task(Of DataTable)
        Dim DT As DataTable = GetFieldsForDirectory()
        Dim SFTPFileConnectionInfo As Renci.SshNet.ConnectionInfo = DXC.GetConnectionInfo()
        Try
            Using Client As SftpClient = New SftpClient(SFTPFileConnectionInfo)
                Client.Connect()
                ' ToListAsync collects the whole listing before any row is added. Remote rows hold
                ' the bare entry name, unlike the full paths in the local listing.
                Dim DIlistdir As IAsyncEnumerable(Of Sftp.ISftpFile) = Client.ListDirectoryAsync(FilePath, CT)
                For Each File As Sftp.ISftpFile In Await DIlistdir.ToListAsync(CT)
                    DT.Rows.Add(File.Name, File.Length, File.LastWriteTime, File.IsDirectory)
                Next
                Return DT
            End Using
        Catch ex As Exception
            ' On error the partly filled table is discarded and Nothing is returned.
            DXO.DXstatus.Add(C_Message.Level.xError, "Unable to Read SFTP Directory Information ", ex, C_Message.InteractionLevel.TechnicalSilent)
        End Try
        Return Nothing
    End Function
End Class
