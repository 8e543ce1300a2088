' Stand-in for the hotel program's SQL Server: listens on 127.0.0.1 at the given port, accepts one
' SQL login, and serves the database loaded from the stand-in's schema and the given data scripts.
' Usage: SqlServer PORT USER PASSWORD DATA.sql [MORE.sql ...]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        If args.Length < 4 Then
            Console.Error.WriteLine("Usage: SqlServer PORT USER PASSWORD DATA.sql [MORE.sql ...]")
            Environment.Exit(2)
        End If
        Dim database As New HotelDatabase({Path.Combine(AppContext.BaseDirectory, "schema.sql")}.Concat(args.Skip(3)))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1,{args(0)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, database, args(1), args(2))
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module
