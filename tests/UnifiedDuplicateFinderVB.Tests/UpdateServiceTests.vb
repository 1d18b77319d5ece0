Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs UpdateService against stubs/update-server, started on 127.0.0.1 by each test.
''' </summary>
Public Class UpdateServiceTests
    Inherits TestBase

    Private Shared Function StartUpdateServer(version As String) As (Server As Process, ManifestUrl As String)
        ' Binding to port 0 lets the system pick a free port; the listener is then stopped so the
        ' server script can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binary folder until it reaches a folder that contains "stubs".
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' Runs the script under bash with the port and the version the manifest should announce.
        Dim server = Process.Start(New ProcessStartInfo("bash", $"""{Path.Combine(folder, "stubs", "update-server")}"" {port} ""{version}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim manifestUrl = $"http://127.0.0.1:{port}/update.json"
        ' Polls the manifest until it returns content. Any error while the server starts counts as
        ' not ready yet.
        PumpUntil(Function()
                      Try
                          Using client As New WebClient()
                              Return client.DownloadString(manifestUrl).Length > 0
                          End Using
                      Catch
                          Return False
                      End Try
                  End Function, 20)
        Return (server, manifestUrl)
    End Function

    Private Shared Sub StopUpdateServer(server As Process)
        ' Sends SIGTERM through kill, then waits up to 5000 ms for the server to exit.
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(5000)
    End Sub

    <Fact>
    Public Sub CheckAsyncOffersANewerVersionAndTheInstallerIsDownloaded()
        ' 3.0.0 is offered as newer, so CheckAsync must return a manifest whose installer URL can
        ' be downloaded.
        Dim running = StartUpdateServer("3.0.0")
        Try
            Dim manifest = UpdateService.CheckAsync(running.ManifestUrl).GetAwaiter().GetResult()

            Assert.Equal("3.0.0", manifest.Version)
            Dim installer = UpdateService.DownloadInstallerAsync(manifest.InstallerUrl).GetAwaiter().GetResult()
            ' DownloadInstallerAsync returns a local file path. The file's content, ending in a
            ' single LF, is compared and then the file is deleted.
            Assert.Equal("ImageTwin 3.0.0 installer (placeholder)" & vbLf, File.ReadAllText(installer))
            File.Delete(installer)
        Finally
            StopUpdateServer(running.Server)
        End Try
    End Sub

    ''' <summary>
    ''' Both cases expect Nothing: 2.1.1, which this test treats as the running version, and a
    ''' string that doesn't parse as a version.
    ''' </summary>
    <Theory>
    <InlineData("2.1.1")>
    <InlineData("not-a-version")>
    Public Sub CheckAsyncOffersNothingForTheSameOrAnUnreadableVersion(version As String)
        Dim running = StartUpdateServer(version)
        Try
            Assert.Null(UpdateService.CheckAsync(running.ManifestUrl).GetAwaiter().GetResult())
        Finally
            StopUpdateServer(running.Server)
        End Try
    End Sub

    <Fact>
    Public Sub AnInstallerOfferedOverPlainHttpFromAnotherMachineIsNotDownloaded()
        ' No server is started. A plain http URL on a host other than loopback must yield an empty
        ' string instead of a file path.
        Assert.Equal(String.Empty, UpdateService.DownloadInstallerAsync("http://updates.example.invalid/ImageTwinSetup.exe").GetAwaiter().GetResult())
    End Sub
End Class
