Imports libBookingKiosk

Public Class EncryptionTests

    <Fact>
    Public Sub DecryptWithTheSameKeyGivesTheTextBack()
        Dim secret As String = Encryption.Encrypt("Cash drawer 7", "kiosk-key")
        Assert.NotEqual("Cash drawer 7", secret)
        Assert.Equal("Cash drawer 7", Encryption.Decrypt(secret, "kiosk-key"))
        Assert.ThrowsAny(Of Exception)(Function() Encryption.Decrypt(secret, "other-key"))
    End Sub

    ''' <summary>
    ''' A failure is thrown, never given back as if it were the ciphertext or the text.
    ''' </summary>
    <Fact>
    Public Sub FailuresThrow()
        Assert.ThrowsAny(Of Exception)(Function() Encryption.Encrypt("Cash drawer 7", "key"))
        Assert.Throws(Of FormatException)(Function() Encryption.Decrypt("not base64!", "kiosk-key"))
    End Sub

End Class
