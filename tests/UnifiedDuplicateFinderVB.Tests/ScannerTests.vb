Imports System.Drawing.Imaging
Imports System.Threading

Public Class ScannerTests
    Inherits TestBase

    <Fact>
    Public Sub DocumentScanFindsDuplicatesAndSkipsUniqueSizesAndOtherExtensions()
        ' The files test each filter. b sits in a subfolder. c has a different length. d has the
        ' same length but different bytes. e has an extension the scanner does not load.
        Dim first = WriteFile("a.txt", "same report")
        Dim second = WriteFile(Path.Combine("sub", "b.pdf"), "same report")
        WriteFile("c.docx", "other length")
        WriteFile("d.txt", "SAME REPORT")
        WriteFile("e.xyz", "same report")

        ' The arguments are the folders, include subfolders, a start index of 0 and a batch size
        ' of 100.
        Dim result = New DocumentScanner().ScanBatch({Root}, True, 0, 100, Nothing, CancellationToken.None)

        ' Four files are loaded because only e.xyz is skipped; only a and b have equal bytes, so
        ' they form the one group, numbered 1.
        Assert.Equal(4, result.FilesLoaded)
        Assert.True(result.ReachedEnd)
        Dim group = Assert.Single(result.Groups)
        Assert.Equal({first, second}, group.Select(Function(item) item.FilePath).ToArray())
        Assert.All(group, Sub(item) Assert.Equal(1, item.GroupId))
    End Sub

    <Fact>
    Public Sub DocumentBatchesContinueFromTheEndIndexUntilTheEnd()
        WriteFile("a1.txt", "AA")
        WriteFile("a2.txt", "AA")
        WriteFile("b1.txt", "BBB")
        WriteFile("b2.txt", "BBB")
        Dim scanner As New DocumentScanner()

        ' Batches are positioned by index. Each call starts at the previous EndIndexExclusive, so
        ' with two per batch the indices run 0-2, 2-4 and then 4, which loads nothing and reports
        ' the end.
        Dim firstBatch = scanner.ScanBatch({Root}, True, 0, 2, Nothing, CancellationToken.None)
        Dim secondBatch = scanner.ScanBatch({Root}, True, firstBatch.EndIndexExclusive, 2, Nothing, CancellationToken.None)
        Dim lastBatch = scanner.ScanBatch({Root}, True, secondBatch.EndIndexExclusive, 2, Nothing, CancellationToken.None)

        Assert.Equal(2, firstBatch.EndIndexExclusive)
        Assert.False(firstBatch.ReachedEnd)
        Assert.Equal("a1.txt", Assert.Single(firstBatch.Groups)(0).FileName)
        Assert.Equal("b1.txt", Assert.Single(secondBatch.Groups)(0).FileName)
        Assert.Equal(0, lastBatch.FilesLoaded)
        Assert.True(lastBatch.ReachedEnd)
    End Sub

    <Fact>
    Public Sub VideoScanFindsDuplicatesAndContinuesPastExaminedPaths()
        WriteFile("clip1.mp4", "video-one")
        WriteFile("clip2.mkv", "video-one")
        WriteFile("clip3.avi", "video-two")
        WriteFile("clip4.mov", "video-two")
        WriteFile("lonely.mp4", "a unique length")
        WriteFile("notes.txt", "video-one")
        Dim scanner As New VideoScanner()
        ' The video scanner continues by exclusion instead of by index: each batch skips paths
        ' already in this case-insensitive set, and the caller adds each batch's
        ' ExaminedFilePaths.
        Dim examined As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim firstBatch = scanner.ScanBatch({Root}, True, examined, 2, Nothing, CancellationToken.None)
        examined.UnionWith(firstBatch.ExaminedFilePaths)
        Dim secondBatch = scanner.ScanBatch({Root}, True, examined, 2, Nothing, CancellationToken.None)
        examined.UnionWith(secondBatch.ExaminedFilePaths)
        Dim lastBatch = scanner.ScanBatch({Root}, True, examined, 2, Nothing, CancellationToken.None)

        Assert.False(firstBatch.ReachedEnd)
        Assert.Equal({"clip1.mp4", "clip2.mkv"}, Assert.Single(firstBatch.Groups).Select(Function(v) v.FileName).ToArray())
        Assert.Equal({"clip3.avi", "clip4.mov"}, Assert.Single(secondBatch.Groups).Select(Function(v) v.FileName).ToArray())
        ' The last batch examines only lonely.mp4. notes.txt is never examined because .txt is not
        ' a video extension. A single file forms no group.
        Assert.Equal({Path.Combine(Root, "lonely.mp4")}, lastBatch.ExaminedFilePaths.ToArray())
        Assert.Empty(lastBatch.Groups)
        Assert.True(lastBatch.ReachedEnd)
    End Sub

    <Fact>
    Public Sub ImageScanMatchesPngAgainstBmpAndSkipsExcludedAndInvalidFiles()
        Dim png = WriteImage("photo.png", 40, 30, 1, ImageFormat.Png)
        Dim bmp = WriteImage("copy.bmp", 40, 30, 1, ImageFormat.Bmp)
        WriteImage("other.png", 40, 30, 2, ImageFormat.Png)
        WriteImage("odd-size.png", 41, 30, 1, ImageFormat.Png)
        WriteImage(Path.Combine("excluded", "photo.png"), 40, 30, 1, ImageFormat.Png)
        WriteFile("broken.png", "not an image")

        ' Exact mode with 95 percent and a batch of 100. The subfolder "excluded" is passed as an
        ' excluded folder, so its copy of photo.png is never read.
        Dim result = ImageScanner.ScanBatch({Root}, True, False, 95, Nothing, 100, New Progress(Of ScanProgress)(), CancellationToken.None, {Path.Combine(Root, "excluded")}, Nothing, Nothing)

        ' Four images are scanned: photo, copy, other and odd-size. The text file named broken.png
        ' counts as invalid. Only the pair with equal pixels and equal dimensions groups, and the
        ' BMP comes first.
        Assert.Equal(4, result.ImageFilesScanned)
        Assert.Equal(1, result.InvalidOrNonImageFiles)
        Assert.True(result.ReachedEnd)
        Dim group = Assert.Single(result.DuplicateGroups)
        Assert.Equal({bmp, png}, group.Select(Function(item) item.FilePath).ToArray())
        Assert.All(group, Sub(item) Assert.Equal(1, item.GroupNumber))
    End Sub

    <Fact>
    Public Sub SimilarImageScanGroupsAResizedCopyThatExactModeLeavesApart()
        WriteImage("large.png", 160, 120, 3, ImageFormat.Png)
        WriteImage("small.jpg", 80, 60, 3, ImageFormat.Jpeg)
        WriteImage("different.png", 160, 120, 4, ImageFormat.Png)

        ' The same three files are scanned once in similar mode at 90 percent and once in exact
        ' mode.
        Dim similar = ImageScanner.ScanBatch({Root}, True, True, 90, Nothing, 100, New Progress(Of ScanProgress)(), CancellationToken.None, Nothing, Nothing, Nothing)
        Dim exact = ImageScanner.ScanBatch({Root}, True, False, 90, Nothing, 100, New Progress(Of ScanProgress)(), CancellationToken.None, Nothing, Nothing, Nothing)

        ' Similar mode groups the half-size JPEG copy with the original but not the picture drawn
        ' from seed 4. Exact mode groups nothing.
        Assert.Equal({"large.png", "small.jpg"}, Assert.Single(similar.DuplicateGroups).Select(Function(item) item.FileName).OrderBy(Function(name) name).ToArray())
        Assert.Empty(exact.DuplicateGroups)
    End Sub

    ''' <summary>
    ''' Both files were images when they were cached, and were then overwritten with text of the
    ''' same size and time, so neither can be fingerprinted.
    ''' </summary>
    <Fact>
    Public Sub SimilarScanLeavesImagesThatFailToFingerprintUngrouped()
        Dim cache As New ImageCacheService()
        For Each name In {"gone-a.png", "gone-b.png"}
            Dim info As New FileInfo(WriteFile(name, "no longer an image"))
            ' Each cache entry matches the file's current size and write time, so the scan finds
            ' it in the cache even though the bytes are text.
            cache.Put(New CachedImageInfo With {.FilePath = info.FullName, .FileSize = info.Length, .LastWriteUtcTicks = info.LastWriteTimeUtc.Ticks, .Width = 40, .Height = 30})
        Next

        Dim result = ImageScanner.ScanBatch({Root}, True, True, 95, Nothing, 100, New Progress(Of ScanProgress)(), CancellationToken.None, Nothing, Nothing, cache)

        ' Both files count as scanned, yet neither yields a fingerprint, so neither joins a group.
        Assert.Equal(2, result.ImageFilesScanned)
        Assert.Empty(result.DuplicateGroups)
    End Sub

    <Fact>
    Public Sub ImageBatchesRespectTheSizeAndContinueWithUnexaminedFiles()
        For index = 1 To 5
            WriteImage($"img{index}.png", 20, 20, index, ImageFormat.Png)
        Next
        Dim examined As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim batches As New List(Of ScanResult)()

        Do
            ' Each pass skips the paths examined so far. Five distinct images with a batch size of
            ' two give batches of 2, 2 and 1. The count check stops the loop if ReachedEnd never
            ' comes.
            Dim result = ImageScanner.ScanBatch({Root}, True, False, 95, examined, 2, New Progress(Of ScanProgress)(), CancellationToken.None, Nothing, Nothing, Nothing)
            examined.UnionWith(result.ExaminedFilePaths)
            batches.Add(result)
        Loop Until batches.Last().ReachedEnd OrElse batches.Count > 5

        Assert.Equal({2, 2, 1}, batches.Select(Function(b) b.ImageFilesScanned).ToArray())
        Assert.Equal(5, examined.Count)
    End Sub
End Class
