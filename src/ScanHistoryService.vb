' Keeps a summary log of scans as indented JSON, newest first, capped at 100 entries. Add reloads
' the whole file, prepends the entry, trims the list and rewrites the file. LoadHistory returns an
' empty list when the file is missing, holds null or fails to read, so callers never see an
' exception.
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class ScanHistoryEntry
    Public Property ScanDate As Date
    Public Property Mode As String = String.Empty
    Public Property ImagesScanned As Integer
    Public Property DuplicateGroups As Integer
    Public Property DuplicateFiles As Integer
    Public Property RecoverableBytes As Long
End Class

Friend NotInheritable Class ScanHistoryService
    Private Shared ReadOnly HistoryFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "ImageTwin")

    Private Shared ReadOnly HistoryFile As String = Path.Combine(HistoryFolder, "scan-history.json")

    ''' <summary>
    ''' Only shared members are used, so no instance can be created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function LoadHistory() As List(Of ScanHistoryEntry)
        Try
            If Not File.Exists(HistoryFile) Then Return New List(Of ScanHistoryEntry)()
            Return If(JsonSerializer.Deserialize(Of List(Of ScanHistoryEntry))(File.ReadAllText(HistoryFile)),
                      New List(Of ScanHistoryEntry)())
        Catch
            Return New List(Of ScanHistoryEntry)()
        End Try
    End Function

    Public Shared Sub Add(entry As ScanHistoryEntry)
        If entry Is Nothing Then Return
        Try
            ' A corrupt file loads as an empty list, so the next write replaces it with only the
            ' new entry.
            Dim history = LoadHistory()
            history.Insert(0, entry)
            If history.Count > 100 Then
                ' Example: 101 entries after the insert gives RemoveRange(100, 1), which drops the
                ' oldest entry at index 100.
                history.RemoveRange(100, history.Count - 100)
            End If

            Directory.CreateDirectory(HistoryFolder)
            Dim options As New JsonSerializerOptions() With {.WriteIndented = True}
            File.WriteAllText(HistoryFile, JsonSerializer.Serialize(history, options))
        Catch
            ' History should never break scans.
        End Try
    End Sub
End Class
