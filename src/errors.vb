''' <summary>
''' Sends an exception report to a remote error page and keeps a registry list of the ids the server
''' sends back. handle_error gathers the exception's parts into one escaped query string and hands
''' it to submit. submit navigates a shared WebBrowser and pumps messages until WB_DocCompleted sets
''' done. When the returned page is titled "Error", its body text is taken as an id. createreg makes
''' sure the key and an "ids" multi-string value exist, and the id is then moved to the end of the
''' stored list with no duplicates. The done flag and the browser are module-level state shared by
''' these methods.
''' </summary>
Public Module errors
    Dim done As Boolean = False
    ''' <summary>
    ''' Opened when the module loads; this is Nothing if the key does not exist yet, and createreg
    ''' later replaces it with a writable handle.
    ''' </summary>
    Dim configloc As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ElriRel\Error", True)
    Dim wb As New WebBrowser
    Private Sub createreg()
        Try
            Dim tmp, tmp2 As Microsoft.Win32.RegistryKey
            tmp = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            tmp2 = tmp.CreateSubKey("ElriRel\Error")
            tmp2.Close()
            tmp.Close()
            ' The old handle is closed before reopening, so the field always refers to the key
            ' that was just ensured.
            If configloc IsNot Nothing Then configloc.Close()
            configloc = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ElriRel\Error", True)
        Catch ex As Exception
            MsgBox("Error creating configuration folder: " + ex.Message, MsgBoxStyle.Critical, "")
            Exit Sub
        End Try
        Try
            Dim blank(0) As String
            blank(0) = ""
            ' An empty list is written only when the value is absent, so ids already stored are
            ' kept.
            If configloc.GetValue("ids") Is Nothing Then
                configloc.SetValue("ids", blank, Microsoft.Win32.RegistryValueKind.MultiString)
            End If
        Catch ex As Exception
            MsgBox("Error creating configuration file: " + ex.Message, MsgBoxStyle.Critical, "")
        End Try
    End Sub
    ''' <summary>
    ''' Each optional part starts empty and is read inside its own Try, so a failure on one part
    ''' still lets the report be built and sent.
    ''' </summary>
    Public Sub handle_error(ByVal ex As Exception, ByVal product As String, ByVal version As String, ByVal extrainfo As String)
        Dim data As String = ""
        Dim base As String
        Dim inner As String
        Dim currentdate As String
        Dim [type] As String
        Dim target As String

        'get error data
        Try
            ' Values are joined with no separator. A value that is not a String makes the cast
            ' throw, which leaves data holding only the values read before it.
            For Each child As String In ex.Data.Values
                data = data + child
            Next
        Catch
        End Try

        'get error base
        base = ""
        Try
            If Not ex.GetBaseException Is Nothing Then
                base = ex.GetBaseException.ToString
            End If
        Catch
        End Try

        'get error type
        [type] = ""
        Try
            If Not ex.GetType Is Nothing Then
                [type] = ex.GetType.ToString
            End If
        Catch
        End Try

        'get error inner
        inner = ""
        Try
            If Not ex.InnerException Is Nothing Then
                inner = ex.InnerException.ToString
            End If
        Catch
        End Try

        'get error target
        target = ""
        Try
            If Not ex.TargetSite Is Nothing Then
                target = ex.TargetSite.ToString
            End If
        Catch
        End Try

        'get date
        currentdate = CStr(Today)

        'prepare error message
        Dim message As String = "product=""" + check(product) + """&date=""" + check(currentdate) + """&report=""" + _
                                check("Product: " + product + "<BR> Version: " + version + "<BR> Error Message: " + _
                                ex.Message + "<BR> Data: " + data + "<BR> Base: " + base + _
                                "<BR> Type: " + [type] + "<BR> Help Link: " + ex.HelpLink + "<BR> Inner Exception: " + _
                                inner + "<BR> Source: " + ex.Source + "<BR> Target: " + target + _
                                "<BR> Stack: " + ex.StackTrace + "<BR> Extra Information: " + extrainfo) + """"

        'send the error message
        submit(message)

    End Sub
    Private Sub submit(ByVal message As String)
        ' Reset before navigating, so the wait loop below waits for this page rather than ending
        ' on a flag left over from an earlier report.
        done = False
        ' Removing the handler before adding it keeps exactly one handler attached across repeated
        ' reports, so each page is processed once.
        RemoveHandler wb.DocumentCompleted, AddressOf WB_DocCompleted
        AddHandler wb.DocumentCompleted, AddressOf WB_DocCompleted
        wb.Navigate("http://errors.example/hidden/error.php?" + message)
        ' Blocks the caller until the page completes; DoEvents lets the browser raise
        ' DocumentCompleted on this same thread.
        Do While done = False
            Application.DoEvents()
        Loop
    End Sub
    Private Sub WB_DocCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs)
        Try
            If wb.DocumentTitle = "Error" Then
                'remember the error code

                'create the registry file if it does not exist
                createreg()
                'get the current contents of the registry
                Dim reg() As String = Nothing
                Try
                    reg = configloc.GetValue("ids")
                Catch ex As Exception
                    MsgBox("Error reading configuration file: " + ex.Message, MsgBoxStyle.Critical, "")
                End Try

                'rewrite the registry
                Dim newreg() As String = Nothing
                Dim lengid As Integer = 0
                ' If reg is Nothing because the read failed, this loop throws and the outer Catch
                ' reports it. For example, with reg = {"", "a", "b"} and a returned id of "a",
                ' newreg becomes {"b", "a"}.
                For Each id As String In reg
                    If id <> "" AndAlso id <> wb.Document.Body.InnerText Then
                        'keep the earlier id
                        lengid = lengid + 1
                        Array.Resize(newreg, lengid)
                        newreg(lengid - 1) = id
                    End If
                Next

                ' The returned id is always appended last, so the most recent id sits at the end
                ' of the list.
                lengid = lengid + 1
                Array.Resize(newreg, lengid)
                newreg(lengid - 1) = wb.Document.Body.InnerText

                'write reg back to configuration file
                Try
                    configloc.SetValue("ids", newreg, Microsoft.Win32.RegistryValueKind.MultiString)
                Catch ex As Exception
                    MsgBox("Error writing configuration file: " + ex.Message, MsgBoxStyle.Critical, "")
                End Try
            Else
                'unable to store error report on server
                MsgBox("Error connecting to the ElriRel server", MsgBoxStyle.Exclamation, "")
            End If
        Catch ex As Exception
            MsgBox("Error processing server results: " + ex.Message, MsgBoxStyle.Critical, "")
        End Try
        ' Set after every outcome, including failures, so the wait loop in submit always ends once
        ' the page completes.
        done = True
    End Sub
    ''' <summary>
    ''' For example, `a "b"&amp;c` becomes `a%20'b'%26c`.
    ''' </summary>
    Private Function check(ByVal mystring As String) As String
        ' Each field is wrapped in double quotes in the query, so inner double quotes become
        ' single quotes, and the field is escaped so that characters such as & # % + reach the server as written.
        Return Uri.EscapeDataString(mystring.Replace("""", "'"))
    End Function
End Module
