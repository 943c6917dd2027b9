Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) once for the whole test run, on a free port of
''' 127.0.0.1 with a fresh data folder and the library's schema, and points the library's global
''' helpers at it, as a calling program does at its start.
''' </summary>
Public Module TestServer
    Private mPort As Integer
    Private mServer As Process

    ''' <summary>The checkout's root, found from the test assembly's own folder.</summary>
    Public ReadOnly Property RepoRoot As String
        Get
            Dim dir = Path.GetDirectoryName(New Uri(GetType(TestServer).Assembly.CodeBase).LocalPath)
            Do Until File.Exists(Path.Combine(dir, "src", "JalvoLia.vbproj"))
                dir = Path.GetDirectoryName(dir)
            Loop
            Return dir
        End Get
    End Property

    Public Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Function ConnectionString(Optional catalog As String = "JalvoLia") As String
        SyncLock GetType(TestServer)
            If mServer Is Nothing Then StartServer()
        End SyncLock
        Return $"Data Source=tcp:127.0.0.1,{mPort};Initial Catalog={catalog};User ID=tester;Password=secret;Encrypt=False;Pooling=False"
    End Function

    Private Sub StartServer()
        mPort = FreePort()
        Dim data = Path.Combine(Path.GetTempPath(), "jalvolia-sql-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(data)
        Dim info As New ProcessStartInfo("dotnet", $"""{Path.Combine(RepoRoot, "stubs", "SqlServer", "bin", "Release", "net10.0", "SqlServer.dll")}"" --port {mPort} --data ""{data}"" --schema ""{Path.Combine(RepoRoot, "src", "db", "schema.sql")}""")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        mServer = Process.Start(info)
        ' The runner may unload the tests' domain before the process ends: stop the server at either.
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf StopServer
        AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf StopServer
        Do
            Dim line = mServer.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("the SQL Server stand-in did not start")
            If line.StartsWith("listening") Then Exit Do
        Loop
    End Sub

    Private Sub StopServer(sender As Object, e As EventArgs)
        If Not mServer.HasExited Then mServer.Kill()
    End Sub

    ''' <summary>Opens a new connection to the stand-in.</summary>
    Public Function OpenConnection(Optional catalog As String = "JalvoLia") As SqlConnection
        Dim conn As New SqlConnection(ConnectionString(catalog))
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Initialises MSSqlHelper.GlobalMSSqlHelper and UserDbGlobalMSSqlHelper (only the first call
    ''' takes effect, as in the library), and returns the global one.
    ''' </summary>
    Public Function InitGlobalHelpers() As MSSqlHelper
        If Not MSSqlHelper.IsUserDbGlobalMSSqlHelperInitialized Then
            MSSqlHelper.InitGlobalMSSqlHelper(OpenConnection())
            MSSqlHelper.InitUserDbGlobalMSSqlHelper(OpenConnection("AppMgr"))
        End If
        Return MSSqlHelper.GlobalMSSqlHelper
    End Function
End Module
