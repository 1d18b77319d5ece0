' Keeps per-file image measurements (size, dimensions, exact and perceptual hashes) in a
' dictionary that is loaded once, at construction, from a JSON file under local app data. TryGet
' accepts a stored entry only while the file's size and last-write ticks still match. Every
' dictionary access is taken under one lock. Save writes a snapshot of the dictionary, and Clear
' empties both memory and disk. Disk failures are swallowed.
Imports System.IO
Imports System.Text.Json

Friend NotInheritable Class CachedImageInfo
    Public Property FilePath As String = String.Empty
    Public Property FileSize As Long
    Public Property LastWriteUtcTicks As Long
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property ExactHash As String = String.Empty
    Public Property PerceptualHash As ULong
End Class

Friend NotInheritable Class ImageCacheService
    Private Shared ReadOnly CacheFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "ImageTwin")

    Private Shared ReadOnly CacheFile As String = Path.Combine(CacheFolder, "image-cache.json")
    ''' <summary>
    ''' Keys compare case-insensitively (set in LoadCache), so paths that differ only in letter case
    ''' share one entry.
    ''' </summary>
    Private ReadOnly _items As Dictionary(Of String, CachedImageInfo)
    Private ReadOnly _syncRoot As New Object()

    Public Sub New()
        _items = LoadCache()
    End Sub

    Public Function TryGet(filePath As String, fileSize As Long, lastWriteUtcTicks As Long, ByRef value As CachedImageInfo) As Boolean
        value = Nothing
        If String.IsNullOrWhiteSpace(filePath) Then Return False

        SyncLock _syncRoot
            Dim existing As CachedImageInfo = Nothing
            If Not _items.TryGetValue(filePath, existing) OrElse existing Is Nothing Then Return False
            ' A file rewritten in place is a miss, for example a stored size of 1,200 against a
            ' current 1,350. The stale entry stays in the dictionary until Put overwrites it.
            If existing.FileSize <> fileSize OrElse existing.LastWriteUtcTicks <> lastWriteUtcTicks Then Return False
            value = existing
            Return True
        End SyncLock
    End Function

    Public Sub Put(value As CachedImageInfo)
        If value Is Nothing OrElse String.IsNullOrWhiteSpace(value.FilePath) Then Return
        SyncLock _syncRoot
            ' Last write wins for a path; no size or time check is made here.
            _items(value.FilePath) = value
        End SyncLock
    End Sub

    Public Sub Save()
        Try
            Directory.CreateDirectory(CacheFolder)
            Dim snapshot As List(Of CachedImageInfo)
            SyncLock _syncRoot
                ' Copies the values under the lock so that serializing and writing happen outside
                ' it; the entry objects themselves are shared, not cloned.
                snapshot = New List(Of CachedImageInfo)(_items.Values)
            End SyncLock
            Dim options As New JsonSerializerOptions() With {.WriteIndented = False}
            File.WriteAllText(CacheFile, JsonSerializer.Serialize(snapshot, options))
        Catch
            ' Optional cache only.
        End Try
    End Sub

    Public Sub Clear()
        SyncLock _syncRoot
            _items.Clear()
        End SyncLock

        Try
            If File.Exists(CacheFile) Then
                File.Delete(CacheFile)
            End If
        Catch
            ' Optional cache only.
        End Try
    End Sub

    Private Shared Function LoadCache() As Dictionary(Of String, CachedImageInfo)
        Dim output As New Dictionary(Of String, CachedImageInfo)(StringComparer.OrdinalIgnoreCase)
        Try
            If Not File.Exists(CacheFile) Then Return output
            ' Entries with blank paths are skipped, and when a path repeats, the later entry
            ' replaces the earlier one.
            Dim values = JsonSerializer.Deserialize(Of List(Of CachedImageInfo))(File.ReadAllText(CacheFile))
            If values Is Nothing Then Return output
            For Each item In values
                If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.FilePath) Then Continue For
                output(item.FilePath) = item
            Next
        Catch
            ' Corrupt cache should be ignored.
        End Try
        ' A read or parse error leaves whatever was added before it, or an empty dictionary.
        Return output
    End Function
End Class
