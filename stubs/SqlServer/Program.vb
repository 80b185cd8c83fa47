' STAND-IN for SQL Server, which can't be had here. It listens on 127.0.0.1 at the port its
' App.config names, answers SqlClient in TDS 7.4 (prelogin without encryption, SQL login, batches,
' RPC calls, named transactions) and does the work in SQLite through Mono.Data.Sqlite: one file per
' catalog in the data folder, created from the schema file when it is new.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SqlServerStub

Public Module Program

    Public Sub Main(ByVal args As String())
        Dim settings = ConfigurationManager.AppSettings
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim port As Integer = Integer.Parse(settings("Port"))
        Dim schema As New Schema(File.ReadAllText(Path.Combine(baseDir, settings("SchemaFile"))))
        Dim dataFolder As String = Path.Combine(baseDir, settings("DataFolder"))
        Directory.CreateDirectory(dataFolder)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, data in {1}", port, dataFolder)
        Dim spid As Integer = 50
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            spid += 1
            Dim session As New TdsSession(client, spid, schema, dataFolder, settings("User"), settings("Password"))
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module

End Namespace
