' STAND-IN for SQL Server, which these machines cannot have. A plain console program that listens on
' 127.0.0.1, speaks TDS 7.4 to System.Data.SqlClient, keeps its databases in memory and answers the
' statements NMDbTransfer sends (../../../shared/STANDIN.md). It is not a SQL engine.
'
'   mono SqlServerStandIn.exe [--port 1433] [--sa-password TEXT] [--data DIR] [--instance NAME]
'                             [--version 16.0.1000.6] [--init FILE.sql ...]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    Public Function Main(args As String()) As Integer
        Dim listener = Start(args)
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1,{CType(listener.LocalEndpoint, IPEndPoint).Port}")
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    Private Function Arg(args As String(), name As String, dflt As String) As String
        Dim i = Array.FindIndex(args, Function(a) String.Equals(a, name, StringComparison.OrdinalIgnoreCase))
        Return If(i >= 0 AndAlso i < args.Length - 1, args(i + 1), dflt)
    End Function

    ''' <summary>Runs the --init scripts, then listens and serves each client on its own thread.</summary>
    Public Function Start(args As String()) As TcpListener
        Dim server As New ServerModel With {
            .InstanceName = Arg(args, "--instance", Nothing),
            .ProductVersion = Arg(args, "--version", "16.0.1000.6"),
            .DataFolder = Path.GetFullPath(Arg(args, "--data", Path.Combine(Path.GetTempPath(), "SqlServerStandIn")))}
        Dim sa As New Login With {.Name = "sa", .Password = Arg(args, "--sa-password", "StandIn#1"), .Sid = {1}}
        server.Logins.Add(sa)
        server.Databases.Add(New Database With {.Name = "master", .Id = 1, .OwnerSid = sa.Sid})
        For i = 0 To args.Length - 2
            If args(i) = "--init" Then RunScript(server, sa, File.ReadAllText(args(i + 1)))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(Arg(args, "--port", "1433")))
        listener.Start()
        Dim accept As New Thread(Sub()
                                     Try
                                         Do
                                             Dim client = listener.AcceptTcpClient()
                                             client.NoDelay = True
                                             Dim t As New Thread(AddressOf New Connection(server, client).Run) With {.IsBackground = True}
                                             t.Start()
                                         Loop
                                     Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                                     End Try
                                 End Sub) With {.IsBackground = True}
        accept.Start()
        Return listener
    End Function

    Private Sub RunScript(server As ServerModel, sa As Login, script As String)
        Dim engine As New Engine(server)
        Dim session As New Session With {.Login = sa}
        For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If batch.Trim() = "" Then Continue For
            engine.Execute(session, batch, New Dictionary(Of String, Object), New List(Of String))
        Next
    End Sub
End Module
