' Stand-in for SQL Server that hands the app's T-SQL to PostgreSQL (for development and test on
' machines without SQL Server). This file reads the settings and accepts the client connections.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    ''' <summary>PostgreSQL host and port every session connects to.</summary>
    Friend PgHost As String
    Friend PgPort As Integer

    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port = CInt(Setting("TDS_PORT", "14330"))
        PgHost = Setting("PG_HOST", "127.0.0.1")
        PgPort = CInt(Setting("PG_PORT", "5432"))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, handing T-SQL to PostgreSQL at {PgHost}:{PgPort}")
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Function Setting(name As String, fallback As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function
End Module
