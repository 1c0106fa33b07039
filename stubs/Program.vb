' Starts the stand-ins for the tests and the example (see README):
'   Stubs --sql-port N --db FILE --gateway-port N --cert FILE --tls-host HOST [FILE.sql ...]
Module Program
    Sub Main(args As String())
        Dim options As New Dictionary(Of String, String)
        Dim sqlFiles As New List(Of String)
        Dim i = 0
        Do While i < args.Length
            If args(i).StartsWith("--") Then
                options(args(i)) = args(i + 1)
                i += 2
            Else
                sqlFiles.Add(args(i))
                i += 1
            End If
        Loop
        Call New TdsServer(options("--db"), sqlFiles).Start(CInt(options("--sql-port")))
        Call New Gateway(options("--tls-host"), options("--cert")).Start(CInt(options("--gateway-port")))
        Console.WriteLine("stand-ins ready")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Accepts connections on 127.0.0.1:port and serves each on a thread of its own.</summary>
    Sub Listen(port As Integer, serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(Sub()
                                       Do
                                           Dim client = listener.AcceptTcpClient()
                                           Dim worker As New Thread(Sub() serve(client)) With {.IsBackground = True}
                                           worker.Start()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        acceptor.Start()
    End Sub
End Module
