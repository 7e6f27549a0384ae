Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Password encryption with AES-256-CBC. The keys are derived from the passphrase with PBKDF2
''' (SHA-256) and a random salt; the text is Base64 of salt(16) + IV(16) + cipher + HMAC-SHA256(32)
''' over everything before it, so a wrong passphrase or damaged text is detected.
''' </summary>
Public Class BL_DXSecurityAES

    Private Const SaltSize As Integer = 16
    Private Const IVSize As Integer = 16
    Private Const MacSize As Integer = 32
    Private Const Iterations As Integer = 10000

    ''' <summary>
    ''' 64 bytes from the passphrase and salt: the first 32 are the AES key, the last 32 the HMAC key.
    ''' </summary>
    Private Shared Function DeriveKeys(PassPhrase As String, Salt As Byte()) As Byte()
        Using Kdf As New Rfc2898DeriveBytes(PassPhrase, Salt, Iterations, HashAlgorithmName.SHA256)
            Return Kdf.GetBytes(64)
        End Using
    End Function

    Private Shared Function ComputeMac(Keys As Byte(), Data As Byte(), Count As Integer) As Byte()
        Using Hmac As New HMACSHA256(Keys.Skip(32).Take(32).ToArray)
            Return Hmac.ComputeHash(Data, 0, Count)
        End Using
    End Function

    ''' <summary>
    ''' Each call gives a different text for the same password (random salt and IV). Nothing stays
    ''' Nothing.
    ''' </summary>
    Public Shared Function EncryptPassword(PlainText As String, PassPhrase As String) As String
        If PlainText Is Nothing Then Return Nothing
        Dim Salt(SaltSize - 1) As Byte
        Using Rng = RandomNumberGenerator.Create()
            Rng.GetBytes(Salt)
        End Using
        Dim Keys = DeriveKeys(PassPhrase, Salt)
        Using AesAlg = Aes.Create()
            AesAlg.Key = Keys.Take(32).ToArray
            AesAlg.GenerateIV()
            Dim Plain = Encoding.UTF8.GetBytes(PlainText)
            Dim Cipher As Byte()
            Using Enc = AesAlg.CreateEncryptor()
                Cipher = Enc.TransformFinalBlock(Plain, 0, Plain.Length)
            End Using
            Dim Data = Salt.Concat(AesAlg.IV).Concat(Cipher).ToArray
            Return Convert.ToBase64String(Data.Concat(ComputeMac(Keys, Data, Data.Length)).ToArray)
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptPassword. When the text cannot be decrypted with this passphrase (wrong
    ''' passphrase, not an encrypted text, Nothing), ErrorResult is returned.
    ''' </summary>
    Public Shared Function DecryptPassword(CipherText As String, PassPhrase As String, Optional ErrorResult As String = Nothing) As String
        Try
            Dim Data = Convert.FromBase64String(CipherText)
            If Data.Length < SaltSize + IVSize + MacSize Then Return ErrorResult
            Dim Keys = DeriveKeys(PassPhrase, Data.Take(SaltSize).ToArray)
            Dim Mac = ComputeMac(Keys, Data, Data.Length - MacSize)
            Dim Diff As Integer = 0
            For i = 0 To MacSize - 1
                Diff = Diff Or (Mac(i) Xor Data(Data.Length - MacSize + i))
            Next
            If Diff <> 0 Then Return ErrorResult
            Using AesAlg = Aes.Create()
                AesAlg.Key = Keys.Take(32).ToArray
                AesAlg.IV = Data.Skip(SaltSize).Take(IVSize).ToArray
                Using Dec = AesAlg.CreateDecryptor()
                    Dim Start = SaltSize + IVSize
                    Return Encoding.UTF8.GetString(Dec.TransformFinalBlock(Data, Start, Data.Length - MacSize - Start))
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentNullException OrElse TypeOf ex Is CryptographicException
            Return ErrorResult
        End Try
    End Function

End Class

''' <summary>
''' The same encryption under its other name, with the passphrase first.
''' </summary>
Public Class DXSecurity
    Public Shared Function DecryptData(PassPhrase As String, CipherText As String) As String
        Return BL_DXSecurityAES.DecryptPassword(CipherText, PassPhrase)
    End Function
End Class
