' STAND-IN launcher: starts the SQL Server stand-in (and the SMTP stand-in) for AlneTor; see the README.
' Arguments: database file, init script run when that file is new, folder for received mail,
' PFX file of the SMTP stand-in's certificate (made by stubs/setup-cert.sh).
Module Program
    Sub Main(args As String())
        SqlServerStandIn.Start(args(0), args(1), 1433)
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        SmtpStandIn.Start(args(2), args(3), 587)
        Console.WriteLine("SMTP stand-in listening on 127.0.0.1:587")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Accepts connections on 127.0.0.1:port and serves each on a thread of its own.
    Sub Listen(port As Integer, serve As Action(Of Net.Sockets.TcpClient))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Threading.Thread(Sub()
                                          While True
                                              Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                                              Dim ct As New Threading.Thread(Sub() serve(client))
                                              ct.IsBackground = True
                                              ct.Start()
                                          End While
                                      End Sub)
        t.IsBackground = True
        t.Start()
    End Sub
End Module
