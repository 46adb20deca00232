' Stand-in for SQL Server: the command that starts it. Its one argument is the port to listen on,
' at 127.0.0.1 (1433 when none is given); it runs until it is stopped.
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Using server As New TdsServer(port)
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & server.Port)
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
