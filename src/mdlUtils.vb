Public Module mdlUtils

    Public Enum STATUS
        OK
        WARN
        FAIL
    End Enum

    Private ReadOnly http As New System.Net.Http.HttpClient

    ''' <summary>
    ''' HTTP GET of url; returns the answer's text, or "" when it fails. With logErrors the failure is logged.
    ''' </summary>
    Public Function getHTML(ByVal url As String, ByVal logErrors As Boolean) As String
        Try
            Return http.GetStringAsync(url).Result
        Catch ex As Exception
            If logErrors Then handleException(ex, "HTTP", url)
            Return ""
        End Try
    End Function

    Public Sub handleException(ByVal ex As Exception, ByVal title As String, ByVal where As String)
        mySYS.log.addlog(where & ": " & ex.ToString(), clsLog.Level.ERROR, title)
    End Sub

End Module
