' Stand-in for the MultiValue database server: one console program that loads data.xml (beside
' it, or the path given as the first argument) and serves NoDotNet's protocol on 127.0.0.1:9003 and
' CaldeVel's on 127.0.0.1:3471.

Module Program
    Sub Main(ByVal args As String())
        Load(If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml")))
        NetBasicServer.Start(9003)
        CaldeVelServer.Start(3471)
        Console.WriteLine("MVServer: NetBasic on 127.0.0.1:9003, CaldeVel on 127.0.0.1:3471")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Accepts connections on 127.0.0.1:port, each served on its own thread.</summary>
    Public Sub Listen(ByVal port As Integer, ByVal serve As Action(Of Net.Sockets.TcpClient))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Threading.Thread(Sub()
                                                 Do
                                                     Dim client = listener.AcceptTcpClient()
                                                     Dim worker As New Threading.Thread(Sub() serve(client))
                                                     worker.IsBackground = True
                                                     worker.Start()
                                                 Loop
                                             End Sub)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub
End Module
