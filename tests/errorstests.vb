Public Class errorstests
    Private ReadOnly key As String = "Software\ElriRel\Error"

    Private Function FreePort() As Integer
        Dim probe As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        probe.Start()
        ' Binding port 0 lets the system pick an unused port; Stop releases it so the server can
        ' bind it.
        FreePort = CType(probe.LocalEndpoint, System.Net.IPEndPoint).Port
        probe.Stop()
    End Function

    ' Starts the stand-in server on a port of its own and points the proxy at it; returns its file.
    Private Function Serve() As String
        Dim port = FreePort()
        Dim file = System.IO.Path.GetTempFileName()
        Dim thread As New System.Threading.Thread(Sub() server.Main({port.ToString(), file}))
        thread.IsBackground = True
        thread.Start()
        ' Gives the listener time to start before the first report is sent.
        System.Threading.Thread.Sleep(1000)
        System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:" & port)
        Return file
    End Function

    Private Function Report(ByVal extrainfo As String) As Exception
        Try
            Throw New InvalidOperationException("a ""quoted"" failure")
        Catch ex As Exception
            ex.Data("first") = "alpha"
            ex.Data("second") = 42
            error_report.errors.handle_error(ex, "Some""Product", "4.2", extrainfo)
            Return ex
        End Try
    End Function

    Private Function Ids() As String()
        Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key).GetValue("ids")
    End Function

    <Fact>
    Public Sub Sending()
        Dim file = Serve()
        Dim ex = Report("more ""info"" & 50% #1 + 2")
        Dim lines = System.IO.File.ReadAllLines(file)
        Assert.Single(lines)
        ' Each Serve starts a new server counting from 1; the test expects the product's quote to
        ' become an apostrophe and each field to be quoted.
        Assert.StartsWith("1" & vbTab & """Some'Product""" & vbTab & """" & CStr(Today) & """", lines(0))
        For Each field In {"Version: 4.2", "Error Message: a 'quoted' failure", "Data: alpha42", "Type: System.InvalidOperationException",
                           "Stack: " & ex.StackTrace.Replace(vbCr, "").Replace(vbLf, "<BR>"), "Extra Information: more 'info' & 50% #1 + 2"}
            Assert.Contains(field, lines(0))
        Next
    End Sub

    <Fact>
    Public Sub Keeping()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(key, False)
        Serve()
        Report("")
        Assert.Equal({"1"}, Ids())
        ' The seed holds an empty entry and "2"; the server's next number is 2, so the test
        ' expects the empty entry dropped and "2" not repeated.
        Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, True).SetValue("ids", {"", "2", "9"}, Microsoft.Win32.RegistryValueKind.MultiString)
        Report("")
        Assert.Equal({"9", "2"}, Ids())
    End Sub

    <Fact>
    Public Sub Telling()
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key).SetValue("ids", {"5"}, Microsoft.Win32.RegistryValueKind.MultiString)
        ' Nothing listens on this port, so the fetch fails.
        System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:" & FreePort())
        Dim shown = False
        ' Closes whatever form the failure shows, so Report can return.
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    If Application.OpenForms.Count > 0 Then
                                        shown = True
                                        Application.OpenForms(0).Close()
                                    End If
                                End Sub
        closer.Start()
        Report("")
        closer.Stop()
        Assert.True(shown)
        ' With no number returned, the list must stay unchanged.
        Assert.Equal({"5"}, Ids())
    End Sub
End Class
