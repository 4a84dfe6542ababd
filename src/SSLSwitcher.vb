' Moves .aspx requests between HTTP and HTTPS according to configuration. Init hooks
' PreRequestHandlerExecute only when both app settings allow it. The handler checks the lowercased
' path against the RequiresSSL path section first, then the file section. When the required and
' actual security differ, non-POST requests get a plain redirect. POSTs instead get an
' auto-submitting form that reposts every field to the other scheme.
Option Explicit On

Imports System.Configuration
Imports System.Web
Imports System.Collections.Specialized


Public Class SSLSwitcher
    Implements IHttpModule
    Public Sub Init(ByVal context As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
        ' Both settings are compared to exact strings, so a missing setting leaves the handler
        ' unregistered and the module inert.
        If ConfigurationManager.AppSettings("TestWithoutSSL") = "N" And ConfigurationManager.AppSettings("EnableSSLSwitching") = "Y" Then
            AddHandler context.PreRequestHandlerExecute, AddressOf context_PreRequestHandlerExecute
        End If
    End Sub

    Public Sub Dispose() Implements System.Web.IHttpModule.Dispose
        'not needed but required
    End Sub

    Private Sub context_PreRequestHandlerExecute(ByVal sender As Object, ByVal e As EventArgs)
        Dim objContext As HttpContext = HttpContext.Current
        Dim blnRequiresSecure As Boolean = False
        Dim filesNV As NameValueCollection = ConfigurationManager.GetSection("RequiresSSL/RequiresSSL_Files")
        Dim pathsNV As NameValueCollection = ConfigurationManager.GetSection("RequiresSSL/RequiresSSL_Paths")

        ' Lowercasing makes the match against lowercased config keys case-insensitive, and the
        ' query string is cut off. For example, "/Shop/Pay.aspx?id=3" becomes "/shop/pay.aspx".
        Dim strFilename As String = objContext.Request.Url.PathAndQuery.ToLower
        If strFilename.IndexOf("?") > -1 Then
            strFilename = strFilename.Substring(0, strFilename.IndexOf("?"))
        End If


        ' Non-page requests such as images keep whatever scheme they arrived with.
        If Not strFilename.ToLower.EndsWith(".aspx") Then
            Exit Sub
        End If

        ' Path entries win; the file section is consulted only when no path entry matches.
        blnRequiresSecure = IsFileInRequiredCollection(pathsNV, strFilename)
        'if we didn't match a folder, try files
        If Not blnRequiresSecure Then
            blnRequiresSecure = IsFileInRequiredCollection(filesNV, strFilename)
        End If

        'if we are configured to be secure but we are NOT
        '-OR- if we are not configured to be secure but we ARE secure then act
        If (blnRequiresSecure And Not objContext.Request.IsSecureConnection) Or (Not blnRequiresSecure And objContext.Request.IsSecureConnection) Then
            ' A redirect would turn a POST into a GET and drop the body, so the fields are
            ' reposted through a form instead.
            If objContext.Request.RequestType.ToUpper.Equals("POST") Then
                objContext.Response.ClearContent()
                objContext.Response.ClearHeaders()
                objContext.Response.Output.Flush()
                Dim objSb As System.Text.StringBuilder = New System.Text.StringBuilder

                objSb.Append("<html><body><form name='Redirect' method='post' action='")

                If blnRequiresSecure And Not objContext.Request.IsSecureConnection Then
                    objSb.Append(HttpUtility.HtmlEncode("https" & UriUtils.GetUrlExcludingScheme(objContext.Request.Url)))
                End If
                If Not blnRequiresSecure And objContext.Request.IsSecureConnection Then
                    objSb.Append(HttpUtility.HtmlEncode("http" & UriUtils.GetUrlExcludingScheme(objContext.Request.Url)))
                End If
                objSb.Append("' id='Redirect' >")

                For Each strKey As String In objContext.Request.Form
                    ' Keys and values are HTML-encoded so they stay inside the attribute quotes.
                    objSb.Append(String.Format("<input type='hidden' name='{0}' value = '{1}'>", HttpUtility.HtmlEncode(strKey), HttpUtility.HtmlEncode(objContext.Request.Form(strKey))))
                Next
                objSb.Append("</form>")
                objSb.Append("<script>document.Redirect.submit();</script>")
                objSb.Append("</body></html>")

                objContext.Response.Write(objSb.ToString)
                ' Ending the response keeps the page handler from running and adding its own
                ' output.
                objContext.Response.End()

            Else ' do normal redirect
                Dim strProtocol As String = IIf(blnRequiresSecure, "https", "http")

                Dim url As Uri = objContext.Request.Url
                Dim redirectUrl As String = String.Format("{0}{1}", strProtocol, UriUtils.GetUrlExcludingScheme(url))

                objContext.Response.Redirect(redirectUrl)
            End If
        End If


    End Sub

    ''' <summary>
    ''' A key matches when the path starts with it (folder) or ends with it (file), and only if its
    ''' value is exactly "true". For example, key "/secure/" matches "/secure/login.aspx". A missing
    ''' section leaves objNV Nothing, so the loop throws and the catch reports no match.
    ''' </summary>
    Private Function IsFileInRequiredCollection(ByVal objNV As NameValueCollection, ByVal strFilename As String) As Boolean
        Dim found As Boolean = False

        Try
            Dim currentKey As String
            For Each currentKey In objNV.AllKeys
                If ((strFilename.StartsWith(currentKey.ToLower)) Or (strFilename.EndsWith(currentKey.ToLower))) _
                        AndAlso (objNV(currentKey) = "true") Then
                    found = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            found = False
        End Try
        Return (found)
    End Function
End Class
