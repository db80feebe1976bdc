Imports Xunit

''' <summary>
''' Encrypt and Decrypt are checked as a pair on one instance, including the trailing "=" padding,
''' which may be dropped before decrypting.
''' </summary>
Public Class EnkripcijaTests

    <Fact>
    Public Sub DecryptGivesBackWhatEncryptMade()
        Dim enk = New Enkripcija
        Dim cipherText = enk.Encrypt("SoftCRM")
        Assert.NotEqual("SoftCRM", cipherText)
        Assert.Equal("SoftCRM", enk.Decrypt(cipherText))
        Assert.EndsWith("=", cipherText)
        Assert.Equal("SoftCRM", enk.Decrypt(cipherText.TrimEnd("="c)))
        Assert.Equal(String.Empty, enk.Encrypt(String.Empty))
        Assert.Equal(String.Empty, enk.Decrypt(String.Empty))
        ' A string that is not cipher text gives Nothing, not an exception; the update server's
        ' Long.TryParse then fails and it answers 500.
        Assert.Null(enk.Decrypt("no cipher text"))
    End Sub

End Class
