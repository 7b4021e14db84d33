' SQL Server stand-in (stub): SQL Server can't be had here, so this console program listens where the
' SQL Server Search Tool's SqlClient connects, speaks the part of TDS that its calls use, and hands
' every statement to PostgreSQL through Npgsql. PostgreSQL stores and answers everything.
'
' Settings, all optional: SqlServerStandIn [address [port]]; PostgreSQL is found through PGHOST and
' PGPORT (127.0.0.1 and 5432 by default); PGUSER and PGPASSWORD are its login for Windows logins.
Module Program

    Sub Main(ByVal args As String())
        Dim address As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 1433)
        Dim postgres As New NpgsqlConnectionStringBuilder With {
            .Host = If(Environment.GetEnvironmentVariable("PGHOST"), "127.0.0.1"),
            .Port = CInt(If(Environment.GetEnvironmentVariable("PGPORT"), "5432")),
            .SearchPath = "dbo,public,sys",
            .Username = Environment.GetEnvironmentVariable("PGUSER"), .Password = Environment.GetEnvironmentVariable("PGPASSWORD")}
        ' Windows logins open with this login of the stand-in's own: a SQL login with an empty password
        ' must not fall back to its password.
        Environment.SetEnvironmentVariable("PGPASSWORD", Nothing)

        Dim listener As New TcpListener(IPAddress.Parse(address), port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on {0}:{1}, PostgreSQL at {2}:{3}", address, port, postgres.Host, postgres.Port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), postgres.ConnectionString)
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
