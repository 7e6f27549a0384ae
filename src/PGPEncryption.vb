' Encrypts a file to OpenPGP format with BouncyCastle. EncryptPgpFile parses a public key held in
' a string, takes an encryption key from it, settles the output name and calls NewEncryptFile.
' NewEncryptFile maps the combined compression and cipher choice to BouncyCastle tags. It then has
' CompressFile pack the whole input into memory as a compressed literal-data packet and encrypts
' those bytes into the output file, armored or binary. Any exception ends in a status report and a
' Nothing result, not an exception for the caller.
Imports System.IO
Imports Org.BouncyCastle.Bcpg
Imports Org.BouncyCastle.Bcpg.OpenPgp
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Utilities.IO

Public Class PGPEncryption

    Public Shared Function EncryptPgpFile(inputFile As String, ByVal outputFile As String, ByVal publicKeyFile As String, ByVal armor As Boolean,
                                          ByVal withIntegrityCheck As Boolean, ByVal CompressionMethod As DXCompression.EnumCompressionType) As String

        Try
            ' The publicKeyFile is a string hold in memory that need to be encoded to start with "----"
            ' We will read the public key from memory
            Dim pubKey As PgpPublicKey = Nothing
            ' The key text is turned into UTF-8 bytes, and GetDecoderStream removes ASCII armor
            ' when present, so both armored and binary key data can be read.
            Using ms As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(publicKeyFile))
                Dim keyIn As System.IO.Stream = PgpUtilities.GetDecoderStream(ms)
                Dim pgpPub As PgpPublicKeyRingBundle = New PgpPublicKeyRingBundle(keyIn)
                ' Only the first key ring is examined. The inner loop takes its first
                ' encryption-capable key, and the outer Exit For stops after that ring in every
                ' case, so pubKey stays Nothing when that ring has no encryption key.
                For Each k1 As PgpPublicKeyRing In pgpPub.GetKeyRings()
                    For Each k2 As PgpPublicKey In k1.GetPublicKeys()
                        If k2.IsEncryptionKey Then
                            pubKey = k2
                            Exit For
                        End If
                    Next
                    Exit For
                Next
            End Using

            ' A missing or blank output name becomes the input path plus ".pgp", so
            ' "C:\data\report.csv" is written to "C:\data\report.csv.pgp".
            If outputFile Is Nothing OrElse outputFile.Trim() = "" Then
                outputFile = inputFile + ".pgp"
            End If
            NewEncryptFile(outputFile, inputFile, pubKey, armor, withIntegrityCheck, CompressionMethod)

            ' The path actually used is returned so callers learn a derived name.
            Return outputFile
        Catch ex As Exception
            ' This covers key-parsing errors, the unsupported-method exception and PgpExceptions
            ' rethrown by NewEncryptFile. Callers must treat Nothing as failure.
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to encrypt", ex, C_Message.InteractionLevel.TechnicalForceInteraction)
            Return Nothing
        End Try
    End Function

    Private Shared Sub NewEncryptFile(ByVal outputfilename As String, ByVal inputfileName As String, ByVal pubkey As PgpPublicKey,
                                      ByVal armor As Boolean, ByVal withIntegrityCheck As Boolean, ByVal compressionmethod As DXCompression.EnumCompressionType)

        Dim ArmoredStream As ArmoredOutputStream = Nothing

        Dim CompressionAlgo As CompressionAlgorithmTag
        Dim EncryptionAlgo As SymmetricKeyAlgorithmTag

        ' The twelve supported values are three compressions times four ciphers. Any other value
        ' throws before File.Create, so no output file is created for it.
        Select Case compressionmethod

            Case DXCompression.EnumCompressionType.PGP_Camellia_BZip2
                CompressionAlgo = CompressionAlgorithmTag.BZip2
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Camellia256
            Case DXCompression.EnumCompressionType.PGP_Blowfish_BZip2
                CompressionAlgo = CompressionAlgorithmTag.BZip2
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Blowfish
            Case DXCompression.EnumCompressionType.PGP_Twofish_BZip2
                CompressionAlgo = CompressionAlgorithmTag.BZip2
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Twofish
            Case DXCompression.EnumCompressionType.PGP_AES256_BZip2
                CompressionAlgo = CompressionAlgorithmTag.BZip2
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Aes256

            Case DXCompression.EnumCompressionType.PGP_AES256_Zip
                CompressionAlgo = CompressionAlgorithmTag.Zip
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Aes256
            Case DXCompression.EnumCompressionType.PGP_Blowfish_Zip
                CompressionAlgo = CompressionAlgorithmTag.Zip
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Blowfish
            Case DXCompression.EnumCompressionType.PGP_Camellia_Zip
                CompressionAlgo = CompressionAlgorithmTag.Zip
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Camellia256
            Case DXCompression.EnumCompressionType.PGP_Twofish_Zip
                CompressionAlgo = CompressionAlgorithmTag.Zip
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Twofish

            Case DXCompression.EnumCompressionType.PGP_AES256_Zlib
                CompressionAlgo = CompressionAlgorithmTag.ZLib
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Aes256
            Case DXCompression.EnumCompressionType.PGP_Blowfish_Zlib
                CompressionAlgo = CompressionAlgorithmTag.ZLib
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Blowfish
            Case DXCompression.EnumCompressionType.PGP_Camellia_Zlib
                CompressionAlgo = CompressionAlgorithmTag.ZLib
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Camellia256
            Case DXCompression.EnumCompressionType.PGP_Twofish_Zlib
                CompressionAlgo = CompressionAlgorithmTag.ZLib
                EncryptionAlgo = SymmetricKeyAlgorithmTag.Twofish

            Case Else
                Throw New Exception("Compression and Encryption method not supported")
        End Select

        ' File.Create overwrites an existing output file.
        Using targetStream As Stream = File.Create(outputfilename)

            ' When armor is set, the encrypted packets go through the armored stream wrapped
            ' around the file instead of straight into it.
            If armor Then ArmoredStream = New Org.BouncyCastle.Bcpg.ArmoredOutputStream(targetStream)

            Try
                ' The whole input is compressed into memory first, so its exact length is known
                ' before encryption starts.
                Dim Compressedbytes() As Byte = CompressFile(inputfileName, CompressionAlgo)
                ' withIntegrityCheck adds an integrity-check packet, and SecureRandom supplies the
                ' session key material.
                Dim pgpenc As New PgpEncryptedDataGenerator(EncryptionAlgo, withIntegrityCheck, New SecureRandom())

                pgpenc.AddMethod(pubkey)

                ' Opening with a length writes a fixed-length packet header, so exactly
                ' Compressedbytes.Length bytes must follow.
                Using encStream As Stream = If(armor = True, pgpenc.Open(ArmoredStream, Compressedbytes.Length), pgpenc.Open(targetStream, Compressedbytes.Length))

                    encStream.Write(Compressedbytes, 0, Compressedbytes.Length)

                    ' The close order matters: the encrypted stream and generator finish their
                    ' packets before the armor is closed, and closing the armor writes its end
                    ' lines after all data.
                    encStream.Close()
                    pgpenc.Close()

                    If armor Then ArmoredStream.Close()

                    targetStream.Flush()
                End Using

            Catch pgpEx As PgpException
                ' A PgpException is written to standard error and rethrown, so
                ' EncryptPgpFile reports it and returns Nothing.
                Console.Error.WriteLine(pgpEx)
                ' When the PgpException wraps another exception, that inner exception's message
                ' and stack trace are also written.
                Dim underlyingException = pgpEx.InnerException
                If underlyingException IsNot Nothing Then
                    Console.Error.WriteLine(underlyingException.Message)
                    Console.Error.WriteLine(underlyingException.StackTrace)
                End If
                Throw
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' The file goes in as a binary ("b") literal-data packet carrying its name and modification
    ''' time, compressed with the given algorithm into a memory buffer.
    ''' </summary>
    Public Shared Function CompressFile(fileName As String, algorithm As CompressionAlgorithmTag) As Byte()
        Dim bos As MemoryStream = New MemoryStream()

        Dim comData As PgpCompressedDataGenerator = New PgpCompressedDataGenerator(algorithm)

        PgpUtilities.WriteFileToLiteralData(comData.Open(bos), "b"c, New FileInfo(fileName))

        ' Closing the generator completes the compressed packet, and ToArray must come after it or
        ' the returned bytes would be incomplete.
        comData.Close()
        Return bos.ToArray()
    End Function

End Class
