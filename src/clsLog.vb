''' <summary>
''' Writes each entry as one console line of local time, level, bracketed title and message; no
''' level is filtered out.
''' </summary>
Public Class clsLog

    Public Enum Level
        DEBUG
        INFO
        [ERROR]
        FATAL
    End Enum

    Public Sub addlog(ByVal message As String, ByVal lvl As Level, ByVal title As String)
        Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1} [{2}] {3}", Now, lvl, title, message)
    End Sub

End Class
