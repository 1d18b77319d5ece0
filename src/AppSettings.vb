''' <summary>
''' Holds user options for folders, file types, similarity matching, theme and updates, each with a
''' default. SettingsService saves it whole as JSON, and any property absent from a loaded file
''' keeps its default here.
''' </summary>
Friend NotInheritable Class AppSettings
    Public Property ImageFolders As New List(Of String)
    Public Property ExcludedFolders As New List(Of String)
    Public Property SelectedTypes As New List(Of String) From {"Documents", "Images", "Videos"}
    Public Property IncludeSubfolders As Boolean = True
    Public Property SimilarMode As Boolean = False
    Public Property SimilarityPercent As Integer = 95
    Public Property BatchSize As Integer = 5000
    Public Property Theme As String = "Light"
    Public Property KeepRule As String = "Highest resolution"
    Public Property PreferredFormat As String = ".jpg"
    Public Property UpdateManifestUrl As String = "https://example.com/releases/update.json"
End Class
