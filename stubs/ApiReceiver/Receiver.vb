' Stand-in for the monitoring API server, which cannot be had: it accepts the status posts at the
' address given (the setting API_REPLICACAO) and prints each body.
Module Receiver
    Sub Main(args As String())
        Dim oListener As New Net.HttpListener
        oListener.Prefixes.Add(args(0))
        oListener.Start()
        Console.WriteLine($"Receiving at {args(0)}")
        Do
            Dim oContext = oListener.GetContext()
            Using rd As New IO.StreamReader(oContext.Request.InputStream)
                Console.WriteLine($"{Now:HH:mm:ss} {oContext.Request.HttpMethod} {rd.ReadToEnd()}")
            End Using
            oContext.Response.Close()
        Loop
    End Sub
End Module
