' Runs against what test.sh serves: src/ on 80/443, a copy with TestWithoutSSL=Y on 8080/8443.
Public Class SSLSwitcherTests
    Private Shared Function Send(ByVal url As String, Optional ByVal form As String = Nothing) As HttpWebResponse
        ' Accepts every server certificate for the whole process, so the HTTPS requests to 443 and
        ' 8443 complete whatever certificate the test server presents.
        ServicePointManager.ServerCertificateValidationCallback = Function() True
        Dim request As HttpWebRequest = WebRequest.Create(url)
        ' With redirects off, the caller sees the 302 status and its Location header rather than
        ' the page it points to.
        request.AllowAutoRedirect = False
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using body As New IO.StreamWriter(request.GetRequestStream)
                body.Write(form)
            End Using
        End If
        Try
            Return request.GetResponse
        Catch ex As WebException When ex.Response IsNot Nothing
            Return ex.Response
        End Try
    End Function

    Private Shared Sub AssertAnswer(ByVal url As String, ByVal status As HttpStatusCode, Optional ByVal location As String = Nothing)
        Using response As HttpWebResponse = Send(url)
            Assert.Equal(status, response.StatusCode)
            ' A Nothing location asserts that the Location header is absent, as in the 200 and 404
            ' cases.
            Assert.Equal(location, response.Headers("Location"))
        End Using
    End Sub

    <Fact>
    Public Sub SendsListedPagesToHttps()
        AssertAnswer("http://127.0.0.1/secure/Account.aspx?Id=7", HttpStatusCode.Found, "https://127.0.0.1/secure/Account.aspx?Id=7")
        AssertAnswer("http://127.0.0.1/shop/Pay.aspx", HttpStatusCode.Found, "https://127.0.0.1/shop/Pay.aspx")
    End Sub

    <Fact>
    Public Sub SendsOtherPagesBackToHttp()
        AssertAnswer("https://127.0.0.1/Default.aspx", HttpStatusCode.Found, "http://127.0.0.1/Default.aspx")
    End Sub

    <Fact>
    Public Sub LeavesOtherRequestsAlone()
        AssertAnswer("http://127.0.0.1/Default.aspx", HttpStatusCode.OK)
        AssertAnswer("https://127.0.0.1/secure/Account.aspx", HttpStatusCode.OK)
        ' A listed page name that appears only in the query string does not trigger a redirect.
        AssertAnswer("http://127.0.0.1/Default.aspx?next=pay.aspx", HttpStatusCode.OK)
        ' A non-page file under a listed folder is not redirected, so the server's 404 comes back
        ' unchanged.
        AssertAnswer("http://127.0.0.1/secure/logo.gif", HttpStatusCode.NotFound)
        ' The same page that is sent back to HTTP on 443 is answered directly on 8443.
        AssertAnswer("https://127.0.0.1:8443/Default.aspx", HttpStatusCode.OK)
    End Sub

    <Fact>
    Public Sub RepostsPostedFieldsToTheOtherScheme()
        ' The posted note a%26b is decoded to a&b and then HTML-encoded as a&amp;b in the hidden
        ' input, while ?Step=2 is kept in the form action.
        Using response As HttpWebResponse = Send("http://127.0.0.1/shop/Pay.aspx?Step=2", "name=Ann&note=a%26b")
            Assert.Equal("<html><body><form name='Redirect' method='post' action='https://127.0.0.1/shop/Pay.aspx?Step=2' id='Redirect' >" &
                "<input type='hidden' name='name' value = 'Ann'><input type='hidden' name='note' value = 'a&amp;b'></form>" &
                "<script>document.Redirect.submit();</script></body></html>",
                New IO.StreamReader(response.GetResponseStream).ReadToEnd)
        End Using
    End Sub
End Class
