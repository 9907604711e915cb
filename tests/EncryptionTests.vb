Imports libBookingKiosk

Public Class EncryptionTests

    <Fact>
    Public Sub DecryptWithTheSameKeyGivesTheTextBack()
        Dim secret As String = Encryption.Encrypt("Cash drawer 7", "kiosk-key")
        Assert.NotEqual("Cash drawer 7", secret)
        Assert.Equal("Cash drawer 7", Encryption.Decrypt(secret, "kiosk-key"))
        Assert.NotEqual("Cash drawer 7", Encryption.Decrypt(secret, "other-key"))
    End Sub

End Class
