' Finds duplicate office documents, PDFs and text files by exact content, one batch of supported
' files at a time. ScanBatch takes the next slice of matching paths from EnumerateBatch and hashes
' only files whose length matches another file in that slice. ComputeSha256 supplies the hashes,
' and records whose size and hash both agree are grouped into a BatchScanResult. Callers page
' through a tree by passing the previous EndIndexExclusive as the next startIndex until ReachedEnd
' is set.
Imports System.IO
Imports System.Security.Cryptography

Public NotInheritable Class DocumentRecord
    Public Property GroupId As Integer
    Public Property FilePath As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property Extension As String = String.Empty
    Public Property SizeBytes As Long
    Public Property Sha256 As String = String.Empty
    Public Property LastModified As Date
    ''' <summary>
    ''' A bare root path has no parent directory, so GetDirectoryName returns Nothing and Folder
    ''' becomes an empty string.
    ''' </summary>
    Public ReadOnly Property Folder As String
        Get
            Return If(Path.GetDirectoryName(FilePath), String.Empty)
        End Get
    End Property
    Public ReadOnly Property SizeDisplay As String
        Get
            Return FormatBytes(SizeBytes)
        End Get
    End Property

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or the units run out, so 1536 bytes gives
    ''' "1.50 KB", 500 gives "500 B", and very large sizes stay in TB.
    ''' </summary>
    Private Shared Function FormatBytes(ByVal bytes As Long) As String
        Dim value = CDbl(bytes)
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim index = 0
        While value >= 1024.0 AndAlso index < units.Length - 1
            value = value / 1024.0
            index += 1
        End While
        Return If(index = 0, String.Format("{0:N0} {1}", bytes, units(index)), String.Format("{0:N2} {1}", value, units(index)))
    End Function
End Class

Public NotInheritable Class DocumentScanner
    Public Const DefaultBatchSize As Integer = 5000
    ''' <summary>
    ''' Compared against Path.GetExtension output, which keeps the leading dot; case is ignored, so
    ''' .PDF and .pdf both match.
    ''' </summary>
    Private Shared ReadOnly SupportedExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
