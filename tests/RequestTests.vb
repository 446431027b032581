Imports System.Web
Imports Xunit

Public Class RequestTests
    <Fact>
    Public Sub ReqReadsTheCurrentRequest()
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
