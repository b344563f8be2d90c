' SQL Server stand-in for WelraRia's tests and example site; it is no SQL Server. It speaks enough
' of TDS 7.4 for System.Data.SqlClient (PRELOGIN without encryption, LOGIN7, SQL batches and RPC
' calls) and hands every statement and stored procedure on to MariaDB, which does the real work.
' Settings: TDS_PORT (1433) and MARIADB, the MariaDB connection string without a database; the
' database is the one named in each login.
Imports System.Net
Imports System.Net.Sockets

Module Program
    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port As Integer = CInt(If(Environment.GetEnvironmentVariable("TDS_PORT"), "1433"))
        Dim mariadb As String = If(Environment.GetEnvironmentVariable("MARIADB"), "Server=127.0.0.1;User ID=welraria;Password=welraria")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), mariadb)
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module
