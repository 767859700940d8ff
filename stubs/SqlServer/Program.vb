' Stand-in for SQL Server: listens for TDS connections and serves each on its own thread, with its own
' PostgreSQL session. Settings: --listen ADDRESS:PORT (STANDIN_LISTEN), --postgres CONNECTIONSTRING (STANDIN_POSTGRES).
Module Program
    Sub Main(args As String())
        ' The listener defaults to port 14330 rather than SQL Server's usual 1433.
        Dim listen As String = Setting(args, "--listen", "STANDIN_LISTEN", "127.0.0.1:14330")
        Dim postgres As String = Setting(args, "--postgres", "STANDIN_POSTGRES",
                                         "Host=127.0.0.1;Port=5432;Database=backend;Username=backend;Password=backend")
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim at As Integer = listen.LastIndexOf(":"c)
        Dim listener As New TcpListener(IPAddress.Parse(listen.Substring(0, at)), Integer.Parse(listen.Substring(at + 1)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on " & listen & ", serving PostgreSQL")
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), postgres)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Function Setting(args As String(), name As String, variable As String, fallback As String) As String
        Dim i As Integer = Array.IndexOf(args, name)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Dim value As String = Environment.GetEnvironmentVariable(variable)
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function
End Module
