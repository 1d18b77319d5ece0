' Scans folder trees for image files in batches and groups either pixel-identical images or
' visually similar ones. ScanBatch walks each root depth-first, skipping excluded and
' already-examined paths, and fills image records from the cache or by decoding each file until
' batchSize valid images are collected. It then computes hashes in parallel, writes each result
' back to the cache, and groups the records. Exact mode groups by dimensions plus a SHA-256 of
' normalized pixels. Similar mode buckets by aspect ratio and joins images whose rotation-tolerant
' difference hash lies within a Hamming threshold, using UnionFind.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks

Friend NotInheritable Class ImageScanner
    ''' <summary>
    ''' Batch size offered to callers; ScanBatch itself takes the size as a parameter.
    ''' </summary>
    Public Const DefaultBatchSize As Integer = 5000

    ''' <summary>
    ''' All members are Shared, so instances are never needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' batchSize counts only images that decode or come from the cache, and files that fail to load
    ''' do not use it up. ExaminedFilePaths lists every file taken in this call, including invalid
    ''' ones, so passing it back through alreadyExaminedPaths lets a later call continue where this
    ''' one stopped. Roots that do not exist are skipped. progress is reported to directly and must
    ''' be supplied.
    ''' </summary>
    Public Shared Function ScanBatch(ByVal roots As IReadOnlyList(Of String),
                                     ByVal includeSubfolders As Boolean,
                                     ByVal similarMode As Boolean,
                                     ByVal similarityPercent As Integer,
                                     ByVal alreadyExaminedPaths As ISet(Of String),
                                     ByVal batchSize As Integer,
                                     ByVal progress As IProgress(Of ScanProgress),
                                     ByVal cancellationToken As CancellationToken,
                                     ByVal excludedFolders As IReadOnlyList(Of String),
                                     ByVal pauseController As PauseController,
                                     ByVal cache As ImageCacheService) As ScanResult
        Dim images As New List(Of ImageRecord)(batchSize)
        ' Collects paths before they are decoded, so non-image files are recorded too and are not
        ' retried by later batches.
        Dim newlyExaminedPaths As New List(Of String)()
        Dim invalidFiles As Integer = 0
        ' Stays True unless the batch fills and a loop below exits early.
        Dim reachedEnd As Boolean = True

        For Each root As String In roots
            cancellationToken.ThrowIfCancellationRequested()
            If pauseController IsNot Nothing Then pauseController.Wait(cancellationToken)
            If Directory.Exists(root) Then
                ' An explicit stack gives depth-first order. Subfolders are pushed in descending
                ' order, so they are popped in ascending order.
                Dim stack As New Stack(Of String)()
                stack.Push(root)

                While stack.Count > 0
                    cancellationToken.ThrowIfCancellationRequested()
                    If pauseController IsNot Nothing Then pauseController.Wait(cancellationToken)
                    Dim current As String = stack.Pop()
                    ' An excluded folder is dropped before its subfolders are pushed, which prunes
                    ' its whole subtree.
                    If IsExcluded(current, excludedFolders) Then
                        Continue While
                    End If

                    Try
                        ' The listing is materialized and sorted case-insensitively, so each call
                        ' walks files in the same order and the already-examined check can resume
                        ' reliably. If enumeration throws (for example, access denied), the catch
                        ' below skips this folder's files, but its subfolders are still pushed.
                        For Each file As String In Directory.EnumerateFiles(current, "*", SearchOption.TopDirectoryOnly).OrderBy(Function(filePath) filePath, StringComparer.OrdinalIgnoreCase).ToList()
                            cancellationToken.ThrowIfCancellationRequested()
                            If pauseController IsNot Nothing Then pauseController.Wait(cancellationToken)
                            If IsExcluded(file, excludedFolders) Then
                                Continue For
                            End If
                            ' Files handled by an earlier batch are skipped without being added to
                            ' this batch's examined list.
                            If alreadyExaminedPaths IsNot Nothing AndAlso alreadyExaminedPaths.Contains(file) Then
                                Continue For
                            End If

                            ' Recorded before the load attempt, so a file that throws below still
                            ' counts as examined.
                            newlyExaminedPaths.Add(file)
                            Try
                                Dim info As New FileInfo(file)
                                Dim cached As CachedImageInfo = Nothing
                                ' A cache hit needs matching file size and last-write ticks. Any
                                ' hashes it carries are reused, and the hashing step then skips
                                ' recomputing them.
                                If cache IsNot Nothing AndAlso cache.TryGet(file, info.Length, info.LastWriteTimeUtc.Ticks, cached) Then
                                    images.Add(New ImageRecord With {
                                        .FilePath = file,
                                        .Width = cached.Width,
                                        .Height = cached.Height,
                                        .FileSize = info.Length,
                                        .LastWriteUtcTicks = info.LastWriteTimeUtc.Ticks,
                                        .ExactHash = cached.ExactHash,
                                        .PerceptualHash = cached.PerceptualHash
                                    })
                                Else
                                    ' The image is decoded only to read its size. A decode failure
                                    ' means an unreadable or non-image file and is counted below.
                                    Using loadedImage As Image = Image.FromFile(file)
                                        images.Add(New ImageRecord With {
                                            .FilePath = file,
                                            .Width = loadedImage.Width,
                                            .Height = loadedImage.Height,
                                            .FileSize = info.Length,
                                            .LastWriteUtcTicks = info.LastWriteTimeUtc.Ticks
                                        })
                                    End Using
                                End If
                            Catch
                                invalidFiles += 1
                            End Try

                            ' Reports every 100 valid images. The Count > 0 test keeps an empty
                            ' list from reporting at zero.
                            If images.Count Mod 100 = 0 AndAlso images.Count > 0 Then
                                progress.Report(New ScanProgress With {
                                    .Message = $"Loading current image batch: {images.Count:N0}/{batchSize:N0} valid images...",
                                    .Current = images.Count,
                                    .Total = batchSize
                                })
                            End If

                            ' Leaves the rest of this folder unexamined. Those files are not in
                            ' the examined list, so a later batch picks them up.
                            If images.Count >= batchSize Then
                                reachedEnd = False
                                Exit For
                            End If
                        Next
                    Catch ex As OperationCanceledException
                        Throw
                    Catch
                    End Try

                    ' Stops before pushing subfolders, which carries the batch-full exit out of
                    ' the directory walk.
                    If images.Count >= batchSize Then
                        Exit While
                    End If

                    If includeSubfolders Then
                        Try
                            For Each subFolder As String In Directory.EnumerateDirectories(current, "*", SearchOption.TopDirectoryOnly).OrderByDescending(Function(folderPath) folderPath, StringComparer.OrdinalIgnoreCase).ToList()
                                stack.Push(subFolder)
                            Next
                        Catch ex As OperationCanceledException
                            Throw
                        Catch
                        End Try
                    End If
                End While

                ' Also stops at the remaining roots once the batch is full.
                If images.Count >= batchSize Then
                    Exit For
                End If
            End If
        Next

        ' With nothing to hash, the method returns early but still hands back the examined paths,
        ' so invalid files are not revisited.
        If images.Count = 0 Then
            Return New ScanResult With {
                .DuplicateGroups = New List(Of List(Of ImageRecord))(),
                .ImageFilesScanned = 0,
                .InvalidOrNonImageFiles = invalidFiles,
                .ExaminedFilePaths = newlyExaminedPaths,
                .ReachedEnd = True
            }
        End If

        progress.Report(New ScanProgress With {
            .Message = "Grouping images by dimensions...",
            .Current = 0,
            .Total = Math.Max(1, images.Count)
        })

        Dim dimensionMatchImages As List(Of ImageRecord)
        ' Similar mode keeps every image because matches may differ in size. In exact mode,
        ' dimensions are part of the grouping key, so an image with a unique size cannot match.
        ' For example, with 800x600, 800x600 and 1024x768, only the two 800x600 images are hashed.
        If similarMode Then
            dimensionMatchImages = images.ToList()
        Else
            dimensionMatchImages =
                images.GroupBy(
                    Function(item) $"{item.Width}x{item.Height}",
                    StringComparer.Ordinal
                ).
                Where(Function(group) group.Count() > 1).
                SelectMany(Function(group) group).
                ToList()
        End If

        progress.Report(New ScanProgress With {
            .Message = "Comparing decoded image content...",
            .Current = 0,
            .Total = Math.Max(1, dimensionMatchImages.Count)
        })

        Dim hashesComputed As Integer = 0
        ' Used as a concurrent set keyed by record reference. Only the keys matter.
        Dim failedImages As New Collections.Concurrent.ConcurrentDictionary(Of ImageRecord, Boolean)()
        Dim options As New ParallelOptions With {
            .CancellationToken = cancellationToken,
            .MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 1)
        }

        ' Each record is handled by one worker only, so its fields are written without locks.
        ' cache.Put, however, runs on several threads at once.
        Parallel.ForEach(
            dimensionMatchImages,
            options,
            Sub(item)
                cancellationToken.ThrowIfCancellationRequested()
                If pauseController IsNot Nothing Then pauseController.Wait(cancellationToken)

                Try
                    If similarMode Then
                        ' Zero and empty both mean "not computed yet", so hashes taken from the
                        ' cache are kept.
                        If item.PerceptualHash = 0UL Then item.PerceptualHash = ComputeDHash(item.FilePath)
                    Else
                        If String.IsNullOrEmpty(item.ExactHash) Then item.ExactHash = ComputeExactPixelHash(item.FilePath)
                    End If

                    ' Stores the record back after hashing, including records that came from the
                    ' cache, so both hash fields persist with the current size and timestamp.
                    If cache IsNot Nothing Then
                        cache.Put(New CachedImageInfo With {
                            .FilePath = item.FilePath,
                            .FileSize = item.FileSize,
                            .LastWriteUtcTicks = item.LastWriteUtcTicks,
                            .Width = item.Width,
                            .Height = item.Height,
                            .ExactHash = item.ExactHash,
                            .PerceptualHash = item.PerceptualHash
                        })
                    End If
                Catch ex As OperationCanceledException
                    Throw
                Catch
                    ' After a failure both hashes are cleared. Exact mode then leaves the image
                    ' out of grouping through the empty-hash filter, and similar mode through
                    ' the failed set.
                    item.ExactHash = String.Empty
                    item.PerceptualHash = 0UL
                    failedImages.TryAdd(item, True)
                End Try

                ' The counter is shared across workers, hence Interlocked. Progress is reported
                ' every 10 items and once at the final item.
                Dim completed As Integer = Interlocked.Increment(hashesComputed)
                If completed Mod 10 = 0 OrElse completed = dimensionMatchImages.Count Then
                    progress.Report(New ScanProgress With {
                        .Message = "Comparing decoded image content using multiple CPU cores...",
                        .Current = completed,
                        .Total = Math.Max(1, dimensionMatchImages.Count)
                    })
                End If
            End Sub)

        Dim groups As List(Of List(Of ImageRecord))
        If similarMode Then
            ' Failed images are excluded here because a cleared perceptual hash of zero would
            ' otherwise look close to other low-bit hashes.
            groups = BuildSimilarGroups(dimensionMatchImages.Where(Function(item) Not failedImages.ContainsKey(item)).ToList(), similarityPercent)
        Else
            ' The key repeats the dimensions alongside the hash, and members are sorted by path so
            ' the first entry is predictable.
            groups =
                dimensionMatchImages.
                Where(Function(item) Not String.IsNullOrEmpty(item.ExactHash)).
                GroupBy(
                    Function(item) $"{item.Width}x{item.Height}:{item.ExactHash}",
                    StringComparer.Ordinal
                ).
                Where(Function(group) group.Count() > 1).
                Select(Function(group) group.OrderBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).ToList()).
                ToList()
        End If

        ' Largest groups come first, and ties are broken by the first member's path, giving a
        ' stable order for display.
        groups =
            groups.
            OrderByDescending(Function(group) group.Count).
            ThenBy(Function(group) group(0).FilePath, StringComparer.OrdinalIgnoreCase).
            ToList()

        ' GroupNumber is 1-based and matches the group's position in the sorted list.
        For groupIndex As Integer = 0 To groups.Count - 1
            For Each item As ImageRecord In groups(groupIndex)
                item.GroupNumber = groupIndex + 1
            Next
        Next

        ' ImageFilesScanned counts every valid image in the batch, not only those that were
        ' hashed.
        Return New ScanResult With {
            .DuplicateGroups = groups,
            .ImageFilesScanned = images.Count,
            .InvalidOrNonImageFiles = invalidFiles,
            .ExaminedFilePaths = newlyExaminedPaths,
            .ReachedEnd = reachedEnd
        }
    End Function

    ''' <summary>
    ''' Returns the uppercase hex SHA-256 of the width, the height and then every pixel row. Equal
    ''' results therefore mean equal size and identical ARGB values.
    ''' </summary>
    Private Shared Function ComputeExactPixelHash(ByVal filePath As String) As String
        Using source As Image = Image.FromFile(filePath)
            ' Every image is redrawn into 32bpp ARGB so that the same pixels stored in different
            ' formats hash alike. SourceCopy copies alpha as-is instead of blending it. The target
            ' rectangle keeps the pixel size whatever resolution (DPI) the file stores.
            Using normalized As New Bitmap(source.Width, source.Height, PixelFormat.Format32bppArgb)
                ' DrawImage is given the target rectangle so that the pixel size is kept
                ' regardless of stored resolution.
                Using canvas As Graphics = Graphics.FromImage(normalized)
                    canvas.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    canvas.DrawImage(source, New Rectangle(0, 0, source.Width, source.Height))
                End Using

                Dim bounds As New Rectangle(0, 0, normalized.Width, normalized.Height)
                Dim lockedData As BitmapData = normalized.LockBits(bounds, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

                Try
                    Using sha As SHA256 = SHA256.Create()
                        ' The dimensions are hashed first, so identical pixel bytes arranged in a
                        ' different shape, such as 2x8 and 4x4, produce different hashes.
                        Dim width As Byte() = BitConverter.GetBytes(normalized.Width)
                        Dim height As Byte() = BitConverter.GetBytes(normalized.Height)
                        sha.TransformBlock(width, 0, width.Length, width, 0)
                        sha.TransformBlock(height, 0, height.Length, height, 0)

                        ' Only width*4 bytes per row are hashed. Any padding that Stride adds
                        ' beyond the visible pixels is left out, so it cannot affect the result.
                        Dim rowBytes As Integer = normalized.Width * 4
                        Dim rowBuffer(rowBytes - 1) As Byte
                        For y As Integer = 0 To normalized.Height - 1
                            ' Each row starts at Scan0 plus y times Stride in the locked buffer.
                            Marshal.Copy(IntPtr.Add(lockedData.Scan0, y * lockedData.Stride), rowBuffer, 0, rowBytes)
                            sha.TransformBlock(rowBuffer, 0, rowBuffer.Length, rowBuffer, 0)
                        Next

                        ' Finalizes the hash with an empty final block, since all data was already
                        ' fed through TransformBlock.
                        sha.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                        Return BytesToHex(sha.Hash)
                    End Using
                Finally
                    ' Unlocks in Finally so the bitmap is released even if hashing throws.
                    normalized.UnlockBits(lockedData)
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Hashes the image in four rotations and returns the smallest value. An image and its 90, 180
    ''' or 270 degree rotated copy produce nearly the same four values, so they tend to share the
    ''' minimum. Mirrored copies are not covered.
    ''' </summary>
    Private Shared Function ComputeDHash(ByVal filePath As String) As ULong
        Using source As Image = Image.FromFile(filePath)
            ' Copies the decoded image into a Bitmap that can be cloned and rotated without
            ' touching the source.
            Using baseBitmap As New Bitmap(source)
                Dim orientations As New List(Of ULong)()
                orientations.Add(ComputeDHashFromBitmap(baseBitmap))

                ' Each rotation works on a fresh copy, because RotateFlip changes the bitmap in
                ' place.
                Using rotated90 As New Bitmap(baseBitmap)
                    rotated90.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    orientations.Add(ComputeDHashFromBitmap(rotated90))
                End Using

                Using rotated180 As New Bitmap(baseBitmap)
                    rotated180.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    orientations.Add(ComputeDHashFromBitmap(rotated180))
                End Using

                Using rotated270 As New Bitmap(baseBitmap)
                    rotated270.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    orientations.Add(ComputeDHashFromBitmap(rotated270))
                End Using

                Return orientations.Min()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shrinks the image to 9x8 and compares each pixel with its right neighbour, giving 8
    ''' comparisons per row over 8 rows, which fills 64 bits. Bit y*8+x is set when the left pixel
    ''' is brighter.
    ''' </summary>
    Private Shared Function ComputeDHashFromBitmap(ByVal source As Bitmap) As ULong
        Using reduced As New Bitmap(9, 8, PixelFormat.Format24bppRgb)
            Using canvas As Graphics = Graphics.FromImage(reduced)
                canvas.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                canvas.DrawImage(source, New Rectangle(0, 0, 9, 8))
            End Using

            Dim hash As ULong = 0
            Dim bitIndex As Integer = 0
            For y As Integer = 0 To 7
                For x As Integer = 0 To 7
                    Dim left As Color = reduced.GetPixel(x, y)
                    Dim right As Color = reduced.GetPixel(x + 1, y)
                    ' Integer luma weights scaled by 1000. For example, grey 200 gives 200000 and
                    ' grey 100 gives 100000, so that bit is set. The maximum of 255000 fits easily
                    ' in an Integer.
                    Dim leftGray As Integer = left.R * 299 + left.G * 587 + left.B * 114
                    Dim rightGray As Integer = right.R * 299 + right.G * 587 + right.B * 114

                    If leftGray > rightGray Then
                        hash = hash Or (1UL << bitIndex)
                    End If

                    bitIndex += 1
                Next
            Next

            Return hash
        End Using
    End Function

    ''' <summary>
    ''' Turns similarityPercent into a bit threshold: 90 gives 10 percent of 64, which is 6.4
    ''' rounded to 6 bits, and 95 gives 3.2 rounded to 3. The result is clamped to 0..64 for
    ''' percentages outside 0..100. Pairs are compared only within an aspect-ratio bucket, and each
    ''' bucket costs n squared comparisons.
    ''' </summary>
    Private Shared Function BuildSimilarGroups(ByVal items As List(Of ImageRecord), ByVal similarityPercent As Integer) As List(Of List(Of ImageRecord))
        Dim result As New List(Of List(Of ImageRecord))()
        Dim maxHammingDistance As Integer = CInt(Math.Round(((100 - similarityPercent) * 64.0R) / 100.0R, MidpointRounding.AwayFromZero))
        maxHammingDistance = Math.Max(0, Math.Min(64, maxHammingDistance))

        For Each bucket As IGrouping(Of String, ImageRecord) In items.GroupBy(Function(item) AspectBucket(item.Width, item.Height), StringComparer.Ordinal)
            Dim local As List(Of ImageRecord) = bucket.ToList()
            If local.Count < 2 Then
                Continue For
            End If

            ' Union-find makes matches transitive. If A is near B and B is near C, all three form
            ' one cluster even when A and C are far apart.
            Dim union As New UnionFind(local.Count)
            For i As Integer = 0 To local.Count - 2
                For j As Integer = i + 1 To local.Count - 1
                    If HammingDistance(local(i).PerceptualHash, local(j).PerceptualHash) <= maxHammingDistance Then
                        union.Union(i, j)
                    End If
                Next
            Next

            ' Indices are grouped by their union-find root, and single images are dropped.
            Dim clusters As IEnumerable(Of List(Of ImageRecord)) =
                Enumerable.Range(0, local.Count).
                GroupBy(Function(index) union.Find(index)).
                Select(Function(group) group.Select(Function(index) local(index)).ToList()).
                Where(Function(group) group.Count > 1)

            result.AddRange(clusters)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Uses the short side over the long side, so landscape and portrait versions share a bucket.
    ''' For example, 1920x1080 and 1080x1920 both give 0.5625, which rounds to "0.56". Non-positive
    ''' sizes all fall into bucket "0".
    ''' </summary>
    Private Shared Function AspectBucket(ByVal width As Integer, ByVal height As Integer) As String
        If width <= 0 OrElse height <= 0 Then Return "0"
        Dim ratio As Double = width / height
        If ratio > 1.0R Then ratio = 1.0R / ratio
        Return Math.Round(ratio, 2, MidpointRounding.AwayFromZero).ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Compares full paths case-insensitively with trailing separators removed. A candidate matches
    ''' if it equals an excluded folder or lies under it, so excluding C:\Photos does not exclude
    ''' C:\Photos2.
    ''' </summary>
    Private Shared Function IsExcluded(ByVal candidatePath As String, ByVal excludedFolders As IReadOnlyList(Of String)) As Boolean
        If excludedFolders Is Nothing OrElse excludedFolders.Count = 0 OrElse String.IsNullOrWhiteSpace(candidatePath) Then
            Return False
        End If

        Dim fullCandidate As String
        Try
            ' If GetFullPath rejects the path, the raw string is compared instead.
            fullCandidate = Path.GetFullPath(candidatePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Catch
            fullCandidate = candidatePath
        End Try

        For Each excludedFolder As String In excludedFolders
            If String.IsNullOrWhiteSpace(excludedFolder) Then
                Continue For
            End If

            Dim fullExcluded As String
            Try
                fullExcluded = Path.GetFullPath(excludedFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Catch
                fullExcluded = excludedFolder
            End Try

            If String.Equals(fullCandidate, fullExcluded, StringComparison.OrdinalIgnoreCase) OrElse
               fullCandidate.StartsWith(fullExcluded & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Counts differing bits by clearing the lowest set bit of the XOR on each pass. For example,
    ''' 1011 XOR 0001 is 1010, which gives 2.
    ''' </summary>
    Private Shared Function HammingDistance(ByVal a As ULong, ByVal b As ULong) As Integer
        Dim data As ULong = a Xor b
        Dim count As Integer = 0
        While data <> 0UL
            data = data And (data - 1UL)
            count += 1
        End While

        Return count
    End Function

    ''' <summary>
    ''' BitConverter produces pairs like "AB-CD". Removing the dashes leaves uppercase hex, and a
    ''' null input yields an empty string.
    ''' </summary>
    Private Shared Function BytesToHex(ByVal bytes As Byte()) As String
        If bytes Is Nothing Then Return String.Empty
        Return BitConverter.ToString(bytes).Replace("-", String.Empty)
    End Function
End Class
