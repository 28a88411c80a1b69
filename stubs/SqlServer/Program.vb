' Stand-in for Microsoft SQL Server (the card system's database server): listens on 127.0.0.1, speaks TDS 7.4
' without encryption to System.Data.SqlClient and runs what it receives on SQLite, one file per database.
' Usage: SqlServer.exe [--port N] [--data DIR] [--user U] [--password P]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program
    Public Port As Integer = 1433
    Public DataDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Public LoginUser As String = "Admin"
    Public LoginPassword As String = "123"
    Public SchemaFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Card3500.sql")

    Public Function Main(args As String()) As Integer
        For i = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : Port = Integer.Parse(args(i + 1))
                Case "--data" : DataDir = Path.GetFullPath(args(i + 1))
                Case "--user" : LoginUser = args(i + 1)
                Case "--password" : LoginPassword = args(i + 1)
            End Select
        Next
        Directory.CreateDirectory(DataDir)
        ' The card database (made from the schema when missing) and master are there from the start, as sysdatabases lists them.
        Dim db As New SqlEngine
        db.Use(Path.GetFileNameWithoutExtension(SchemaFile))
        db.Use("master")
        db.Close()
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Port & ", data " & DataDir)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsSession(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Function
End Module
