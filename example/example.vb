' Throws and catches one exception and reports it: example PRODUCT VERSION EXTRAINFO
Module example
    Sub Main(ByVal args() As String)
        Try
            Throw New InvalidOperationException("Example failure")
        Catch ex As Exception
            error_report.errors.handle_error(ex, args(0), args(1), args(2))
        End Try
    End Sub
End Module
