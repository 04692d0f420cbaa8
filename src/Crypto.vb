' Hashes text to MD5 hex and encrypts text with AES keyed by the SHA-256 digest of a key string.
' Encrypt outputs Base64 of a random IV, the ciphertext and an HMAC-SHA256 over both, using the
' same digest as the MAC key. Decrypt checks that HMAC before it decrypts and returns an empty
' string when the check fails or an error is raised.
Imports System.Security.Cryptography
Imports System.Text
Public Module Crypto
    '======================================================================================
    Public Function GenerateMD5Hash(ByVal SourceText As String, ByVal UpperCase As Boolean) As String
        Dim md5Hasher As MD5 = MD5.Create()
        Dim retval As String = ""
        ' Each hash byte becomes two hex digits, so the result is always 32 characters; a byte of
        ' 10 gives "0a", or "0A" when UpperCase is set.
        For Each b As Byte In md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(SourceText))
            retval = retval & b.ToString(If(UpperCase, "X2", "x2"))
        Next
        md5Hasher.Dispose()
        Return retval
    End Function
    '======================================================================================
    'AES under the SHA256 of the key; the text is IV, cipher and an HMAC of both, in Base64.
    Private Function KeyBytes(ByVal Key As String) As Byte()
        Dim sha As SHA256 = SHA256.Create()
        KeyBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(Key))
        sha.Dispose()
    End Function
    Public Function Encrypt(ByVal PlainText As String, ByVal Key As String) As String
        Dim aesAlg As Aes = Aes.Create()
        ' The key is always the 32-byte SHA-256 digest, so AES-256 is used whatever the length of
        ' the key string.
        aesAlg.Key = KeyBytes(Key)
        aesAlg.GenerateIV()
        Dim data() As Byte = Encoding.UTF8.GetBytes(PlainText)
        ' The IV comes first so that Decrypt can take its 16 bytes back off the front before
        ' decrypting the rest.
        Dim ivAndCipher() As Byte = aesAlg.IV.Concat(aesAlg.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)).ToArray()
        Dim mac As New HMACSHA256(aesAlg.Key)
        Encrypt = Convert.ToBase64String(ivAndCipher.Concat(mac.ComputeHash(ivAndCipher)).ToArray())
        mac.Dispose()
        aesAlg.Dispose()
    End Function
    Public Function Decrypt(ByVal CipherText As String, ByVal Key As String) As String
        On Error Resume Next
        Dim retval As String = ""
        Dim aesAlg As Aes = Aes.Create()
        Dim KeyHash() As Byte = KeyBytes(Key)
        Dim mac As New HMACSHA256(KeyHash)
        Dim all() As Byte = Convert.FromBase64String(CipherText)
        Dim ivAndCipher() As Byte = all.Take(all.Length - 32).ToArray()
        ' 64 bytes is the smallest valid input: a 16-byte IV, one 16-byte cipher block and a
        ' 32-byte MAC. Err.Number is checked because On Error Resume Next lets a failed Base64
        ' decode carry on to this line.
        If Err.Number = 0 And all.Length >= 64 Then
            ' A wrong key or altered text gives a different HMAC, so nothing is decrypted and the
            ' result stays empty.
            If mac.ComputeHash(ivAndCipher).SequenceEqual(all.Skip(all.Length - 32)) Then
                aesAlg.Key = KeyHash
                aesAlg.IV = ivAndCipher.Take(16).ToArray()
                retval = Encoding.UTF8.GetString(aesAlg.CreateDecryptor().TransformFinalBlock(ivAndCipher, 16, ivAndCipher.Length - 16))
            End If
        End If
        ' Any error raised on the way, such as a padding failure in TransformFinalBlock, replaces
        ' a partial result with an empty string.
        If Not Err.Number = 0 Then
            retval = ""
        End If
        mac.Dispose()
        aesAlg.Dispose()
        Err.Clear()
        Return retval
    End Function
End Module
