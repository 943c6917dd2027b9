Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.ServiceModel
Imports System.Windows.Forms
Imports Ionic.Zip

''' <summary>
''' Starts the deploy-service stand-in (stubs/DeployService) on a free port over a fresh folder, points
''' ServiceClient.GlobalDeployClient (built from App.config) at it and sends ApplicationData to a
''' fresh folder (XDG_CONFIG_HOME); stops the service and restores the variable at the end.
''' </summary>
Public Class DeployServer
    Implements IDisposable

    ''' <summary>
    ''' A separate temp folder per fixture instance, named with a dashless GUID so runs cannot share
    ''' it; the served folder and the client's application data both live under it, so Dispose can
    ''' remove everything with one recursive delete.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "deploy-" + Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' FreePort runs in this field initializer, before the constructor body, so the number is ready
    ''' when the service's command line is built.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' Read in a field initializer, so it is captured before the constructor changes the variable;
    ''' it is Nothing if the variable was unset, and restoring Nothing removes it again.
    ''' </summary>
    Private ReadOnly oldConfigHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly service As Process

    Public Sub New()
        ' The served folder must exist before the service is started with it as its root.
        Directory.CreateDirectory(Path.Combine(Root, "srv"))
        ' On Mono the ApplicationData special folder follows XDG_CONFIG_HOME, so from here on the
        ' client and Local both resolve into Root/appdata instead of the real user folder.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "appdata"))
        ' The exe path and root are quoted so paths with spaces stay single arguments;
        ' UseShellExecute must be False for standard output to be redirected.
        service = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} --root ""{2}""",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeployService.exe"), Port, Path.Combine(Root, "srv"))) With
            {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reads the service's output line by line until it prints its "listening on" line, so no
        ' test calls the service before it accepts connections.
        Dim line As String
        Do
            line = service.StandardOutput.ReadLine()
            ' ReadLine gives Nothing at end of stream, meaning the service exited or closed its
            ' output without announcing itself; throwing here ends what would otherwise be an
            ' endless loop.
            If line Is Nothing Then Throw New InvalidOperationException("DeployService did not start")
        Loop Until line.StartsWith("listening on")
        ' Repoints the shared global client, so every user of ServiceClient.GlobalDeployClient in
        ' this process now talks to this service instance.
        ServiceClient.GlobalDeployClient.Endpoint.Address = New EndpointAddress(String.Format("http://127.0.0.1:{0}/", Port))
    End Sub

    Public Shared Function FreePort() As Integer
        ' Binding port 0 on loopback lets the operating system choose an unused port; the real
        ' number is only known after Start, from LocalEndpoint.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        ' The listener is stopped so the port is free again for the service, or left unused as a
        ' dead address in the error test.
        listener.Stop()
    End Function

    ''' <summary>Writes a file into the served folder with the given UTC write time.</summary>
    Public Function Put(relPath As String, content As String, time As Date) As String
        ' Backslashes become slashes so Windows-style test paths nest as folders on Unix, e.g.
        ' "C1\reports\r.rpt" becomes Root/srv/C1/reports/r.rpt; the full path is returned so tests
        ' can rewrite the file later.
        Put = Path.Combine(Root, "srv", relPath.Replace("\"c, "/"c))
        Directory.CreateDirectory(Path.GetDirectoryName(Put))
        ' Nothing skips writing and only re-stamps the time, which PutAssembly uses after another
        ' writer has created the file.
        If content IsNot Nothing Then File.WriteAllText(Put, content)
        ' The time is set after writing, because writing the content stamps the file with the
        ' current time.
        File.SetLastWriteTimeUtc(Put, time)
    End Function

    ''' <summary>Where the client keeps relPath under ApplicationData.</summary>
    Public Function Local(relPath As String) As String
        ' Uses the same slash conversion as Put, so a relPath passed to Put maps to the client's
        ' copy of that file.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroVo", relPath.Replace("\"c, "/"c))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and awaited before Root is deleted so the service no longer holds
        ' files there; the variable is restored before the folder goes.
        service.Kill()
        service.WaitForExit()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", oldConfigHome)
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' The class fixture gives all these tests one DeployServer, so they share one service and folder;
''' each test therefore works under its own customer folder, C1 to C7, and seeds only that.
''' </summary>
Public Class DeployTests
    Implements IClassFixture(Of DeployServer)

    ''' <summary>
    ''' A fixed UTC reference time; Put stamps server files with it or an offset from it, so
    ''' freshness comparisons are predictable.
    ''' </summary>
    Private Shared ReadOnly T0 As Date = New Date(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc)
    Private ReadOnly srv As DeployServer
    ''' <summary>
    ''' The global client, already repointed by the fixture, because xUnit builds the fixture before
    ''' passing it to this constructor.
    ''' </summary>
    Private ReadOnly client As ServiceClient = ServiceClient.GlobalDeployClient

    Public Sub New(server As DeployServer)
        srv = server
    End Sub

    Private Shared Function Entries(zipBytes As Byte()) As String
        Using zip = ZipFile.Read(New MemoryStream(zipBytes))
            ' Directory entries are skipped and names sorted before joining, so the result does
            ' not depend on the order inside the zip, e.g. "bin/P.dll,bin/P.txt".
            Return String.Join(",", zip.Where(Function(e) Not e.IsDirectory).Select(Function(e) e.FileName).OrderBy(Function(n) n))
        End Using
    End Function

    <Fact>
    Public Sub GlobalClientFromConfigAnswersTheFiveCalls()
        ' The property must hand back the same instance each time, otherwise the fixture's
        ' endpoint change would not reach it.
        Assert.Same(client, ServiceClient.GlobalDeployClient)
        srv.Put("C1\Sales\Programs\P\bin\P.dll", "p", T0)
        srv.Put("C1\Sales\Programs\P\bin\P.txt", "doc", T0.AddMinutes(-5))
        srv.Put("C1\Sales\V\bin\V.dll", "v", T0)
        srv.Put("C1\reports\r.rpt", "report", T0)
        srv.Put("C1\_FrameworkRK\f.dll", "f", T0)

        ' The expected T0 is the dll's stamp; P.txt in the same program is five minutes older.
        Assert.Equal(T0, client.UpdateTime("C1", "Sales", "P"))
        Assert.Equal("bin/P.dll,bin/P.txt", Entries(client.GetProgram("C1", "Sales", "P")))
        Assert.Equal("bin/V.dll", Entries(client.GetView("C1", "Sales", "V")))
        Assert.Equal("f.dll", Entries(client.GetFramework("C1")))
        ' GetFile takes a path relative to the customer folder and returns the raw bytes, decoded
        ' here as UTF-8.
        Assert.Equal("report", Text.Encoding.UTF8.GetString(client.GetFile("C1", "reports\r.rpt")))
    End Sub

    <Fact>
    Public Sub DownloadProgramIfNeededFetchesOnlyANewerProgram()
        Dim serverDll = srv.Put("C2\Sales\Programs\P\bin\P.dll", "one", T0)
        srv.Put("C2\Sales\Programs\P\bin\P.txt", "doc", T0.AddMinutes(-5))
        ' The first call finds no local copy, so both program files arrive.
        client.DownloadProgramIfNeeded("C2", "Sales", "P")
        Assert.Equal("one", File.ReadAllText(srv.Local("C2\Sales\Programs\P\bin\P.dll")))
        Assert.Equal("doc", File.ReadAllText(srv.Local("C2\Sales\Programs\P\bin\P.txt")))

        ' A file the client did not get survives as long as nothing newer is on the server.
        Dim marker = srv.Local("C2\Sales\Programs\P\marker")
        File.WriteAllText(marker, "")
        ' Server files unchanged since the last download, so the call must leave the local folder,
        ' marker included, alone.
        client.DownloadProgramIfNeeded("C2", "Sales", "P")
        Assert.True(File.Exists(marker))

        File.WriteAllText(serverDll, "two")
        ' Stamped an hour after T0 so the server dll is unmistakably newer than the local copy.
        File.SetLastWriteTimeUtc(serverDll, T0.AddHours(1))
        client.DownloadProgramIfNeeded("C2", "Sales", "P")
        Assert.Equal("two", File.ReadAllText(srv.Local("C2\Sales\Programs\P\bin\P.dll")))
        ' The marker's disappearance shows the newer program replaced the whole local folder, not
        ' just the changed dll.
        Assert.False(File.Exists(marker))
    End Sub

    <Fact>
    Public Sub DownloadViewIfNeedKeepsACurrentViewAndDownloadViewAlwaysReplacesIt()
        srv.Put("C3\Sales\V\bin\V.dll", "view", T0)
        ' A side file newer than the view's dll: the client compares the dll, so it is no reason to download again.
        srv.Put("C3\Sales\V\VDataModel.xml", "model", T0.AddHours(1))
        client.DownloadViewIfNeed("C3", "Sales", "V")
        Assert.Equal("view", File.ReadAllText(srv.Local("C3\Sales\V\bin\V.dll")))
        Dim marker = srv.Local("C3\Sales\V\marker")
        File.WriteAllText(marker, "")
        ' The view's dll is unchanged, so the marker stays.
        client.DownloadViewIfNeed("C3", "Sales", "V")
        Assert.True(File.Exists(marker))
        ' DownloadView has no freshness check: the folder is replaced even though nothing changed,
        ' and the dll comes back.
        client.DownloadView("C3", "Sales", "V")
        Assert.False(File.Exists(marker))
        Assert.True(File.Exists(srv.Local("C3\Sales\V\bin\V.dll")))
    End Sub

    <Fact>
    Public Sub ReportsAndFrameworkFilesArriveSingly()
        srv.Put("C4\reports\r.rpt", "report", T0)
        Dim serverFile = srv.Put("C4\_FrameworkRK\f.dll", "f1", T0)
        client.DownloadReportIfNeeded("C4", "r.rpt")
        Assert.Equal("report", File.ReadAllText(srv.Local("C4\reports\r.rpt")))

        ' With no local copy the framework file is needed; after the download the same check
        ' answers False.
        Assert.True(client.CheckIfFileIsNeeded("C4", "f.dll"))
        client.DownloadFileIfNeeded("C4", "f.dll")
        Assert.Equal("f1", File.ReadAllText(srv.Local("C4\_FrameworkRK\f.dll")))
        Assert.False(client.CheckIfFileIsNeeded("C4", "f.dll"))

        ' WriteAllText stamps the server file with the current time; DownloadFile fetches it
        ' whatever the time, and takes the path relative to the customer folder, unlike
        ' DownloadFileIfNeeded, which takes the bare file name.
        File.WriteAllText(serverFile, "f2")
        client.DownloadFile("C4", "_FrameworkRK\f.dll")
        Assert.Equal("f2", File.ReadAllText(srv.Local("C4\_FrameworkRK\f.dll")))
    End Sub

    <Fact>
    Public Sub DownloadFrameworkReplacesTheFrameworkFolder()
        srv.Put("C5\_FrameworkRK\a.dll", "a", T0)
        srv.Put("C5\_FrameworkRK\sub\b.txt", "b", T0)
        Dim stale = srv.Local("C5\_FrameworkRK\old.dll")
        Directory.CreateDirectory(Path.GetDirectoryName(stale))
        ' A local file the server does not have; its removal shows the download replaces the
        ' folder rather than merging into it.
        File.WriteAllText(stale, "")
        client.DownloadFramework("C5")
        Assert.Equal("a", File.ReadAllText(srv.Local("C5\_FrameworkRK\a.dll")))
        Assert.Equal("b", File.ReadAllText(srv.Local("C5\_FrameworkRK\sub\b.txt")))
        Assert.False(File.Exists(stale))
    End Sub

    ''' <summary>A real assembly named {name}.dll, written into the served folder.</summary>
    Private Sub PutAssembly(relFolder As String, name As String)
        ' Put first creates the folder and returns the dll's path; the assembly builder then
        ' overwrites that file.
        Dim dir = Path.GetDirectoryName(srv.Put(relFolder + "\" + name + ".dll", "", T0))
        ' Save access with a directory makes the builder write the assembly file into that folder.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(name), AssemblyBuilderAccess.Save, dir)
        ' One public type is defined so the test can prove the loaded assembly is the built one;
        ' CreateType must finish before Save.
        ab.DefineDynamicModule(name, name + ".dll").DefineType(name + ".Plugin", TypeAttributes.Public).CreateType()
        ab.Save(name + ".dll")
        ' Save stamped the file with the current time, so it is reset to T0 without touching the
        ' content.
        srv.Put(relFolder + "\" + name + ".dll", Nothing, T0)
    End Sub

    <Fact>
    Public Sub CloudModeLoadsDownloadedAssembliesAndReports()
        PutAssembly("C6\Sales\Programs\CloudProg\bin", "CloudProg")
        PutAssembly("C6\Sales\CloudView\bin", "CloudView")
        srv.Put("C6\reports\cloud.rpt", "report", T0)

        ' Mono reads the app config once and keeps it in its configuration system; the test adds the
        ' host's CloudClient setting there for the duration.
        Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim settings = CType(system.GetType().GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system), Configuration).AppSettings.Settings
        ' Names the customer folder, C6, whose files the cloud-mode calls below download; the
        ' Finally removes it so later tests do not run in cloud mode.
        settings.Add("CloudClient", "C6")
        Try
            Dim dir As String = Nothing
            ' The folder the assembly came from is returned through the ByRef dir, expected to be
            ' the local download folder; True asks for a program, under Programs, and False for a
            ' view.
            Assert.NotNull(CommonRes.LoadAssembly("Sales", "CloudProg", True, dir).GetType("CloudProg.Plugin"))
            Assert.Equal(srv.Local("C6\Sales\Programs\CloudProg\bin"), dir)
            Assert.NotNull(CommonRes.LoadAssembly("Sales", "CloudView", False, dir).GetType("CloudView.Plugin"))
            Assert.Equal(srv.Local("C6\Sales\CloudView\bin"), dir)
            Dim report = CommonRes.GetReportPath("cloud.rpt")
            Assert.Equal(srv.Local("C6\reports\cloud.rpt"), report)
            Assert.Equal("report", File.ReadAllText(report))
        Finally
            settings.Remove("CloudClient")
        End Try
    End Sub

    ''' <summary>Runs action; a timer in the message box's loop notes the box's caption and text and closes it.</summary>
    Private Shared Function BoxShownBy(action As Action) As String
        ' Stays Nothing if no form was open during any tick.
        Dim shown As String = Nothing
        ' A Windows Forms timer ticks on the UI thread's message loop, which the modal message box
        ' keeps pumping while action is blocked inside it.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   If Application.OpenForms.Count = 0 Then Return
                                   ' The most recently opened form is taken to be the message box;
                                   ' msgbox_text is the private field where Mono's message box
                                   ' keeps its text.
                                   Dim box = Application.OpenForms(Application.OpenForms.Count - 1)
                                   shown = box.Text + ": " + CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                   box.Close()
                               End Sub
            t.Start()
            action()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub ErrorsWithTheServerStoppedAreLoggedOrReported()
        ' A separate client, so the global client's endpoint stays on the running service.
        Dim stopped As New ServiceClient()
        ' A port that was just released, so nothing listens there and every call fails to connect.
        stopped.Endpoint.Address = New EndpointAddress(String.Format("http://127.0.0.1:{0}/", DeployServer.FreePort()))
        Dim log = Path.Combine(Application.StartupPath, "err.log")
        ' The log's current size, 0 if absent, so growth shows this call logged; the test deletes
        ' the log at the end only if it created it.
        Dim logged = If(File.Exists(log), New FileInfo(log).Length, 0)

        ' The IfNeeded downloads log the error and return; the plain downloads let it reach the caller.
        stopped.DownloadProgramIfNeeded("C7", "Sales", "P")
        Assert.True(New FileInfo(log).Length > logged)
        Assert.ThrowsAny(Of CommunicationException)(Sub() stopped.DownloadProgram("C7", "Sales", "P"))

        ' The framework-file checks show the error (and log it); CheckIfFileIsNeeded then answers True.
        Dim needed = False
        Dim shown = BoxShownBy(Sub() needed = stopped.CheckIfFileIsNeeded("C7", "f.dll"))
        Assert.True(needed)
        ' Caption, then the message, which is expected to begin with the customer.
        Assert.StartsWith("DraroVo: Customer: C7", shown)
        Assert.Contains("File Name:f.dll", BoxShownBy(Sub() stopped.DownloadFileIfNeeded("C7", "f.dll")))
        If logged = 0 Then File.Delete(log)
    End Sub
End Class
