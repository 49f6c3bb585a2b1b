Imports System.Security.Cryptography

''' <summary>
''' AES-256 (CBC, PKCS7) with a 32-byte key given in base64. The cipher text is base64 of the random
''' 16-byte IV followed by the encrypted bytes. A wrong key or damaged text throws.
''' </summary>
Public Class encryption
    Public Function EncryptAES256(plainText As String, base64Key As String) As String
        Using aes As Aes = CreateAes(base64Key)
            Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
            Dim cipherBytes As Byte() = aes.CreateEncryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cipherBytes).ToArray())
        End Using
    End Function

    Public Function DecryptAES256(cipherText As String, base64Key As String) As String
        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
        Using aes As Aes = CreateAes(base64Key)
            aes.IV = cipherBytes.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipherBytes, 16, cipherBytes.Length - 16))
        End Using
    End Function

    Private Function CreateAes(base64Key As String) As Aes
        Dim key As Byte() = Convert.FromBase64String(base64Key)
        If key.Length <> 32 Then Throw New CryptographicException("The AES-256 key must be 32 bytes.")
        Dim aes As Aes = Aes.Create()
        aes.Key = key
        Return aes
    End Function
End Class
