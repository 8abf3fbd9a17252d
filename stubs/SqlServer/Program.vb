' SQL Server stand-in: speaks the part of TDS that System.Data.SqlClient uses with CAMS_BL and hands
' every call on to MariaDB. This module listens on the configured loopback port, one thread a client.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim settings = ConfigurationManager.AppSettings
        Dim listenAddress As IPAddress = IPAddress.Parse(settings("ListenAddress"))
        Dim port As Integer = Integer.Parse(settings("Port"))
        Dim mariaDbConnectionString As String = settings("MariaDbConnectionString")

        Dim listener As New TcpListener(listenAddress, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on {0}:{1}", listenAddress, port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New TdsSession(client, mariaDbConnectionString)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module
