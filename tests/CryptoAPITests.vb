''' <summary>
''' Runs text through EncryptData and DecryptData, once with an empty password and once with
''' password, salt and vector, then checks what decrypting with wrong inputs or empty data returns.
''' </summary>
Public Class CryptoAPITests
    <Fact>
    Sub EncryptedDataDecryptsWithAndWithoutAPassword()
        Dim plain As String = EncryptData("secret text", "")
        Dim keyed As String = EncryptData("secret text", "pass", "salt", "vector")

        Assert.StartsWith("HSENC2", plain)
        Assert.NotEqual(plain, keyed)
        Assert.Equal("secret text", DecryptData(plain, Nothing))
        Assert.Equal("secret text", DecryptData(keyed, "pass", "salt", "vector"))
    End Sub

    <Fact>
    Sub OtherKeysAndEmptyDataGiveNothingBack()
        Dim keyed As String = EncryptData("secret text", "pass", "salt", "vector")

        Assert.Equal("", DecryptData(keyed, "wrong", "salt", "vector"))
        ' Only the vector differs here, so the test checks just that the plaintext does not come
        ' back, not that the result is empty.
        Assert.NotEqual("secret text", DecryptData(keyed, "pass", "salt", "other"))
        Assert.Equal("", DecryptData(keyed, ""))
        Assert.Equal("", DecryptData("", "pass"))
    End Sub
End Class
