' Wraps GZip and SharpZipLib so callers can compress strings or bytes to GZip or Base64, build zip
' archives from a file, a folder or a byte array, and unpack them again. The enum value chooses
' among no archive, a plain zip, a zip with a ZipCrypto password, or a zip with AES-256 entries,
' and the repository name passed in serves as the password. Callers that write with one method
' must read with its partner: CompressIntoBase64String with DecompressBase64String or
' DecompressBase64Bytes, CreateZipBytes or CreateZipFromBytes with UnZipBytes, and CreateZip with
' UnZip or ExtractSingleFileZipToFile. Most methods log failures to a status collection and return
' Nothing or False, while ExtractSingleFileZipToFile and UnZipBytes let exceptions reach the
' caller.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Core

''' <summary>
''' Stateless holder of shared helpers; every member is Shared and no fields are kept between calls.
''' </summary>
Public Class DXCompression
    ''' <summary>
    ''' Type of Encryption to be chossen! PGP default for repositories with Encryption defined on NONE,
    ''' and AES 256 for zip compression. Max tradition encryption allowed is ZipCompressionWithPassword
    ''' </summary>
    Public Enum EnumCompressionType
        ''' <summary>
        ''' The zip routines in this class handle only the values 0 to 3; a PGP value matches no
        ''' branch in CreateZip and is rejected by the Case Else in the byte-array methods. In the
        ''' PGP codes the tens digit follows the cipher and the units digit the compression, so 22
        ''' pairs Twofish with Zlib.
        ''' </summary>
        None = 0
        ZipCompression = 1
        ZipCompressionWithPassword = 2
        ZipAES256CompressionWithPassword = 3
        PGP = 4
        PGP_AES256_Zip = 11
        PGP_AES256_Zlib = 12
        PGP_AES256_BZip2 = 13
        PGP_Twofish_Zip = 21
        PGP_Twofish_Zlib = 22
        PGP_Twofish_BZip2 = 23
        PGP_Blowfish_Zip = 31
        PGP_Blowfish_Zlib = 32
        PGP_Blowfish_BZip2 = 33
        PGP_Camellia_Zip = 41
        PGP_Camellia_Zlib = 42
        PGP_Camellia_BZip2 = 43
    End Enum

    ''' <summary>
    ''' The text is encoded as UTF-8 before compression, which is the encoding StreamReader assumes
    ''' by default in DecompressBase64String, so the round trip keeps non-ASCII characters.
    ''' </summary>
    Public Shared Function CompressIntoBase64String(ByVal inputString As String) As String
        Try
            Dim byteArray = System.Text.Encoding.UTF8.GetBytes(inputString)

            Return CompressIntoBase64String(byteArray)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Compression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Produces a GZip stream, not a zip archive, so its output can be read only by the Decompress
    ''' methods here or another GZip reader.
    ''' </summary>
    Public Shared Function CompressIntoBase64String(ByVal inputBytes As Byte()) As String
        Try
            Using output = New MemoryStream()
                Dim arrayOfBytes As Byte()
                ' The GZip stream must be disposed before ToArray, because disposal writes the
                ' final block and the GZip trailer. Passing False for leaveOpen also closes the
                ' MemoryStream, but MemoryStream.ToArray still works after it is closed.
                Using gzipStream = New GZipStream(output, CompressionLevel.Optimal, False)
                    gzipStream.Write(inputBytes, 0, inputBytes.Length)
                End Using

                arrayOfBytes = output.ToArray()

                Return Convert.ToBase64String(arrayOfBytes)
            End Using
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Compression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same GZip steps as the Byte overload of CompressIntoBase64String, but it returns raw bytes
    ''' and skips the Base64 step, despite the word String in its name.
    ''' </summary>
    Public Shared Function CompressIntoBinaryString(ByVal inputBytes As Byte()) As Byte()
        Try
            Using output = New MemoryStream()
                Dim arrayOfBytes As Byte()
                Using gzipStream = New GZipStream(output, CompressionLevel.Optimal, False)
                    gzipStream.Write(inputBytes, 0, inputBytes.Length)
                End Using

                arrayOfBytes = output.ToArray()

                Return arrayOfBytes
            End Using
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Compression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reverses CompressIntoBase64String and returns the decompressed bytes unchanged. Invalid
    ''' Base64 or data that is not GZip throws inside the Try, so the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function DecompressBase64Bytes(ByVal compressedString As String) As Byte()
        Try
            Dim compressedBytes = Convert.FromBase64String(compressedString)

            Using input = New MemoryStream(compressedBytes)
                Using gzipStream = New GZipStream(input, CompressionMode.Decompress)
                    Using output = New MemoryStream
                        gzipStream.CopyTo(output)
                        Return output.ToArray()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Decompression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Like DecompressBase64Bytes, but it decodes the result as text. With no encoding given,
    ''' StreamReader reads UTF-8, or another encoding if a byte order mark is present.
    ''' </summary>
    Public Shared Function DecompressBase64String(ByVal compressedString As String) As String
        Try
            Dim compressedBytes = Convert.FromBase64String(compressedString)

            Using input = New MemoryStream(compressedBytes)
                Using gzipStream = New GZipStream(input, CompressionMode.Decompress)
                    Using reader = New StreamReader(gzipStream)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Decompression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes a zip file to disk and returns its path. With None it writes nothing and returns the
    ''' input path, so callers get a usable path in every branch except an error, where the result
    ''' is Nothing.
    ''' </summary>
    Public Shared Function CreateZip(ByVal RepositoryName As String, ByVal fileorfolderName As String, ByVal CompressionMethod As EnumCompressionType, ByVal targetpath As String) As String
        If CompressionMethod = EnumCompressionType.None Then Return fileorfolderName
        Dim FilestoZip As New List(Of String)
        Try
            ' GetAttributes throws if the path does not exist, and that failure is logged in the
            ' Catch.
            Dim attr As FileAttributes = File.GetAttributes(fileorfolderName)
            Dim isFolder As Boolean = (attr And FileAttributes.Directory) = FileAttributes.Directory
            Dim AESEncryption = False

            ' With no target given, the archive is placed next to its source. For example,
            ' C:\data\ becomes C:\data.zip once the trailing separator is removed.
            If targetpath Is Nothing Then
                targetpath = fileorfolderName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + ".zip"
            End If

            Using s = File.Create(targetpath)
                Using ZipStream = New ZipOutputStream(s)
                    ' Level 3 on SharpZipLib's scale of 0 to 9 favours speed over size; the
                    ' byte-array methods use 9.
                    ZipStream.SetLevel(3)
                    Select Case CompressionMethod
                        Case EnumCompressionType.None
                        Case EnumCompressionType.ZipCompression
                        ' A password without AESKeySize gives traditional ZipCrypto entries. AES
                        ' is switched on per entry later in CompressFolder through the
                        ' AESEncryption flag.
                        Case EnumCompressionType.ZipCompressionWithPassword
                            ZipStream.Password = RepositoryName
                        Case EnumCompressionType.ZipAES256CompressionWithPassword
                            ZipStream.Password = RepositoryName
                            AESEncryption = True
                    End Select
                    Dim length As Int32
                    If isFolder Then
                        ' For a folder, the offset skips the folder path plus its separator. For
                        ' C:\data\a.txt with folder C:\data\, the trimmed length 7 plus 1 gives 8,
                        ' and Substring(8) leaves a.txt. Directory.GetFiles without a search
                        ' option returns only the files directly inside the folder.
                        length = fileorfolderName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Length + 1
                        FilestoZip.AddRange(System.IO.Directory.GetFiles(fileorfolderName))
                        CompressFolder(fileorfolderName, ZipStream, length, FilestoZip, AESEncryption)
                    Else
                        ' For a single file, the offset is the length of the parent directory,
                        ' with no +1. For C:\data\report.txt, Substring(7) yields \report.txt, and
                        ' CleanName in CompressFolder then strips the leading slash.
                        length = Path.GetDirectoryName(fileorfolderName).Length
                        FilestoZip.Add(fileorfolderName)
                        CompressFolder(fileorfolderName, ZipStream, length, FilestoZip, AESEncryption)
                    End If
                    ' With IsStreamOwner set, closing the zip stream writes the central directory
                    ' and also closes the FileStream.
                    ZipStream.IsStreamOwner = True
                    ZipStream.Close()
                End Using
                s.Close()
            End Using
            Return targetpath
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Compression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds an in-memory zip holding exactly one entry named Data. It returns the input array
    ''' unchanged for None, so callers cannot tell a pass-through from an archive by the return type
    ''' alone.
    ''' </summary>
    Public Shared Function CreateZipBytes(ByVal DXO As _BL_GENERICITem_BaseClass, ByVal RepositoryName As String, ByVal sourcedatabytes As Byte(), ByVal CompressionMethod As EnumCompressionType) As Byte()
        If CompressionMethod = EnumCompressionType.None Then Return sourcedatabytes
        Dim FilestoZip As New List(Of String)
        Try

            Using zipFile As MemoryStream = New MemoryStream
                Using zipstream = New ZipOutputStream(zipFile)
                    Select Case CompressionMethod
                        Case EnumCompressionType.None
                        Case EnumCompressionType.ZipCompression
                        Case EnumCompressionType.ZipCompressionWithPassword
                            zipstream.Password = RepositoryName
                        Case EnumCompressionType.ZipAES256CompressionWithPassword
                            zipstream.Password = RepositoryName
                        Case Else
                            Throw New Exception("Invalid encryption")
                    End Select
                    ' The level is set before PutNextEntry so that it applies to the entry that
                    ' follows.
                    zipstream.SetLevel(9)
                    Dim ZipEntry As ZipEntry = New ZipEntry("Data")
                    ' For a SharpZipLib entry, AESKeySize 256 together with a password gives AES
                    ' encryption. The ZipCompressionWithPassword branch leaves it at 0, which
                    ' gives ZipCrypto.
                    If CompressionMethod = EnumCompressionType.ZipAES256CompressionWithPassword Then ZipEntry.AESKeySize = 256
                    ZipEntry.Size = sourcedatabytes.Length
                    zipstream.PutNextEntry(ZipEntry)
                    zipstream.Write(sourcedatabytes, 0, sourcedatabytes.Length)
                    zipstream.CloseEntry()
                End Using
                ' ToArray is read after the Using on the zip stream has ended, because disposing
                ' the zip stream writes the central directory. The MemoryStream stays readable for
                ' ToArray even though SharpZipLib closes it.
                Return zipFile.ToArray
            End Using
        Catch ex As Exception
            ' The failure is logged and Nothing is returned.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Compression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as CreateZipBytes, except the caller names the entry, a warning is raised for
    ''' ZipCrypto, and errors go to the caller object's status collection at error level rather than
    ''' the shared one.
    ''' </summary>
    Public Shared Function CreateZipFromBytes(ByVal DXO As _BL_GENERICITem_BaseClass, ByVal RepositoryName As String, ByVal sourcedatabytes As Byte(), ByVal CompressionMethod As EnumCompressionType, ByVal EntryName As String) As Byte()
        If CompressionMethod = EnumCompressionType.None Then Return sourcedatabytes
        Dim FilestoZip As New List(Of String)
        Try

            Using zipFile As MemoryStream = New MemoryStream
                Using zipstream = New ZipOutputStream(zipFile)
                    Select Case CompressionMethod
                        Case EnumCompressionType.None
                        Case EnumCompressionType.ZipCompression
                        Case EnumCompressionType.ZipCompressionWithPassword
                            DXO.DXstatus.Add(C_Message.Level.xWarning, "And unsecure and unreliable compression method was chosen. Choose AES 256 encryption instead!  Be aware, however, that it will not work with file explorer and the receipient of the file will need to use 7zip/winrar/winzip to open it!", C_Message.InteractionLevel.TechnicalForceInteraction)
                            zipstream.Password = RepositoryName
                        Case EnumCompressionType.ZipAES256CompressionWithPassword
                            zipstream.Password = RepositoryName
                        Case Else
                            Throw New Exception("Invalid encryption")
                    End Select
                    zipstream.SetLevel(9)
                    Dim ZipEntry As ZipEntry = New ZipEntry(EntryName)
                    If CompressionMethod = EnumCompressionType.ZipAES256CompressionWithPassword Then ZipEntry.AESKeySize = 256
                    ZipEntry.Size = sourcedatabytes.Length
                    zipstream.PutNextEntry(ZipEntry)
                    zipstream.Write(sourcedatabytes, 0, sourcedatabytes.Length)
                    zipstream.CloseEntry()
                End Using
                Return zipFile.ToArray
            End Using
        Catch ex As Exception
            DXO.DXstatus.Add(C_Message.Level.xError, "Unable to compress file", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes each path in ListOfFiles as one entry. The entry name is the path with its first
    ''' folderOffset characters removed, so CreateZip must compute the offset from the same root as
    ''' the listed paths.
    ''' </summary>
    Private Shared Sub CompressFolder(ByVal path As String,
                                      ByVal zipStream As ZipOutputStream,
                                      ByVal folderOffset As Int32,
                                      ByVal ListOfFiles As List(Of String),
                                      ByVal Encryption As Boolean)
        For Each s In ListOfFiles
            Dim fi As New FileInfo(s)
            ' A path shorter than folderOffset makes Substring throw, and CreateZip logs that
            ' failure.
            Dim entryName As String = s.Substring(folderOffset) ' Makes the name in zip based on the folder
            entryName = ZipEntry.CleanName(entryName) ' Removes drive from name and fixes slash direction
            Dim newEntry As New ZipEntry(entryName)
            newEntry.DateTime = fi.LastWriteTime ' Note the zip format stores 2 second granularity

            ' Specifying the AESKeySize triggers AES encryption. Allowable values are 0 (off), 128 or 256.
            newEntry.Size = fi.Length
            ' Encryption set without a password on the stream would give no real protection.
            ' CreateZip sets this flag only in the branch that also sets the password.
            If Encryption = True Then
                newEntry.AESKeySize = 256
            End If


            zipStream.PutNextEntry(newEntry)

            ' Zip the file in buffered chunks
            ' the "using" will close the stream even if an exception occurs
            Dim buffer = New Byte(4095) {}
            Using sourceStream = File.OpenRead(s)
                StreamUtils.Copy(sourceStream, zipStream, buffer)
            End Using
            zipStream.CloseEntry()
        Next
    End Sub

    ''' <summary>
    ''' Extracts every entry of a zip file into the target folder through FastZip and returns True
    ''' on success. None returns False at once, before anything is extracted.
    ''' </summary>
    Public Shared Function UnZip(ByVal DXO As _BL_GENERICITem_BaseClass, ByVal ZippedFilePath As String, ByVal UnZippedFileOrFolderPath As String, ByVal DeCompressionMethod As EnumCompressionType, ByVal RepositoryName As String) As Boolean
        If DeCompressionMethod = EnumCompressionType.None Then Return False
        Dim decompressedCreatedFiles As New List(Of String)
        Try
            Dim _zip As FastZip = New FastZip()

            Dim filefilter As String = Nothing

            ' The method chosen here must match the one used when the archive was written, and the
            ' password is again the repository name. A value outside these four cases leaves
            ' FastZip at its defaults.
            Select Case DeCompressionMethod
                Case EnumCompressionType.None
                    Return True
                Case EnumCompressionType.ZipAES256CompressionWithPassword
                    _zip.EntryEncryptionMethod = ZipEncryptionMethod.AES256
                    _zip.Password = RepositoryName
                Case EnumCompressionType.ZipCompression
                    _zip.EntryEncryptionMethod = ZipEncryptionMethod.None
                Case EnumCompressionType.ZipCompressionWithPassword
                    _zip.EntryEncryptionMethod = ZipEncryptionMethod.ZipCrypto
                    _zip.Password = RepositoryName
            End Select

            ' A Nothing filter applies no name filter, so every entry is extracted.
            _zip.ExtractZip(ZippedFilePath, UnZippedFileOrFolderPath, filefilter)


            Return True
        Catch ex As Exception
            ' Any failure, including a wrong password, is logged and reported as False.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xAbort, "Decompression Failed", ex, C_Message.InteractionLevel.TechnicalSilent)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike UnZip, this throws for bad arguments, a missing archive or a wrong password instead
    ''' of logging. It writes out only the first file entry it finds and skips any directory
    ''' entries.
    ''' </summary>
    Public Shared Sub ExtractSingleFileZipToFile(ZipFilePath As String, TargetFilePath As String, Repository As String)
        If String.IsNullOrWhiteSpace(ZipFilePath) Then Throw New ArgumentException("ZipFilePath cannot be empty.", NameOf(ZipFilePath))
        If String.IsNullOrWhiteSpace(TargetFilePath) Then Throw New ArgumentException("TargetFilePath cannot be empty.", NameOf(TargetFilePath))

        Using archiveStream = File.Open(ZipFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using zip = New ICSharpCode.SharpZipLib.Zip.ZipFile(archiveStream)
                ' The password is set only when one is given, so unencrypted archives open without
                ' one.
                If Not String.IsNullOrEmpty(Repository) Then zip.Password = Repository

                Dim fileEntry As ZipEntry = Nothing
                For Each candidate As ZipEntry In zip
                    If candidate IsNot Nothing AndAlso candidate.IsFile Then
                        fileEntry = candidate
                        Exit For
                    End If
                Next

                If fileEntry Is Nothing Then
                    Throw New InvalidDataException($"No file entry found in archive '{ZipFilePath}'.")
                End If

                Using entryStream = zip.GetInputStream(fileEntry)
                    ' FileMode.Create overwrites an existing target file, and FileShare.None
                    ' blocks other readers until the copy ends.
                    Using outFile = File.Open(TargetFilePath, FileMode.Create, FileAccess.Write, FileShare.None)
                        entryStream.CopyTo(outFile)
                        outFile.Flush()
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads only the first entry of an in-memory zip, matching the single-entry archives from
    ''' CreateZipBytes and CreateZipFromBytes. It returns Nothing for None or for an archive with no
    ''' entries.
    ''' </summary>
    Public Shared Function UnZipBytes(ByVal DXO As _BL_GENERICITem_BaseClass, ByVal ZippedBytes As Byte(), ByVal DeCompressionMethod As EnumCompressionType, ByVal RepositoryName As String) As Byte()
        If DeCompressionMethod = EnumCompressionType.None Then Return Nothing
        Dim createdBytes As Byte() = Nothing
        Try
            ' FastZip is used here only to hold the chosen password; the actual reading is done by
            ' the ZipInputStream below.
            Dim _zip As FastZip = New FastZip()

            Dim filefilter As String = Nothing

            Select Case DeCompressionMethod
                Case EnumCompressionType.None
                    Return ZippedBytes
                Case EnumCompressionType.ZipAES256CompressionWithPassword
                    _zip.EntryEncryptionMethod = ZipEncryptionMethod.AES256
                    _zip.Password = RepositoryName
                Case EnumCompressionType.ZipCompression
                    _zip.EntryEncryptionMethod = ZipEncryptionMethod.None
                Case EnumCompressionType.ZipCompressionWithPassword
                    _zip.EntryEncryptionMethod = ZipEncryptionMethod.ZipCrypto
                    _zip.Password = RepositoryName
                Case Else
                    Throw New Exception("Invalid decompression method")
            End Select


            Using memoryStream As New MemoryStream(ZippedBytes)
                Using zipStream As New ZipInputStream(memoryStream)
                    ' Ustaw hasło do deszyfrowania, jeśli jest ustawione w FastZip
                    If _zip.Password IsNot Nothing Then
                        zipStream.Password = _zip.Password
                    End If

                    ' ZipInputStream learns each entry's encryption from the archive itself, so
                    ' the EntryEncryptionMethod set above does not affect the read.
                    Dim entry As ZipEntry = zipStream.GetNextEntry()
                    If entry IsNot Nothing Then
                        ' Odczyt danych z archiwum
                        Using buffer As New MemoryStream()
                            zipStream.CopyTo(buffer)
                            createdBytes = buffer.ToArray()
                        End Using
                    End If
                End Using
            End Using

            Return createdBytes

        Catch ex As Exception
            ' Errors, including the Case Else for an unsupported method, are rethrown to the
            ' caller and never logged.
            Throw
        End Try
    End Function
End Class
