Public Class clsConfig

    ''' <summary>
    ''' The settings of ProSimUtils.ini (key=value lines) by key.
    ''' </summary>
    Public hv As New Dictionary(Of String, String)

    Public Sub New()
        For Each line In IO.File.ReadLines(IO.Path.Combine(AppContext.BaseDirectory, "ProSimUtils.ini"))
            Dim i = line.IndexOf("="c)
            If i > 0 Then hv(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
        Next
    End Sub

End Class
