Imports System.Net
Imports Xunit

Public Class ErrorPageTests
    <Fact>
    Public Sub ShowsInfoHtmlEncoded()
        ' %26 arrives as "&", and the page must show it HTML-encoded.
        Dim page = WebPage.Open("error.aspx?info=abc%26x")
        Assert.Equal(HttpStatusCode.OK, page.Response.StatusCode)
        Assert.Contains("abc&amp;x", page.Html)
    End Sub

    ''' <summary>
    ''' Each URL leaves out a required parameter or gives a value that is not numeric.
    ''' </summary>
    <Theory>
    <InlineData("AddMt.aspx?vsid=1")>
    <InlineData("AddMt.aspx?vsid=x&userid=1001")>
    <InlineData("modifymeeting.aspx?meetingid=1001")>
    <InlineData("modifymeeting.aspx?meetingid=x&vsid=1")>
    Public Sub BadParametersRedirectToErrorPage(ByVal url As String)
        Dim page = WebPage.Open(url)
        ' The client does not follow redirects, so the 302 itself is checked.
        Assert.Equal(HttpStatusCode.Found, page.Response.StatusCode)
        ' Location is decoded as UTF-8 by the client, so the Chinese text compares directly.
        Assert.Equal("/error.aspx?info=参数不对", page.Response.Headers.Location.OriginalString)
    End Sub
End Class
