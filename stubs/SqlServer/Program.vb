' Stands in for Microsoft SQL Server: listens on 127.0.0.1 and speaks enough of TDS 7.4 for
' System.Data.SqlClient, and has MariaDB do the work through MySqlConnector.
' Settings: the port (first argument, or TDS_PORT) and the MariaDB connection string (second argument, or MARIADB).
Module Program

    Sub Main(ByVal args As String())
        Dim port As String = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("TDS_PORT"))
        Dim mariaDb As String = If(args.Length > 1, args(1), Environment.GetEnvironmentVariable("MARIADB"))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(port))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim connection As New Session(client, mariaDb & ";Allow User Variables=true")
            Call New Threading.Thread(AddressOf connection.Run) With {.IsBackground = True}.Start()
        Loop
    End Sub

End Module
