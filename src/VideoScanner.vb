' Finds duplicate videos one bounded batch at a time. ScanBatch gets up to batchSize unexamined
' video paths from EnumerateBatch, keeps only files whose length matches another in the batch,
' hashes those, and groups records sharing size and hash. Adding the returned ExaminedFilePaths to
' alreadyExaminedPaths before the next call moves on to new files. Files in different batches are
' never compared.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Security.Cryptography

Public NotInheritable Class VideoScanner
    ''' <summary>
    ''' Compared with Path.GetExtension output, which includes the dot; case-insensitive, so ".MP4"
    ''' qualifies.
    ''' </summary>
    Private Shared ReadOnly SupportedExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".mp4", ".m4v", ".mov", ".avi", ".mkv", ".wmv", ".flv", ".webm", ".mpeg",
        ".mpg", ".mpe", ".3gp", ".3g2", ".mts", ".m2ts", ".ts", ".vob", ".ogv",
        ".asf", ".rm", ".rmvb", ".divx", ".xvid"
    }

    Public Function ScanBatch(
        roots As IReadOnlyList(Of String),
        includeSubfolders As Boolean,
        alreadyExaminedPaths As ISet(Of String),
        batchSize As Integer,
        progress As IProgress(Of ScanProgressInfo),
        cancellationToken As Threading.CancellationToken,
        Optional pauseController As PauseController = Nothing) As VideoBatchScanResult

        Dim unexaminedFiles As List(Of String) = EnumerateBatch(roots, includeSubfolders, alreadyExaminedPaths, batchSize, progress, cancellationToken)
        ' ExaminedFilePaths includes paths later dropped. If exactly batchSize files remained,
        ' ReachedEnd is False here and the next call returns zero files with True.
        Dim result As New VideoBatchScanResult With {
            .FilesLoaded = unexaminedFiles.Count,
            .ExaminedFilePaths = unexaminedFiles,
            .ReachedEnd = unexaminedFiles.Count < batchSize
        }

        If unexaminedFiles.Count = 0 Then
            Report(progress, "No more unprocessed videos were found.", 100)
            Return result
        End If

        ' Only files sharing a byte length with another can be duplicates, so singletons are never
        ' hashed: sizes 10, 10, 20 keep just the two 10-byte paths.
        Dim sizeMatches As List(Of String) = unexaminedFiles _
            .Select(Function(filePath)
                        Try
                            Dim info As New IO.FileInfo(filePath)
                            Return New KeyValuePair(Of String, Long)(filePath, info.Length)
                        Catch
                            ' The -1 length marks an unreadable file, which the following Where
                            ' drops.
                            Return New KeyValuePair(Of String, Long)(String.Empty, -1)
                        End Try
                    End Function) _
            .Where(Function(item) item.Value >= 0 AndAlso item.Key.Length > 0) _
            .GroupBy(Function(item) item.Value, Function(item) item.Key) _
            .Where(Function(g) g.Count > 1) _
            .SelectMany(Function(g) g) _
            .ToList()

        Dim records As New List(Of VideoRecord)()
        Dim processed As Integer = 0

        For Each filePath As String In sizeMatches
            cancellationToken.ThrowIfCancellationRequested()
            ' Pausing takes effect only between files, never during a hash.
            If pauseController IsNot Nothing Then pauseController.Wait(cancellationToken)

            Try
                Dim info As New FileInfo(filePath)
                records.Add(New VideoRecord With {
                    .FilePath = filePath,
                    .FileName = info.Name,
                    .Extension = info.Extension,
                    .SizeBytes = info.Length,
                    .Sha256 = ComputeSha256(filePath, cancellationToken),
                    .LastModified = info.LastWriteTime
                })
            Catch ex As OperationCanceledException
                ' Only cancellation propagates; any other failure drops the file from records,
                ' though it still counts as processed.
                Throw
            Catch
            End Try

            processed += 1
            ' Maps candidates onto 5–99: 3 of 6 gives 5 + 47 = 52, the last gives 99.
            Dim percent As Integer = 5 + CInt(Math.Min(94, processed / Math.Max(1, sizeMatches.Count) * 94))
            Report(progress, $"Comparing video candidates {processed:N0}/{sizeMatches.Count:N0}...", percent)
        Next

        ' Equal size plus equal SHA-256 means duplicate; groups are ordered largest file first, so
        ' the biggest get the lowest GroupId.
        Dim groups As IEnumerable(Of IGrouping(Of String, VideoRecord)) = records _
            .GroupBy(Function(r) $"{r.SizeBytes}:{r.Sha256}", StringComparer.OrdinalIgnoreCase) _
            .Where(Function(g) g.Count > 1) _
            .OrderByDescending(Function(g) g.First().SizeBytes)

        Dim groupNumber As Integer = 1

        For Each group As IGrouping(Of String, VideoRecord) In groups
            ' Sorting by path keeps member order stable across runs.
            Dim items As List(Of VideoRecord) = group.OrderBy(Function(r) r.FilePath, StringComparer.OrdinalIgnoreCase).ToList()
            For Each item As VideoRecord In items
                item.GroupId = groupNumber
            Next
            result.Groups.Add(items)
            groupNumber += 1
        Next

        Report(progress, $"Video batch finished: {result.Groups.Count:N0} duplicate group(s) found.", 100)
        Return result
    End Function

    ''' <summary>
    ''' Walks each root depth-first with an explicit stack and returns once maxCount new paths are
    ''' found. Because each call restarts at the roots, only alreadyExaminedPaths advances the
    ''' batch, matched by that set's own comparer.
    ''' </summary>
    Private Shared Function EnumerateBatch(
        roots As IReadOnlyList(Of String),
        includeSubfolders As Boolean,
        alreadyExaminedPaths As ISet(Of String),
        maxCount As Integer,
        progress As IProgress(Of ScanProgressInfo),
        cancellationToken As Threading.CancellationToken) As List(Of String)

        Dim result As New List(Of String)(maxCount)

        For Each root As String In roots
            If String.IsNullOrWhiteSpace(root) OrElse Not Directory.Exists(root) Then
                Continue For
            End If

            Dim folders As New Stack(Of String)()
            folders.Push(root)

            While folders.Count > 0
                cancellationToken.ThrowIfCancellationRequested()
                Dim current As String = folders.Pop()

                Try
                    ' ToList lists the folder completely first, so an error while listing skips
                    ' all its files; sorting keeps batch boundaries identical between calls.
                    For Each filePath As String In Directory.EnumerateFiles(current, "*", SearchOption.TopDirectoryOnly).OrderBy(Function(p) p, StringComparer.OrdinalIgnoreCase).ToList()
                        cancellationToken.ThrowIfCancellationRequested()

                        If alreadyExaminedPaths IsNot Nothing AndAlso alreadyExaminedPaths.Contains(filePath) Then
                            Continue For
                        End If

                        If SupportedExtensions.Contains(Path.GetExtension(filePath)) Then
                            result.Add(filePath)

                            ' Reports every 250 files on a 0–50% scale: 500 of 1000 gives 25.
                            If result.Count Mod 250 = 0 Then
                                Dim percent As Integer = CInt(Math.Min(50, result.Count / maxCount * 50))
                                Report(progress, $"Loading current video batch: {result.Count:N0}/{maxCount:N0}...", percent)
                            End If

                            If result.Count >= maxCount Then
                                Return result
                            End If
                        End If
                    Next
                Catch ex As OperationCanceledException
                    Throw
                Catch
                End Try

                If includeSubfolders Then
                    Try
                        ' Pushed in descending order so they pop ascending, giving an alphabetical
                        ' preorder walk; a listing failure only prunes this branch.
                        For Each child As String In Directory.EnumerateDirectories(current, "*", SearchOption.TopDirectoryOnly).OrderByDescending(Function(p) p, StringComparer.OrdinalIgnoreCase).ToList()
                            folders.Push(child)
                        Next
                    Catch ex As OperationCanceledException
                        Throw
                    Catch
                    End Try
                End If
            End While
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads 4 MiB chunks, checking cancellation before each; sharing ReadWrite and Delete allows
    ''' reading files other processes hold open.
    ''' </summary>
    Private Shared Function ComputeSha256(filePath As String, cancellationToken As Threading.CancellationToken) As String
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 4 * 1024 * 1024, FileOptions.SequentialScan)
            Using sha As SHA256 = SHA256.Create()
                Dim buffer(4 * 1024 * 1024 - 1) As Byte
                Dim bytesRead As Integer

                Do
                    cancellationToken.ThrowIfCancellationRequested()
                    bytesRead = stream.Read(buffer, 0, buffer.Length)
                    If bytesRead > 0 Then
                        sha.TransformBlock(buffer, 0, bytesRead, Nothing, 0)
                    End If
                Loop While bytesRead > 0

                ' The empty final block completes the hash.
                sha.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                If sha.Hash Is Nothing Then
                    Return String.Empty
                End If
                ' Produces uppercase hex without separators.
                Return BitConverter.ToString(sha.Hash).Replace("-", String.Empty)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A Nothing sink is allowed; percent is clamped to 0–100.
    ''' </summary>
    Private Shared Sub Report(progress As IProgress(Of ScanProgressInfo), message As String, percent As Integer)
        If progress Is Nothing Then
            Return
        End If

        progress.Report(New ScanProgressInfo With {
            .Message = message,
            .Percent = Math.Max(0, Math.Min(100, percent))
        })
    End Sub
End Class
