''' <summary>
''' Checks that GetUrlExcludingScheme keeps everything after the scheme, colon included, and rejects
''' Nothing.
''' </summary>
Public Class UriUtilsTests
    <Fact>
    Public Sub DropsOnlyTheScheme()
        Assert.Equal("://example.com:8080/a/b.aspx?x=1", UriUtils.GetUrlExcludingScheme(New Uri("http://example.com:8080/a/b.aspx?x=1")))
        Assert.Throws(Of ArgumentNullException)(Sub() UriUtils.GetUrlExcludingScheme(Nothing))
    End Sub
End Class
