' A stand-in for Microsoft SQL Server, for BELNOVIK's tests and example only: SQL Server cannot run
' here. It answers System.Data.SqlClient on the wire (plain TDS 7.4, no TLS) and hands every
' statement to an in-memory SQLite database. Started as `dotnet run -- <port>`, it listens on
' 127.0.0.1:<port> until it is ended.
Module Program
    Sub Main(args As String())
        Dim server As New TdsServer(Integer.Parse(args(0)))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
