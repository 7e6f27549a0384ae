' Converts a file between plain, zip and PGP forms for a _BL_GENERICITem_BaseClass caller, reports
' errors through its DXstatus and adds generated files to the script status cleanup list.
' ConvertFile works on paths: it hands the work to DXCompression and PGPEncryption and returns the
' path of the result, or Nothing. CopyDirectory serves its uncompressed directory case.
' ObsoleteConvertFile runs a byte pipeline instead: it reads and decodes the source, unzips it,
' compresses or encrypts it, can Base64 it, and then writes it out.
Imports System.IO

Public Class CommonConvertFile

    ''' <summary>
    ''' Compress turns the source into the chosen format. Decompress reverses it, and gives a result
    ''' only for None and the three zip types.
    ''' </summary>
    Public Enum Compressiondirection As Integer
        Compress = 0
        Decompress = 1
    End Enum

    ''' <summary>
    ''' Returns the path that holds the result. It returns Nothing when a step fails or when no
    ''' branch matches the direction and method pair, such as decompressing a PGP type.
    ''' </summary>
    Public Shared Function ConvertFile(DXO As _BL_GENERICITem_BaseClass, Direction As Compressiondirection, CompressionMethod As DXCompression.EnumCompressionType, SourceFilePath As String, CompressionPassword As String, Optional TargetFilePath As String = Nothing) As String
        Select Case Direction
            Case Compressiondirection.Compress
                Select Case CompressionMethod
                    Case DXCompression.EnumCompressionType.None
                        ' If there is no target, or the target names the source ignoring case,
                        ' nothing is copied and the source path is returned: in\a.txt and IN\A.TXT
                        ' count as the same file.
                        If TargetFilePath IsNot Nothing AndAlso Not String.Equals(TargetFilePath, SourceFilePath, StringComparison.InvariantCultureIgnoreCase) Then
                            ' A directory source is copied recursively and returned before the
                            ' cleanup registration below, so the directory copy is not added to
                            ' the cleanup list.
                            If Directory.Exists(SourceFilePath) Then
                                CopyDirectory(SourceFilePath, TargetFilePath)
                                Return TargetFilePath
                            End If
                            File.Copy(SourceFilePath, TargetFilePath, True)
                            DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.LocalGeneratedFile, "Copied File", TargetFilePath)
                            Return TargetFilePath
                        End If
                        Return SourceFilePath
                    Case DXCompression.EnumCompressionType.ZipCompression, DXCompression.EnumCompressionType.ZipCompressionWithPassword, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword
                        ' The three zip variants share this branch, and CreateZip gets the
                        ' password and method unchanged. A Nothing result is logged as an error
                        ' with TechnicalForceInteraction.
                        Dim zipFilePath As String = DXCompression.CreateZip(CompressionPassword, SourceFilePath, CompressionMethod, TargetFilePath)
                        If zipFilePath Is Nothing Then
                            DXO.DXstatus.Add(C_Message.Level.xError, "Zip File could not be created", C_Message.InteractionLevel.TechnicalForceInteraction)
                            Return Nothing
                        End If
                        DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.LocalGeneratedFile, "CompressedFile", zipFilePath)
                        Return zipFilePath
                    Case DXCompression.EnumCompressionType.PGP, DXCompression.EnumCompressionType.PGP_AES256_Zip, DXCompression.EnumCompressionType.PGP_AES256_Zlib, DXCompression.EnumCompressionType.PGP_AES256_BZip2,
                         DXCompression.EnumCompressionType.PGP_Twofish_Zip, DXCompression.EnumCompressionType.PGP_Twofish_Zlib, DXCompression.EnumCompressionType.PGP_Twofish_BZip2,
                         DXCompression.EnumCompressionType.PGP_Blowfish_Zip, DXCompression.EnumCompressionType.PGP_Blowfish_Zlib, DXCompression.EnumCompressionType.PGP_Blowfish_BZip2,
                         DXCompression.EnumCompressionType.PGP_Camellia_Zip, DXCompression.EnumCompressionType.PGP_Camellia_Zlib, DXCompression.EnumCompressionType.PGP_Camellia_BZip2
                        ' Every PGP variant goes to EncryptPgpFile with CompressionMethod
                        ' unchanged, and the path it returns is added to the cleanup list.
                        Dim encryptedFilePath As String = PGPEncryption.EncryptPgpFile(SourceFilePath, TargetFilePath, CompressionPassword, False, True, CompressionMethod)
                        DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.LocalGeneratedFile, "CompressedFile", encryptedFilePath)
                        Return encryptedFilePath
                End Select
            Case Compressiondirection.Decompress
                Select Case CompressionMethod
                    Case DXCompression.EnumCompressionType.None
                        ' Input that isn't compressed needs no work, so the source path itself is
                        ' the result and nothing is added to the cleanup list.
                        Return SourceFilePath
                    Case DXCompression.EnumCompressionType.ZipCompression, DXCompression.EnumCompressionType.ZipCompressionWithPassword, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword
                        ' Without a target, the output goes next to the source with a suffix:
                        ' data\in.zip unzips to data\in.zip_Unzipped.
                        Dim unzipPath As String = If(TargetFilePath, SourceFilePath & "_Unzipped")
                        ' A failed UnZip returns Nothing before the cleanup registration, so its
                        ' path is not added to the list.
                        If Not DXCompression.UnZip(DXO, SourceFilePath, unzipPath, CompressionMethod, CompressionPassword) Then Return Nothing
                        DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.LocalGeneratedFile, "Decompressed File", unzipPath)
                        Return unzipPath
                End Select
        End Select
        ' Reached by any Direction or CompressionMethod that has no matching branch above.
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the files first, then recurses into each subdirectory: data\a.txt and data\sub\b.txt
    ''' land at dest\a.txt and dest\sub\b.txt. Existing files are overwritten, and an existing
    ''' destination folder is reused.
    ''' </summary>
    Public Shared Sub CopyDirectory(sourceDir As String, destDir As String)
        Dim sourceInfo As New DirectoryInfo(sourceDir)
        ' The check runs before the destination folder is created, so a missing source leaves
        ' nothing behind.
        If Not sourceInfo.Exists Then Throw New DirectoryNotFoundException(sourceDir)
        Directory.CreateDirectory(destDir)
        For Each sourceFile As FileInfo In sourceInfo.GetFiles()
            Dim targetFile As String = Path.Combine(destDir, sourceFile.Name)
            sourceFile.CopyTo(targetFile, True)
        Next
        For Each subDir As DirectoryInfo In sourceInfo.GetDirectories()
            Dim targetSubDir As String = Path.Combine(destDir, subDir.Name)
            CopyDirectory(subDir.FullName, targetSubDir)
        Next
    End Sub

    ''' <summary>
    ''' Returns a task of True on success; any failure comes out as an exception, never as False.
    ''' The steps run in a fixed order: read, undo source compression, apply target compression,
    ''' apply target encoding, write.
    ''' </summary>
    Public Shared Async Function ObsoleteConvertFile(DXO As _BL_GENERICITem_BaseClass, SourceType As BLS_NewSend_ConvertFile.EnumSourceType, SourceEncoding As BLS_NewSend_ConvertFile.EnumEncodingType, SourceCompressionMethod As DXCompression.EnumCompressionType, SourceFilePath As String, SourceData As String, TargetCompressionMethod As DXCompression.EnumCompressionType, TargetCompressionPassword As String, targetencoding As BLS_NewSend_ConvertFile.EnumEncodingType, targetFilepath As String) As Task(Of Boolean)
        Dim sourceBytes As Byte() = Nothing
        Dim targetBytes As Byte() = Nothing
        Try
            Select Case SourceType
                Case BLS_NewSend_ConvertFile.EnumSourceType.File
                    Select Case SourceEncoding
                        Case BLS_NewSend_ConvertFile.EnumEncodingType.None
                            ' File paths go through BLC_Folder.FinalFilePath before reading. For
                            ' Base64, the file text must be valid Base64, or FormatException is
                            ' thrown.
                            sourceBytes = File.ReadAllBytes(BLC_Folder.FinalFilePath(SourceFilePath))
                        Case BLS_NewSend_ConvertFile.EnumEncodingType.Base64
                            sourceBytes = Convert.FromBase64String(File.ReadAllText(BLC_Folder.FinalFilePath(SourceFilePath)))
                    End Select
                Case BLS_NewSend_ConvertFile.EnumSourceType.Data
                    Select Case SourceEncoding
                        Case BLS_NewSend_ConvertFile.EnumEncodingType.Base64
                            ' Inline data is first resolved with DXO.DXCP at
                            ' AllIncludingSecureProperties depth and then Base64-decoded. Any
                            ' other encoding is rejected.
                            sourceBytes = Convert.FromBase64String(DXO.DXCP(SourceData, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing))
                        Case Else
                            Throw New Exception("Invalid encoding for source data - it can only be Base64 format")
                    End Select
                Case Else
                    Throw New Exception("Invalid file type")
            End Select

            ' Only the zip types change the bytes here; None and every PGP type leave sourceBytes
            ' as read.
            Select Case SourceCompressionMethod
                Case DXCompression.EnumCompressionType.None
                Case DXCompression.EnumCompressionType.ZipCompression, DXCompression.EnumCompressionType.ZipCompressionWithPassword, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword
                    sourceBytes = DXCompression.UnZipBytes(DXO, sourceBytes, SourceCompressionMethod, "DX")
                Case DXCompression.EnumCompressionType.PGP
                Case DXCompression.EnumCompressionType.PGP_AES256_Zip
                Case DXCompression.EnumCompressionType.PGP_AES256_Zlib
                Case DXCompression.EnumCompressionType.PGP_AES256_BZip2
                Case DXCompression.EnumCompressionType.PGP_Twofish_Zip, DXCompression.EnumCompressionType.PGP_Twofish_Zlib, DXCompression.EnumCompressionType.PGP_Twofish_BZip2
                Case DXCompression.EnumCompressionType.PGP_Blowfish_Zip, DXCompression.EnumCompressionType.PGP_Blowfish_Zlib, DXCompression.EnumCompressionType.PGP_Blowfish_BZip2
                Case DXCompression.EnumCompressionType.PGP_Camellia_Zip, DXCompression.EnumCompressionType.PGP_Camellia_Zlib, DXCompression.EnumCompressionType.PGP_Camellia_BZip2
            End Select

            Select Case TargetCompressionMethod
                Case DXCompression.EnumCompressionType.None
                    targetBytes = sourceBytes
                Case DXCompression.EnumCompressionType.ZipCompression, DXCompression.EnumCompressionType.ZipCompressionWithPassword, DXCompression.EnumCompressionType.ZipAES256CompressionWithPassword
                    ' The password is resolved through DXCP first. CreateZipFromBytes is given the
                    ' file name of the resolved source path, for example report.csv for
                    ' data\report.csv.
                    targetBytes = DXCompression.CreateZipFromBytes(DXO, DXO.DXCP(TargetCompressionPassword, DXStatement.ResolutionDepth.AllIncludingSecureProperties, Nothing), sourceBytes, TargetCompressionMethod, Path.GetFileName(BLC_Folder.FinalFilePath(SourceFilePath)))
                Case DXCompression.EnumCompressionType.PGP, DXCompression.EnumCompressionType.PGP_AES256_Zip, DXCompression.EnumCompressionType.PGP_AES256_Zlib, DXCompression.EnumCompressionType.PGP_AES256_BZip2,
                     DXCompression.EnumCompressionType.PGP_Twofish_Zip, DXCompression.EnumCompressionType.PGP_Twofish_Zlib, DXCompression.EnumCompressionType.PGP_Twofish_BZip2,
                     DXCompression.EnumCompressionType.PGP_Blowfish_Zip, DXCompression.EnumCompressionType.PGP_Blowfish_Zlib, DXCompression.EnumCompressionType.PGP_Blowfish_BZip2,
                     DXCompression.EnumCompressionType.PGP_Camellia_Zip, DXCompression.EnumCompressionType.PGP_Camellia_Zlib, DXCompression.EnumCompressionType.PGP_Camellia_BZip2
                    ' EncryptPgpFile works from the file at SourceFilePath and writes
                    ' targetFilepath itself. Its output file is read back so that the encoding
                    ' step below can still apply.
                    targetBytes = File.ReadAllBytes(PGPEncryption.EncryptPgpFile(SourceFilePath, targetFilepath, TargetCompressionPassword, False, True, TargetCompressionMethod))
            End Select

            Select Case targetencoding
                Case BLS_NewSend_ConvertFile.EnumEncodingType.None
                Case BLS_NewSend_ConvertFile.EnumEncodingType.Base64
                    ' Base64 grows the data by a third, rounded up to whole 4-character groups:
                    ' 300 bytes become 400 ASCII characters, stored as 400 UTF-8 bytes.
                    targetBytes = Text.Encoding.UTF8.GetBytes(Convert.ToBase64String(targetBytes))
            End Select

            Dim finalPath As String = BLC_Folder.FinalFilePath(targetFilepath)
            ' The result is written to the resolved target path and then registered for
            ' cleanup.
            File.WriteAllBytes(finalPath, targetBytes)
            DXO.DXstatus.MyDXScriptStatus.AddToCleanUpList(C_DXSTATUS_Project.FileCleanUpObjectType.LocalGeneratedFile, "Transformed File", finalPath)
        Catch ex As Exception
            Throw
        End Try
        ' Task.FromResult is already complete, so the Await resumes at once and the method ends
        ' without yielding.
        Return Await Task.FromResult(True)
    End Function

End Class
