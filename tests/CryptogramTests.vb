Imports SKYPECHATREMOVE.General
Imports Xunit

''' <summary>
''' Runs cryptogram with each symmetric provider: text encrypts to a string and bytes to bytes, and
''' both decrypt with the same provider and key, even in a fresh instance. A known Rijndael cipher
''' text pins the output for one text and key, and localEncrypt output decrypts as Rijndael under
''' the key "test machine key" in this setup.
''' </summary>
Public Class CryptogramTests
    ' Each text is one whose cipher text under "a key" ends in a zero byte.
    <Theory>
    <InlineData(cryptogram.symmProvEnum.DES, "row 547")>
    <InlineData(cryptogram.symmProvEnum.RC2, "row 521")>
    <InlineData(cryptogram.symmProvEnum.Rijndael, "row 910")>
    Public Sub TextAndBytesRoundTripWithAKey(ByVal provider As cryptogram.symmProvEnum, ByVal endsInZero As String)
        Dim crypt As New cryptogram(provider)
        Dim secret As String = crypt.encrypt("Grüße, world", "a key")
        Assert.NotEqual("Grüße, world", secret)
        Assert.Equal("Grüße, world", New cryptogram(provider).decrypt(secret, "a key"))

        Dim bytes As Byte() = encode.getUtf8Bytes("some bytes to hide")
        Dim cipher As Byte() = crypt.encrypt(bytes, "a key")
        Assert.Equal(bytes, crypt.decrypt(cipher, "a key"))

        bytes = encode.getUtf8Bytes(endsInZero)
        ' This round trip covers a cipher text whose last byte is zero, and the next one covers
        ' raw bytes such as 0 and 255 that do not form valid UTF-8 text.
        Assert.Equal(bytes, crypt.decrypt(crypt.encrypt(bytes, "a key"), "a key"))
        Dim binary As Byte() = {0, 255, 128, 200}
        Assert.Equal(binary, crypt.decrypt(crypt.encrypt(binary, "a key"), "a key"))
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
