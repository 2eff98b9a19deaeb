' A stand-in for the ProSim737 flight simulator's XML gateway (http://127.0.0.1:port/xml?query=...), so that
' ProSimUtils runs without the simulator. It holds the FMS route and the aircraft's position, read from route.xml.
Imports System.Net

Public Class ProSim737

    Public fms As New Dictionary(Of String, String)
    Public aircraft As New Dictionary(Of String, String)
    Private listener As HttpListener

    Public Sub New(ByVal dataFile As String)
        Dim doc As XElement = XElement.Load(dataFile)
        For Each e In doc.<fms>.Elements()
            fms(e.Name.LocalName) = e.Value
        Next
        For Each e In doc.<aircraft>.Elements()
            aircraft(e.Name.LocalName) = e.Value
        Next
    End Sub

    Public Sub start(ByVal port As Integer)
        listener = New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim running = listener
        Task.Run(Sub() serve(running))
    End Sub

    Public Sub [stop]()
        listener.Close()
    End Sub

    Private Sub serve(ByVal running As HttpListener)
        Try
            While True
                Dim ctx = running.GetContext()
                Dim body = Text.Encoding.UTF8.GetBytes(answer(ctx.Request.QueryString("query")).ToString())
                ctx.Response.ContentType = "text/xml"
                ctx.Response.OutputStream.Write(body, 0, body.Length)
                ctx.Response.Close()
            End While
        Catch ex As Exception When Not running.IsListening
            ' stopped
        End Try
    End Sub

    Private Function answer(ByVal query As String) As XElement
        Dim values As Dictionary(Of String, String)
        Select Case query
            Case "fms" : values = fms
            Case "aircraft" : values = aircraft
            Case "resetFms"
                For Each key In {"origin", "destination", "flightNumber", "flightplan"}
                    fms(key) = ""
                Next
                fms("cruiseLevel") = "0"
                values = New Dictionary(Of String, String)
            Case Else
                Return <root><query><%= query %></query><success>false</success><answer/></root>
        End Select
        Return <root><query><%= query %></query><success>true</success>
                   <answer><%= values.Select(Function(kv) New XElement(kv.Key, kv.Value)) %></answer>
               </root>
    End Function

    Shared Sub Main(ByVal args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8080)
        Dim sim As New ProSim737(If(args.Length > 1, args(1), IO.Path.Combine(AppContext.BaseDirectory, "route.xml")))
        sim.start(port)
        Console.WriteLine("ProSim737 stand-in on http://127.0.0.1:{0}/xml?query=fms|aircraft|resetFms", port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class
