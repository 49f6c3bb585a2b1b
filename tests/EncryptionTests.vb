' Tests the encryption class from outside: round trips with a fresh random IV, and that a wrong
' key, a shortened cipher text or a 16-byte key throws.
Imports System.Security.Cryptography

Public Class EncryptionTests
    Private ReadOnly crypto As New encryption

    <Fact>
    Public Sub RoundTripsWithARandomIv()
        Dim cipherText As String = crypto.EncryptAES256("Grüße, beam", Key)
        Assert.NotEqual(cipherText, crypto.EncryptAES256("Grüße, beam", Key))
        Assert.Equal("Grüße, beam", crypto.DecryptAES256(cipherText, Key))
    End Sub

    <Fact>
    Public Sub WrongKeyOrDamagedTextThrows()
        Dim cipherText As String = "dLAtTjANWCbRu4GC3Sx39/V+fJsgAxf5jryFiHYVW/4="
        Assert.Equal("text", crypto.DecryptAES256(cipherText, Key))
        Assert.ThrowsAny(Of CryptographicException)(Function() crypto.DecryptAES256(cipherText, Convert.ToBase64String(New Byte(31) {})))
        ' The 44-character text is 32 bytes, and dropping 4 characters leaves 29, so only 13 bytes
        ' follow the IV, which is not a whole AES block, and decryption throws.
        Assert.ThrowsAny(Of Exception)(Function() crypto.DecryptAES256(cipherText.Substring(4), Key))
        Assert.ThrowsAny(Of CryptographicException)(Function() crypto.EncryptAES256("text", Convert.ToBase64String(New Byte(15) {})))
    End Sub
End Class
