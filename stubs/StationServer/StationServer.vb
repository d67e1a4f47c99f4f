' A plain stand-in for the galriDor stations server and the radio players' pages, which these
' machines can't reach. It answers every request, GET or POST, with the file under its data folder
' at the request's path, and 404 where there is none. It listens on a wildcard host, so requests
' sent through it as an http proxy (http_proxy=http://127.0.0.1:PORT) keep their real addresses.
' Usage: StationServer PORT [DATA_FOLDER]; the data folder beside the program by default.
Public Module StationServer

    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.WriteLine("usage: StationServer PORT [DATA_FOLDER]")
            Return
        End If
        Start(CInt(args(0)), If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")))
        Console.WriteLine("Serving on port " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal port As Integer, ByVal dataFolder As String) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim server As New Threading.Thread(Sub() Serve(listener, dataFolder)) With {.IsBackground = True}
        server.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener, ByVal dataFolder As String)
        Do While listener.IsListening
            Dim context = listener.GetContext()
            Dim file = Path.Combine(dataFolder, context.Request.Url.AbsolutePath.TrimStart("/"c))
            Try
                If IO.File.Exists(file) Then
                    Dim body = IO.File.ReadAllBytes(file)
                    context.Response.ContentLength64 = body.Length
                    context.Response.OutputStream.Write(body, 0, body.Length)
                Else
                    context.Response.StatusCode = 404
                End If
                context.Response.Close()
            Catch ex As ObjectDisposedException
                ' The listener has answered this request itself (411 for a POST without a length).
            End Try
        Loop
    End Sub
End Module
