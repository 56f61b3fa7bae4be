Imports System.Security.Cryptography
Imports ObvaRix.Encryption
Imports Xunit

Public Class EncryptionTests

    <Fact>
    Public Sub EncryptThenDecrypt_GivesTheTextBack()
        Using tdes = TripleDES.Create()
            CryptoKey = Convert.ToBase64String(tdes.Key)
            CryptoIV = Convert.ToBase64String(tdes.IV)
        End Using
        Dim result As String = "old"
        Dim secret As String = Encrypt("Pässword 1", result)
        Assert.Equal("", result)
        Assert.NotEqual("Pässword 1", secret)
        Assert.Equal("Pässword 1", Decrypt(secret))

        Assert.Equal("not base64!", Decrypt("not base64!", result))
        Assert.NotEqual("", result)
    End Sub

End Class
