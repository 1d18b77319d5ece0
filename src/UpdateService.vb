Imports System.Net.Http
Imports System.Text.Json

''' <summary>
''' Shared helpers for updating the program. CheckAsync fetches a JSON manifest and returns it only
''' when its version is newer than this assembly. DownloadInstallerAsync saves an installer to a
''' uniquely named temp file and returns its path. LaunchInstaller starts that file through the
''' shell. Bad input gives Nothing or an empty string, but network errors are not caught.
''' </summary>
Friend NotInheritable Class UpdateService
    Private Sub New()
    End Sub

    Public Shared Sub LaunchInstaller(installerPath As String)
        ' This catches the empty string that DownloadInstallerAsync returns when it rejects a URL.
        If String.IsNullOrWhiteSpace(installerPath) OrElse Not IO.File.Exists(installerPath) Then Return
        Dim info As New ProcessStartInfo(installerPath) With {.UseShellExecute = True}
        Process.Start(info)
    End Sub

    Public Shared Async Function CheckAsync(manifestUrl As String) As Task(Of UpdateManifest)
        If String.IsNullOrWhiteSpace(manifestUrl) Then Return Nothing

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(15)
            Dim json = Await client.GetStringAsync(manifestUrl)
            Dim manifest = JsonSerializer.Deserialize(Of UpdateManifest)(json)
            If manifest Is Nothing OrElse String.IsNullOrWhiteSpace(manifest.Version) Then Return Nothing

            Dim currentVersion = GetType(UpdateService).Assembly.GetName().Version
            Dim remoteVersion As Version = Nothing
            If Not Version.TryParse(manifest.Version, remoteVersion) Then Return Nothing
            If currentVersion IsNot Nothing AndAlso remoteVersion.CompareTo(currentVersion) <= 0 Then Return Nothing

            Return manifest
        End Using
    End Function

    Public Shared Async Function DownloadInstallerAsync(installerUrl As String) As Task(Of String)
        If String.IsNullOrWhiteSpace(installerUrl) Then Return String.Empty
        ' An installer is only taken over HTTPS, or from this machine itself.
        Dim installerUri As Uri = Nothing
        If Not Uri.TryCreate(installerUrl, UriKind.Absolute, installerUri) OrElse (installerUri.Scheme <> Uri.UriSchemeHttps AndAlso Not installerUri.IsLoopback) Then Return String.Empty

        ' The GUID in "N" format is 32 hex digits, so repeated downloads never overwrite an
        ' earlier file.
        Dim fileName = $"ImageTwinSetup_{Guid.NewGuid():N}.exe"
        Dim installerPath = IO.Path.Combine(IO.Path.GetTempPath(), fileName)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromMinutes(10)
            ' The whole installer is held in memory before it is written to disk.
            Dim bytes = Await client.GetByteArrayAsync(installerUrl)
            IO.File.WriteAllBytes(installerPath, bytes)
        End Using

        Return installerPath
    End Function
End Class
