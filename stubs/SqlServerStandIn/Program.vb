' Starts the SQL Server stand-in (see TdsServer.vb): Program.exe [port] [database file, or :memory:]
Module Program

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Dim database = If(args.Length > 1, args(1), ":memory:")
        Dim server As New TdsServer(port, database)
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1,{0} ({1})", server.Port, database)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
