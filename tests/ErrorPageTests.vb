Imports System.Net
Imports Xunit

Public Class ErrorPageTests
    <Fact>
    Public Sub ShowsInfoHtmlEncoded()
        Dim page = WebPage.Open("error.aspx?info=abc%26x")
        Assert.Equal(HttpStatusCode.OK, page.Response.StatusCode)
        Assert.Contains("abc&amp;x", page.Html)
    End Sub
End Class
