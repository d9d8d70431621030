' Stand-in for the ERP's SQL Server (database IXRERA): a TDS listener on 127.0.0.1 for Mono's
' SqlClient, with the data in SQLite (Engine.vb). Arguments: [port, 1433 by default] [database
' file, IXRERA.db beside the program by default]; the file is made on first start from IXRERA.sql.
Imports System.Net
Imports System.Net.Sockets

Module Server
    Sub Main(ByVal Args As String())
        Dim Port As Integer = If(Args.Length > 0, CInt(Args(0)), 1433)
        Dim File As String = If(Args.Length > 1, Args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IXRERA.db"))
        Dim Data As New Engine(File, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IXRERA.sql"))
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        ' Port 0 takes a free port; this line tells which.
        Console.WriteLine("IXRERA stand-in listening on 127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient
            Dim Session As New Tds(Client, Data)
            Dim Th As New Threading.Thread(AddressOf Session.Run)
            Th.IsBackground = True
            Th.Start()
        Loop
    End Sub
End Module
