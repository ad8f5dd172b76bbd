' Stands in for Microsoft SQL Server: listens on 127.0.0.1 ($SQLSERVER_PORT, 1433), speaks TDS 7.4 as
' System.Data.SqlClient sends it, and runs the statements on PostgreSQL ($SQLSERVER_PGPORT), one schema per
' database. Started by `up`; `--exec DATABASE FILE` runs a T-SQL file (batches split at GO lines) instead.
Module Program

    Friend ReadOnly PgPort As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PGPORT"), "54330")

    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        If args.Length = 3 AndAlso args(0) = "--exec" Then Return ExecFile(args(1), args(2))
        Dim port = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & ", PostgreSQL on port " & PgPort)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim th As New Threading.Thread(Sub() Call New Session(client.GetStream()).Run())
            th.IsBackground = True
            th.Start()
        Loop
    End Function

    Private Function ExecFile(database As String, file As String) As Integer
        Dim s As New Session(Nothing)
        s.Open(If(Environment.GetEnvironmentVariable("SQLSERVER_USER"), "sa"), If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "Senha123"), database)
        Dim batches = Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
        For Each b In batches
            s.Execute(b, Nothing, False)
            If s.Errors.Count > 0 Then
                Console.Error.WriteLine(file & ": " & String.Join(Environment.NewLine, s.Errors))
                Return 1
            End If
        Next
        Return 0
    End Function

End Module
