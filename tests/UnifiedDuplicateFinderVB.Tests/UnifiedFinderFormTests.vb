Imports System.Drawing.Imaging

Public Class UnifiedFinderFormTests
    Inherits TestBase

    ''' <summary>
    ''' Writes three duplicate pairs, one per kind: two text files with the same content, two 30x20
    ''' images that differ only in format (PNG and BMP), and two .mp4 files with the same bytes. The
    ''' suffix goes into both the names and the content, so calls with different suffixes add
    ''' separate document and video groups.
    ''' </summary>
    Private Sub WriteOneGroupOfEachKind(Optional suffix As String = "")
        WriteFile($"report{suffix}-a.txt", "quarterly report" & suffix)
        WriteFile($"report{suffix}-b.txt", "quarterly report" & suffix)
        ' The fourth argument is 1 plus the suffix length, so an empty suffix gives 1, while "1"
        ' and "2" both give 2.
        WriteImage($"photo{suffix}-a.png", 30, 20, 1 + suffix.Length, ImageFormat.Png)
        WriteImage($"photo{suffix}-b.bmp", 30, 20, 1 + suffix.Length, ImageFormat.Bmp)
        WriteFile($"movie{suffix}-a.mp4", "movie bytes" & suffix)
        WriteFile($"movie{suffix}-b.mp4", "movie bytes" & suffix)
    End Sub

    ''' <summary>
    ''' The form is shown, not only constructed, because Button.PerformClick acts only when the
    ''' button can be selected, which needs it visible and enabled.
    ''' </summary>
    Private Function OpenForm() As UnifiedFinderForm
        Dim form As New UnifiedFinderForm(Root)
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Convert.ToBoolean reads a Nothing cell value as False, so a check box that was never set
    ''' counts as unchecked.
    ''' </summary>
    Private Shared Function Checked(row As DataGridViewRow, column As String) As Boolean
        Return Convert.ToBoolean(row.Cells(column).Value)
    End Function

    ''' <summary>
    ''' Convert.ToString turns a Nothing cell into an empty string, so grouping and prefix tests
    ''' never meet Nothing.
    ''' </summary>
    Private Shared Function GroupOf(row As DataGridViewRow) As String
        Return Convert.ToString(row.Cells("Group").Value)
    End Function

    Private Shared Function KindOf(row As DataGridViewRow) As String
        Return Convert.ToString(row.Cells("Kind").Value)
    End Function

    <Fact>
    Public Sub ScanFillsTheGridWithOneKeepPerGroupAndRecordsHistory()
        ' Six files in three pairs should give three groups, each with one row to keep and one to
        ' remove.
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()

        Scan(form)

        Dim rows = GridRows(form)
        ' Rows are expected in this exact order, documents first and videos last.
        Assert.Equal({"Document", "Document", "Image", "Image", "Video", "Video"}, rows.Select(AddressOf KindOf).ToArray())
        For Each group In rows.GroupBy(AddressOf GroupOf)
            Assert.Equal(1, group.Count(Function(r) Checked(r, "Keep")))
            Assert.Equal(1, group.Count(Function(r) Checked(r, "Remove")))
        Next
        ' Six files read, three groups, and three copies, one removable file per pair.
        Assert.Equal("6", GetField(Of Label)(form, "_lblScanned").Text)
        Assert.Equal("3", GetField(Of Label)(form, "_lblGroups").Text)
        Assert.Equal("3", GetField(Of Label)(form, "_lblCopies").Text)
        ' ImagesScanned is expected to be 6, so it counts every file read in this mode, not only
        ' the two images.
        Dim entry = Assert.Single(ScanHistoryService.LoadHistory())
        Assert.Equal("Documents + Images + Videos", entry.Mode)
        Assert.Equal(6, entry.ImagesScanned)
        Assert.Equal(3, entry.DuplicateGroups)
    End Sub

    <Fact>
    Public Sub CheckingRemoveOnEveryRowOfAGroupLeavesOneKept()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        ' Group names starting with "VID" belong to the video pair.
        Dim group = GridRows(form).Where(Function(r) GroupOf(r).StartsWith("VID")).ToList()

        For Each row In group
            row.Cells("Remove").Value = True
        Next

        ' Even with Remove set on both rows, exactly one row must end up unmarked for Remove and
        ' marked Keep, so the form must undo one of the two edits.
        Assert.Single(group, Function(r) Not Checked(r, "Remove") AndAlso Checked(r, "Keep"))
    End Sub

    <Fact>
    Public Sub ReviewButtonsSelectClearKeepAndIgnoreGroups()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim grid = GetField(Of DataGridView)(form, "_grid")

        GetField(Of Button)(form, "_btnClear").PerformClick()
        ' Clear unchecks both columns on every row, and the reclaimable space falls to "0 B".
        Assert.All(GridRows(form), Sub(r) Assert.False(Checked(r, "Remove") OrElse Checked(r, "Keep")))
        Assert.Equal("0 B", GetField(Of Label)(form, "_lblSpace").Text)

        GetField(Of Button)(form, "_btnAutoSelect").PerformClick()
        For Each group In GridRows(form).GroupBy(AddressOf GroupOf)
            ' After auto select, the first row of each group, in grid order, is kept and the
            ' second is marked Remove.
            Assert.Equal({True, False}, group.Select(Function(r) Checked(r, "Keep")).ToArray())
            Assert.Equal({False, True}, group.Select(Function(r) Checked(r, "Remove")).ToArray())
        Next

        ' Documents come first, so grid row index 1 is the second document row.
        Dim second = GridRows(form).First(Function(r) GroupOf(r).StartsWith("DOC") AndAlso r.Index = 1)
        grid.CurrentCell = second.Cells("File")
        ' Keep acts on the current cell's row and swaps the marks within its group, so the second
        ' document becomes the kept one.
        GetField(Of Button)(form, "_btnKeep").PerformClick()
        Dim documents = GridRows(form).Where(Function(r) GroupOf(r).StartsWith("DOC")).ToList()
        Assert.Equal({False, True}, documents.Select(Function(r) Checked(r, "Keep")).ToArray())
        Assert.Equal({True, False}, documents.Select(Function(r) Checked(r, "Remove")).ToArray())

        ' Ignore group drops every row of the current row's group, here the documents, so the
        ' group count falls from 3 to 2.
        GetField(Of Button)(form, "_btnIgnoreGroup").PerformClick()
        Assert.DoesNotContain(GridRows(form), Function(r) GroupOf(r).StartsWith("DOC"))
        Assert.Equal("2", GetField(Of Label)(form, "_lblGroups").Text)
    End Sub

    <Fact>
    Public Sub ConfirmSafeSelectionRefusesASelectionThatEmptiesAGroup()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim tags = GridRows(form).Select(Function(r) r.Tag).ToList()
        ' Tags 1 and 3 are the second rows of the document and image groups, so each group still
        ' has a file left and the selection is accepted.
        Dim selection = TypedList({tags(1), tags(3)})

        Assert.True(CBool(CallPrivate(form, "ConfirmSafeSelection", selection)))

        ' Adding tag 0 selects both documents, which would empty that group.
        selection.Add(tags(0))
        Dim refused As Boolean = True
        ' The call runs inside CloseModalForms, whose result is read as the dialogs shown during
        ' it. The refusal must come with a single box titled "Keep-one protection".
        Dim boxes = CloseModalForms(Sub() refused = Not CBool(CallPrivate(form, "ConfirmSafeSelection", selection)))
        Assert.True(refused)
        Assert.Equal("Keep-one protection", Assert.Single(boxes).Text)
    End Sub

    <Fact>
    Public Sub NextBatchContinuesWithFilesNotYetExamined()
        ' Two suffixed sets give twelve files.
        WriteOneGroupOfEachKind("1")
        WriteOneGroupOfEachKind("2")
        Dim form = OpenForm()
        Dim batchSize = GetField(Of ComboBox)(form, "_batchSize")
        ' Two is added as a batch size choice and selected before scanning.
        batchSize.Items.Add("2")
        batchSize.SelectedItem = "2"

        Scan(form)
        ' The first scan yields six rows. The second scan must add six more rows from files not
        ' yet shown, giving twelve distinct paths in six groups.
        Assert.Equal(6, GridRows(form).Count)
        Scan(form)

        Dim paths = GridRows(form).Select(Function(r) Path.Combine(Convert.ToString(r.Cells("Folder").Value), Convert.ToString(r.Cells("File").Value))).ToList()
        Assert.Equal(12, paths.Distinct().Count())
        Assert.Equal(6, GridRows(form).Select(AddressOf GroupOf).Distinct().Count())
        Assert.Equal("Batch 2 complete", GetField(Of Label)(form, "_batchStatus").Text)
    End Sub

    <Fact>
    Public Sub DroppedFoldersAreListedAndRemoveTakesTheSelectedOneOut()
        Dim other = Directory.CreateDirectory(Path.Combine(Root, "other")).FullName
        Dim form = OpenForm()
        ' The drop holds an existing folder, a file and a path that doesn't exist.
        Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, {other, WriteFile("note.txt", "x"), Path.Combine(Root, "missing")}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)

        ' The private handlers are called directly with one shared event object, so the effect set
        ' on drag enter can be checked afterwards.
        CallPrivate(form, "OnDragEnter", drop)
        CallPrivate(form, "OnDragDrop", drop)

        Assert.Equal(DragDropEffects.Copy, drop.Effect)
        Dim folders = GetField(Of ListBox)(form, "_folders")
        ' The form's root comes first, and only the dropped folder is added.
        Assert.Equal({Root, other}, folders.Items.Cast(Of String)().ToArray())
        folders.SelectedIndex = 0
        GetField(Of Button)(form, "_btnRemoveFolder").PerformClick()
        Assert.Equal({other}, folders.Items.Cast(Of String)().ToArray())
    End Sub

    ''' <summary>
    ''' Documents are scanned before images, and two large ones keep that part running, so Pause
    ''' and Cancel, clicked at once, reach the scan before its images are read.
    ''' </summary>
    <Fact>
    Public Sub PauseHoldsAnImageScanAndCancelEndsOneWithPauseReadyForTheNext()
        WriteOneGroupOfEachKind()
        For Each name In {"large-a.txt", "large-b.txt"}
            WriteLargeFile(name)
        Next
        Dim form = OpenForm()
        Dim types = GetField(Of CheckedListBox)(form, "_types")
        ' Every type except Videos is checked, so the scan reads documents and then images.
        For index = 0 To types.Items.Count - 1
            types.SetItemChecked(index, Convert.ToString(types.Items(index)) <> "Videos")
        Next
        Dim scanButton = GetField(Of Button)(form, "_btnScan")
        Dim pause = GetField(Of Button)(form, "_btnPause")

        scanButton.PerformClick()
        pause.PerformClick()
        GetField(Of Button)(form, "_btnCancel").PerformClick()
        ' The scan button turning enabled again marks the end of the scan.
        PumpUntil(Function() scanButton.Enabled)
        Assert.Equal("Scan cancelled.", GetField(Of Label)(form, "_status").Text)

        scanButton.PerformClick()
        ' After a cancel made while paused, the next scan starts with the button reading "Pause"
        ' again.
        Assert.Equal("Pause", pause.Text)
        pause.PerformClick()
        ' Events are pumped for one second while the scan is paused. The scan must still be
        ' running with no image rows.
        Dim held = DateTime.UtcNow.AddSeconds(1)
        PumpUntil(Function() DateTime.UtcNow > held)
        Dim images = Function() GridRows(form).Where(Function(r) KindOf(r) = "Image").Count()
        Assert.False(scanButton.Enabled)
        Assert.Equal(0, images())
        ' Resuming lets the scan finish, and the one image pair gives two image rows.
        pause.PerformClick()
        PumpUntil(Function() scanButton.Enabled)
        Assert.Equal(2, images())
    End Sub

    <Fact>
    Public Sub MoveRecycleAndDeleteTakeTheFilesMarkedRemoveAwayWithTheirRows()
        WriteOneGroupOfEachKind()
        Dim target = Directory.CreateDirectory(Path.Combine(Root, "moved")).FullName
        Dim form = OpenForm()
        Scan(form)
        ' All marks are cleared, so only the row marked below is acted on by each button.
        GetField(Of Button)(form, "_btnClear").PerformClick()
        ' Marks the last row of the given kind for removal and returns that file's full path.
        Dim markLastOf = Function(kind As String)
                             Dim row = GridRows(form).Last(Function(r) KindOf(r) = kind)
                             row.Cells("Remove").Value = True
                             Return Path.Combine(Convert.ToString(row.Cells("Folder").Value), Convert.ToString(row.Cells("File").Value))
                         End Function

        Dim moved = markLastOf("Document")
        ' Accept(target) answers the folder dialog, and the file must arrive in target under the
        ' same name.
        CloseModalForms(Sub() GetField(Of Button)(form, "_btnMove").PerformClick(), Accept(target))
        Assert.True(File.Exists(Path.Combine(target, Path.GetFileName(moved))))
        Assert.False(File.Exists(moved))

        Dim recycled = markLastOf("Image")
        CloseModalForms(Sub() GetField(Of Button)(form, "_btnRecycle").PerformClick(), Accept())
        Assert.False(File.Exists(recycled))

        Dim deleted = markLastOf("Video")
        ' Permanent delete asks twice, in this order.
        Dim boxes = CloseModalForms(Sub() GetField(Of Button)(form, "_btnDelete").PerformClick(), Accept())
        Assert.Equal({"Permanent deletion", "Final confirmation"}, boxes.Select(Function(b) b.Text).ToArray())
        Assert.False(File.Exists(deleted))

        ' One row per kind stays: each acted-on file's row leaves the grid with it.
        Assert.Equal({"Document", "Image", "Video"}, GridRows(form).Select(AddressOf KindOf).ToArray())
    End Sub

    <Fact>
    Public Sub ExportWritesAHeaderAndOneLinePerRowWithItsMarks()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim report = Path.Combine(Root, "report.csv")

        CloseModalForms(Sub() GetField(Of Button)(form, "_btnExport").PerformClick(), Accept(report))

        Dim lines = File.ReadAllLines(report)
        ' The export must start with this exact header line.
        Assert.Equal("Action,Keep,Type,Group,File,SizeBytes,Modified,Details,Path", lines(0))
        ' Each line's first two fields must be "Remove","" for a row marked Remove and "","Keep"
        ' for any other row, in grid order. Splitting on commas is enough here because only the
        ' first two fields are compared.
        Assert.Equal(GridRows(form).Select(Function(r) If(Checked(r, "Remove"), """Remove"",""""", """"",""Keep""")).ToArray(),
                     lines.Skip(1).Select(Function(line) String.Join(",", line.Split(","c).Take(2))).ToArray())
    End Sub

    <Fact>
    Public Sub CompareShowsOneTilePerImageOfTheGroup()
        WriteOneGroupOfEachKind()
        ' A third PNG with the same arguments as the first image joins the image group, making it
        ' three members.
        WriteImage("photo-c.png", 30, 20, 1, ImageFormat.Png)
        Dim form = OpenForm()
        Scan(form)
        ' Setting the current cell on an image row chooses which group Compare opens.
        GetField(Of DataGridView)(form, "_grid").CurrentCell = GridRows(form).First(Function(r) KindOf(r) = "Image").Cells("File")
        Dim tiles As Integer

        Dim shown = CloseModalForms(Sub() GetField(Of Button)(form, "_btnCompare").PerformClick(),
                                    Sub(dialog)
                                        ' Counts the controls in the dialog's single
                                        ' FlowLayoutPanel before closing it.
                                        tiles = dialog.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.Count
                                        dialog.Close()
                                    End Sub)

        Assert.IsType(Of ImageComparisonForm)(Assert.Single(shown))
        Assert.Equal(3, tiles)
    End Sub

    <Fact>
    Public Sub ScanHistoryListsTheScansAndAFreshScanEmptiesTheGrid()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim listed As Integer

        CloseModalForms(Sub() MenuItem(form, "Scan history").PerformClick(),
                        Sub(dialog)
                            ' Counts the rows in the history dialog's grid; one scan should give
                            ' one row.
                            listed = dialog.Controls.OfType(Of DataGridView)().Single().Rows.Count
                            dialog.Close()
                        End Sub)
        ' A fresh scan must empty the grid and reset the batch status to "No scan yet".
        MenuItem(form, "Start a fresh scan").PerformClick()

        Assert.Equal(1, listed)
        Assert.Empty(GridRows(form))
        Assert.Equal("No scan yet", GetField(Of Label)(form, "_batchStatus").Text)
    End Sub
End Class
