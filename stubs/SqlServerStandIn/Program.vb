' Stand-in for SQL Server (not to be had here): listens on 127.0.0.1 at the port in settings.json,
' speaks as much TDS as SqlClient uses, and hands each statement on to PostgreSQL, one
' PostgreSQL database per SQL Server database.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json

Module Program
    Function Main(args As String()) As Integer
        Dim settingsPath = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "settings.json"))
        Dim settings = JsonDocument.Parse(File.ReadAllText(settingsPath)).RootElement
        Dim port = settings.GetProperty("Port").GetInt32()
        Dim postgreSql = settings.GetProperty("PostgreSql").GetString()

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, postgreSql)
            Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function
End Module
