Imports SKYPECHATREMOVE.General
Imports Xunit

Public Class CryptogramTests
    <Theory>
    <InlineData(cryptogram.symmProvEnum.DES)>
    <InlineData(cryptogram.symmProvEnum.RC2)>
    <InlineData(cryptogram.symmProvEnum.Rijndael)>
    Public Sub TextAndBytesRoundTripWithAKey(ByVal provider As cryptogram.symmProvEnum)
        Dim crypt As New cryptogram(provider)
        Dim secret As String = crypt.encrypt("Grüße, world", "a key")
        Assert.NotEqual("Grüße, world", secret)
        Assert.Equal("Grüße, world", New cryptogram(provider).decrypt(secret, "a key"))

        Dim bytes As Byte() = encode.getUtf8Bytes("some bytes to hide")
        Dim cipher As Byte() = crypt.encrypt(bytes, "a key")
        Assert.Equal(bytes, crypt.decrypt(cipher, "a key"))
    End Sub

    <Fact>
    Public Sub TextKeepsTheCipherTextItHadBefore()
        Dim crypt As New cryptogram(cryptogram.symmProvEnum.Rijndael)
        Assert.Equal("5nbFryaPdEgLuoeRg9uklA", crypt.encrypt("Grüße, world", "a key"))
    End Sub

    <Fact>
    Public Sub TextAndBytesRoundTripWithTheLocalKey()
        Dim secret As String = cryptogram.localEncrypt("connection")
        Assert.Equal("connection", New cryptogram(cryptogram.symmProvEnum.Rijndael).decrypt(secret, "test machine key"))
        Assert.Equal("connection", cryptogram.localDecrypt(cryptogram.localEncrypt("connection")))
        Dim bytes As Byte() = encode.getUtf8Bytes("local bytes")
        Assert.Equal(bytes, cryptogram.localDecrypt(cryptogram.localEncrypt(bytes)))
    End Sub
End Class
