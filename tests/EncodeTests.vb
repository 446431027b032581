Imports SKYPECHATREMOVE.General
Imports Xunit

''' <summary>
''' Checks encode's Base64 helpers: text goes through UTF-16 bytes from Encoding.Unicode, and the
''' URL-safe form uses - and _ for + and / without padding. fromBase64ToBytes accepts either form.
''' </summary>
Public Class EncodeTests
    <Fact>
    Public Sub TextAndBytesGoToBase64AndBack()
        Dim text As String = "Grüße?>"
        Dim base64 As String = encode.fromTextToBase64(text)
        Assert.Equal(Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(text)), base64)
        Assert.Equal(text, encode.fromBase64(base64))

        Dim bytes As Byte() = {251, 255, 191, 0}
        Assert.Equal("+/+/AA==", encode.fromBytesToBase64(bytes))
        Assert.Equal(bytes, encode.fromBase64ToBytes("+/+/AA=="))
        Assert.Equal(bytes, encode.fromBase64ToBytes("-_-_AA"))

        Assert.Equal(New Byte() {71, 195, 188}, encode.getUtf8Bytes("Gü"))
        Assert.Equal("Gü", encode.getUtf8String(New Byte() {71, 195, 188}))
    End Sub

    <Fact>
    Public Sub UrlSafeFormsDropPaddingAndGetItBack()
        Assert.Equal("-_-_AA", encode.fromBytesToBase64(New Byte() {251, 255, 191, 0}, True))
        Assert.Equal("YWI", encode.replaceStandardToUrlSafeBase64("YWI="))
        ' Padding is restored from the length: YWI is one character short of a four-character
        ' group and gets one =, while YWJj is complete and stays as it is.
        Assert.Equal("YWI=", encode.replaceUrlSafeToStandardBase64("YWI"))
        Assert.Equal("YWJj", encode.replaceUrlSafeToStandardBase64("YWJj"))
        Dim text As String = "url ~ safe?"
        Assert.Equal(text, encode.fromBase64(encode.fromTextToBase64(text, True)))
    End Sub
End Class
