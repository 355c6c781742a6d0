' Stand-in for Microsoft SQL Server (no SQL Server runs on this machine): the server program.
' SqlServer [port] [datafolder]: listens on 127.0.0.1 (default port 1433, data in ./datos), one thread
' per client connection, all of them sharing one T-SQL engine (Motor).

Module Programa

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim puerto As Integer = 1433
        Dim carpeta As String = "datos"
        If args.Length > 0 Then puerto = CInt(args(0))
        If args.Length > 1 Then carpeta = args(1)
        carpeta = Path.GetFullPath(carpeta)
        Directory.CreateDirectory(carpeta)
        Dim motor As New Motor(carpeta)
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("SqlServer: 127.0.0.1:" & puerto & ", datos en " & carpeta)
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim conexion As New TdsConexion(cliente, motor)
            Dim hilo As New Thread(AddressOf conexion.Atiende)
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub

End Module
