' Stand-in for the error server that errors.vb names, run as: server PORT FILE.
' Reached through http_proxy=http://127.0.0.1:PORT; the prefix is a wildcard because the request names the
' server's own host. It appends each report to FILE as one line (number, product, date, report) and answers a page titled "Error" whose body is that number; a request lacking a field is not stored.
Public Module server
    Sub Main(ByVal args() As String)
        Dim listener As New System.Net.HttpListener
        listener.Prefixes.Add("http://*:" + args(0) + "/")
        listener.Start()
        Dim number As Integer = 0
        Do
            Dim context = listener.GetContext()
            Dim query = context.Request.QueryString
            Dim page As String = "<title>Report refused</title><body>product, date and report are needed</body>"
            If context.Request.Url.AbsolutePath = "/hidden/error.php" AndAlso query("product") IsNot Nothing AndAlso query("date") IsNot Nothing AndAlso query("report") IsNot Nothing Then
                number += 1
                System.IO.File.AppendAllText(args(1), number & vbTab & query("product") & vbTab & query("date") & vbTab & query("report").Replace(vbCr, "").Replace(vbLf, "<BR>") & vbLf)
                page = "<html><head><title>Error</title></head><body>" & number & "</body></html>"
            End If
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(page)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
