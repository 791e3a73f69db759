Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Net
Imports NMDbTransfer

''' <summary>
''' The SQL Server stand-in, started in this process on a free port with the seed, shared by the
''' tests of one collection; and the program's command line, run with mono as a user runs it.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    ''' <summary>
    ''' The sa password is also given to the second server that NativeTests starts, so the same
    ''' credentials work on both.
    ''' </summary>
    Public Const Password As String = "Test#Pass1"
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' The GUID makes the directory unique to each fixture instance, so separate runs never share
    ''' packages or database files.
    ''' </summary>
    Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "standin-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _listener As Sockets.TcpListener

    ''' <summary>
    ''' Port 0 lets the listener take a free port, and the real port is read back from
    ''' LocalEndpoint. The seed script copied next to the test binaries is run when the server
    ''' starts.
    ''' </summary>
    Public Sub New()
        _listener = SqlServerStandIn.Program.Start({"--port", "0", "--sa-password", Password, "--data", DataDir,
                                                    "--init", Path.Combine(AppContext.BaseDirectory, "data", "seed.sql")})
        Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    ''' <summary>
    ''' Each call returns a new SqlTarget, so a test can change its password or Info without
    ''' affecting other callers.
    ''' </summary>
    Public Function Target() As SqlTarget
        Return New SqlTarget With {.ServerName = Server, .WindowsAuth = False, .UserId = "sa", .Password = Password}
    End Function

    Public Function Scalar(database As String, sql As String) As Object
        Using c = Target().Open(database), cmd = c.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Column(database As String, sql As String) As List(Of Object)
        Dim l As New List(Of Object)
        Using c = Target().Open(database), cmd = c.CreateCommand()
            cmd.CommandText = sql
            Using r = cmd.ExecuteReader()
                While r.Read() : l.Add(r(0)) : End While
            End Using
        End Using
        Return l
    End Function

    ''' <summary>Runs NMDbTransfer.exe with the arguments, against this stand-in; gives the exit code and what it printed.</summary>
    Public Function Cli(ParamArray args As String()) As Tuple(Of Integer, String)
        ' The fixture's server and sa credentials are added after the caller's arguments.
        Return RunProgram(args.Concat({"--server", Server, "--user", "sa", "--pass", Password}).ToArray())
    End Function

    Public Shared Function RunProgram(args As String()) As Tuple(Of Integer, String)
        ' The program's Debug net48 build is found by climbing four directories up from the test
        ' output folder. Each argument is wrapped in double quotes for mono's command line.
        Dim exe = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "NMDbTransfer", "src", "bin", "Debug", "net48", "NMDbTransfer.exe"))
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Clearing pools first closes this process's idle pooled connections, so they don't show
        ' up as open sessions when the program checks the databases.
        SqlConnection.ClearAllPools()
        Using p = Process.Start(psi)
            ' Stderr is read asynchronously while stdout is read to the end, so a full pipe on one
            ' stream cannot block the child. The result is the exit code and stdout followed by
            ' stderr.
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Tuple.Create(p.ExitCode, out & err.Result)
        End Using
    End Function

    ''' <summary>
    ''' Makes sure the data directory exists and returns a .nmdb path in it. The file itself is
    ''' created by the extract.
    ''' </summary>
    Public Function NewPackage(name As String) As String
        Directory.CreateDirectory(DataDir)
        Return Path.Combine(DataDir, name & ".nmdb")
    End Function

    ''' <summary>
    ''' Stops the listener only; the data directory and its files are left in place.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class

''' <summary>
''' Binds the "StandIn" collection name to a single StandInFixture shared by every test class marked
''' with it.
''' </summary>
<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
