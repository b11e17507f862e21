' Stand-in for the Windows Forms WebBrowser control, whose browser engine Mono lacks here.
' Navigate fetches the page with System.Net (which honours http_proxy) and raises DocumentCompleted;
' a failed fetch completes with an error page of its own title, as a browser shows.
Public Class WebBrowser
    Public Event DocumentCompleted As WebBrowserDocumentCompletedEventHandler
    Public Property DocumentTitle As String
    Public Property Document As New HtmlPart

    ' The page keeps only its body's text, so the document is its own body.
    Public Class HtmlPart
        Public Property Body As HtmlPart = Me
        Public Property InnerText As String
    End Class

    Public Sub Navigate(ByVal url As String)
        Dim html As String
        Try
            html = New System.Net.WebClient().DownloadString(url)
        Catch ex As System.Net.WebException
            html = "<title>Navigation canceled</title><body>" + ex.Message + "</body>"
        End Try
        DocumentTitle = Element(html, "title")
        Document.Body.InnerText = System.Text.RegularExpressions.Regex.Replace(Element(html, "body"), "<[^>]*>", "")
        RaiseEvent DocumentCompleted(Me, New WebBrowserDocumentCompletedEventArgs(New Uri(url)))
    End Sub

    Private Function Element(ByVal html As String, ByVal name As String) As String
        Dim found = System.Text.RegularExpressions.Regex.Match(html, "<" + name + "[^>]*>(.*?)</" + name + ">", System.Text.RegularExpressions.RegexOptions.Singleline)
        Return found.Groups(1).Value
    End Function
End Class