".pdf", ".doc", ".docx", ".docm", ".dot", ".dotx", ".dotm", ".xls", ".xlsx", ".xlsm", ".xlsb", ".xlt", ".xltx", ".xltm",
".ppt", ".pptx", ".pptm", ".pps", ".ppsx", ".ppsm", ".pot", ".potx", ".potm", ".rtf", ".txt", ".csv", ".odt", ".ods",
".odp", ".ott", ".ots", ".otp", ".wps", ".wpd"}

    ''' <summary>
    ''' Duplicates are found only among files in the same batch, and group ids restart at 1 on every
    ''' call.
    ''' </summary>
    Public Function ScanBatch(ByVal roots As IReadOnlyList(Of String), ByVal includeSubfolders As Boolean, ByVal startIndex As Long, ByVal batchSize As Integer, ByVal progress As IProgress(Of ScanProgressInfo), ByVal cancellationToken As Threading.CancellationToken, Optional ByVal pauseController As PauseController = Nothing) As BatchScanResult
        Dim candidates = EnumerateBatch(roots, includeSubfolders, startIndex, batchSize, progress, cancellationToken)
        ' A short batch means the walk ran out of files; for example, 3,200 found with a batch
        ' size of 5,000 sets ReachedEnd. If exactly batchSize files remain, ReachedEnd stays False
        ' and the next call returns an empty batch.
        Dim result As New BatchScanResult With {
            .StartIndex = startIndex,
            .EndIndexExclusive = startIndex + candidates.Count,
            .FilesLoaded = candidates.Count,
            .ReachedEnd = candidates.Count < batchSize
        }

        If candidates.Count = 0 Then
            Report(progress, "No more supported documents were found.", 100)
            Return result
        End If

        Report(progress, $"Inspecting files {startIndex + 1:N0}-{result.EndIndexExclusive:N0}...", 5)
        ' A file with a unique length cannot have a twin, so with lengths 10, 10 and 20 only the
        ' two 10-byte files are hashed. Files whose length cannot be read are marked -1 with an
        ' empty path and then dropped.
        Dim sizeGroups = candidates.Select(Function(filePath)
                                               Try
                                                   Dim fileInfo As New FileInfo(filePath)
                                                   Return New KeyValuePair(Of String, Long)(filePath, fileInfo.Length)
                                               Catch
                                                   Return New KeyValuePair(Of String, Long)(String.Empty, -1)
                                               End Try
                                           End Function).Where(Function(item) item.Value >= 0 AndAlso item.Key.Length > 0).GroupBy(Function(item) item.Value, Function(item) item.Key).Where(Function(g) g.Count() > 1).SelectMany(Function(g) g).ToList()

        Dim records As New List(Of DocumentRecord)()
        Dim processed = 0
        For Each filePath In sizeGroups
            cancellationToken.ThrowIfCancellationRequested()
            If pauseController IsNot Nothing Then pauseController.Wait(cancellationToken)
            ' A file that cannot be opened or hashed is left out of the records, but cancellation
            ' is rethrown so it still stops the scan.
            Try
                Dim fileInfo As New FileInfo(filePath)
                records.Add(New DocumentRecord With {
                    .FilePath = filePath,
                    .FileName = fileInfo.Name,
                    .Extension = fileInfo.Extension,
                    .SizeBytes = fileInfo.Length,
                    .Sha256 = ComputeSha256(filePath, cancellationToken),
                    .LastModified = fileInfo.LastWriteTime
                })
            Catch ex As OperationCanceledException
                Throw
            Catch
            End Try

            processed += 1
            ' Hashing progress maps onto 5–99 percent, leaving 100 for the final report; 100 of
            ' 200 candidates gives 5 + 47 = 52.
            Dim percent = 5 + CInt(Math.Min(94, processed / Math.Max(1, sizeGroups.Count) * 94))
            Report(progress, $"Comparing duplicate candidates {processed:N0}/{sizeGroups.Count:N0}...", percent)
        Next

        ' Groups need matching length and hash, are ordered largest file first, and drop
        ' singletons, because equal sizes do not imply equal content.
        Dim duplicateGroups = records.GroupBy(Function([record]) $"{[record].SizeBytes}:{[record].Sha256}", StringComparer.OrdinalIgnoreCase).Where(Function(g) g.Count() > 1).OrderByDescending(Function(g) g.First().SizeBytes)
        Dim outputGroups As New List(Of List(Of DocumentRecord))()
        Dim groupId = 1
        For Each group In duplicateGroups
            Dim ordered = group.OrderBy(Function([record]) [record].FilePath, StringComparer.OrdinalIgnoreCase).ToList()
            For Each item In ordered
                item.GroupId = groupId
            Next
            outputGroups.Add(ordered)
            groupId += 1
        Next

        result.Groups = outputGroups
        Report(progress, $"Batch finished: {outputGroups.Count:N0} duplicate group(s) found.", 100)
        Return result
    End Function

    ''' <summary>
    ''' Each call walks every root again from the start and counts supported files in matchIndex,
    ''' skipping the first startIndex of them. Paging therefore depends on the walk order staying
    ''' the same between calls. An explicit stack replaces recursion.
    ''' </summary>
    Private Shared Function EnumerateBatch(ByVal roots As IReadOnlyList(Of String), ByVal includeSubfolders As Boolean, ByVal startIndex As Long, ByVal maxCount As Integer, ByVal progress As IProgress(Of ScanProgressInfo), ByVal cancellationToken As Threading.CancellationToken) As List(Of String)
        Dim batch As New List(Of String)(maxCount)
        Dim matchIndex As Long = 0
        For Each root In roots
            If String.IsNullOrWhiteSpace(root) OrElse Not Directory.Exists(root) Then Continue For
            Dim folders As New Stack(Of String)()
            folders.Push(root)
            While folders.Count > 0
                cancellationToken.ThrowIfCancellationRequested()
                Dim folder = folders.Pop()
                Try
                    ' Sorting keeps the count-based paging stable; a folder that cannot be read is
                    ' skipped silently.
                    For Each filePath In Directory.EnumerateFiles(folder, "*", SearchOption.TopDirectoryOnly).OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
                        cancellationToken.ThrowIfCancellationRequested()
                        If Not SupportedExtensions.Contains(Path.GetExtension(filePath)) Then Continue For
                        If matchIndex >= startIndex Then
                            batch.Add(filePath)
                            ' Reports every 1,000 accepted files, scaled into 0–50 percent; 2,000
                            ' of 5,000 gives 20.
                            If batch.Count Mod 1000 = 0 Then
                                Dim value = CInt(Math.Min(50, batch.Count / maxCount * 50))
                                Report(progress, $"Loading current 5,000-file batch: {batch.Count:N0}/{maxCount:N0}...", value)
                            End If
                            If batch.Count >= maxCount Then Return batch
                        End If
                        matchIndex += 1
                    Next
                Catch ex As OperationCanceledException
                    Throw
                Catch
                End Try

                If includeSubfolders Then
                    Try
                        ' Pushing in descending order makes subfolders pop in ascending order,
                        ' giving an alphabetical depth-first walk.
                        For Each subFolder In Directory.EnumerateDirectories(folder, "*", SearchOption.TopDirectoryOnly).OrderByDescending(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
                            folders.Push(subFolder)
                        Next
                    Catch ex As OperationCanceledException
                        Throw
                    Catch
                    End Try
                End If
            End While
        Next
        Return batch
    End Function

    ''' <summary>
    ''' Reads 1 MiB chunks, checking cancellation before each read, and returns 64 uppercase hex
    ''' digits. Sharing ReadWrite and Delete lets files held open elsewhere still be read.
    ''' </summary>
    Private Shared Function ComputeSha256(ByVal filePath As String, ByVal cancellationToken As Threading.CancellationToken) As String
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 1024 * 1024, FileOptions.SequentialScan)
            Using sha As SHA256 = SHA256.Create()
                Dim buffer(1024 * 1024 - 1) As Byte
                Dim read As Integer
                Do
                    cancellationToken.ThrowIfCancellationRequested()
                    read = stream.Read(buffer, 0, buffer.Length)
                    If read > 0 Then sha.TransformBlock(buffer, 0, read, Nothing, 0)
                Loop While read > 0
                sha.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                Return If(sha.Hash Is Nothing, String.Empty, BitConverter.ToString(sha.Hash).Replace("-", String.Empty))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Clamps to 0–100; a Nothing progress sink turns reporting off.
    ''' </summary>
    Private Shared Sub Report(ByVal progress As IProgress(Of ScanProgressInfo), ByVal message As String, ByVal percent As Integer)
        If progress IsNot Nothing Then progress.Report(New ScanProgressInfo With {.Message = message, .Percent = Math.Max(0, Math.Min(100, percent))})
    End Sub
End Class

Public NotInheritable Class BatchScanResult
    ''' <summary>
    ''' Starts empty, so a batch without candidates still returns a usable list.
    ''' </summary>
    Public Property Groups As New List(Of List(Of DocumentRecord))
    Public Property StartIndex As Long
    Public Property EndIndexExclusive As Long
    Public Property FilesLoaded As Integer
    Public Property ReachedEnd As Boolean
End Class
