Imports System.Web
Imports Xunit

Public Class RequestTests
    <Fact>
    Public Sub ReqReadsTheCurrentRequest()
        ' Under Mono a web request swaps the App.config settings for web ones, so the local key
        ' that CryptogramTests checks is read from App.config first.
        Assert.NotEmpty(SKYPECHATREMOVE.General.cryptogram.localKeyID)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", "a=1&b=,,x"), New HttpResponse(New IO.StringWriter))
        Try
            Assert.Equal("1", SKYPECHATREMOVE.functions.req("a"))
            Assert.Equal("x", SKYPECHATREMOVE.functions.req("b", True))
            Assert.Equal("", SKYPECHATREMOVE.functions.req("absent"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub
End Class
