''' <summary>
''' Returns a URI's absolute text with the leading scheme name cut off.
''' </summary>
Public Class UriUtils
    Public Shared Function GetUrlExcludingScheme(ByVal uri As Uri) As String
        If (uri Is Nothing) Then
            Throw New ArgumentNullException("Parameter uri cannot be null.")
        End If

        Dim url As String = uri.AbsoluteUri
        Dim scheme As String = uri.Scheme
        Return url.Substring(scheme.Length)
    End Function
End Class
