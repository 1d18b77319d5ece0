' Loads and saves AppSettings as indented JSON in the same local app data folder that the cache
' and history use. Loading never throws: a missing, null or unreadable file yields a fresh
' AppSettings with its defaults. Saving creates the folder first and drops any error.
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class SettingsService
    Private Shared ReadOnly SettingsFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "ImageTwin")

    Private Shared ReadOnly SettingsFile As String = Path.Combine(SettingsFolder, "settings.json")

    Private Sub New()
    End Sub

    Public Shared Function LoadSettings() As AppSettings
        Try
            If Not File.Exists(SettingsFile) Then Return New AppSettings()
            ' A file containing the JSON literal null deserializes to Nothing, so defaults are
            ' substituted.
            Return If(JsonSerializer.Deserialize(Of AppSettings)(File.ReadAllText(SettingsFile)), New AppSettings())
        Catch
            Return New AppSettings()
        End Try
    End Function

    Public Shared Sub SaveSettings(settings As AppSettings)
        If settings Is Nothing Then Return
        Try
            Directory.CreateDirectory(SettingsFolder)
            Dim options As New JsonSerializerOptions() With {.WriteIndented = True}
            File.WriteAllText(SettingsFile, JsonSerializer.Serialize(settings, options))
        Catch
            ' Settings persistence is best-effort.
        End Try
    End Sub
End Class
