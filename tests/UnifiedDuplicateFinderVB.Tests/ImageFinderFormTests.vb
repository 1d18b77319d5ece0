Imports System.Drawing.Imaging

''' <summary>
''' These tests build real image files under Root and drive the form through its private controls
''' and handlers, reading results from the grid's checkbox columns and its ImageRecord tags.
''' </summary>
Public Class ImageFinderFormTests
    Inherits TestBase

    ''' <summary>
    ''' The constructor takes the starting folder; the settings test checks that this folder appears
    ''' as the only entry in the folder list.
    ''' </summary>
    Private Function OpenForm() As ImageFinderForm
        Dim form As New ImageFinderForm(Root)
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Returns the names of files whose checkbox in the given column is ticked. The column is
    ''' "Keep" for the file a group retains and "Select" for files marked for removal.
    ''' </summary>
    Private Shared Function Marked(form As ImageFinderForm, column As String) As String()
        Return GridRows(form).Where(Function(r) Convert.ToBoolean(r.Cells(column).Value)).Select(Function(r) DirectCast(r.Tag, ImageRecord).FileName).ToArray()
    End Function

    ''' <summary>
    ''' Two groups of the same pixels: a.bmp with a.png, and b.bmp with b.png.
    ''' </summary>
    Private Sub WriteTwoExactGroups()
        ' Seed 1 and seed 2 draw different pictures. PNG and BMP both store the pixels without
        ' loss, so each PNG matches the BMP of the same seed exactly.
        WriteImage("a.png", 30, 20, 1, ImageFormat.Png)
        WriteImage("a.bmp", 30, 20, 1, ImageFormat.Bmp)
        WriteImage("b.png", 30, 20, 2, ImageFormat.Png)
        WriteImage("b.bmp", 30, 20, 2, ImageFormat.Bmp)
    End Sub

    <Fact>
    Public Sub LoadsSettingsListsTheInitialFolderAndSavesAChangedOption()
        ' These settings are saved before the form exists, so every assertion below shows what the
        ' form loads at start.
        SettingsService.SaveSettings(New AppSettings With {.IncludeSubfolders = False, .SimilarMode = True, .SimilarityPercent = 85, .BatchSize = 10000, .KeepRule = "Oldest file", .PreferredFormat = ".png"})

        Dim form = OpenForm()

        Assert.Equal({Root}, GetField(Of ListBox)(form, "_folders").Items.Cast(Of String)().ToArray())
        Assert.False(GetField(Of CheckBox)(form, "_chkSubfolders").Checked)
        Assert.True(GetField(Of RadioButton)(form, "_rbSimilar").Checked)
        Assert.Equal(85D, GetField(Of NumericUpDown)(form, "_numSimilarity").Value)
        Assert.Equal(10000, GetField(Of ComboBox)(form, "_batchSize").SelectedItem)
        Assert.Equal("Oldest file", GetField(Of ComboBox)(form, "_keepRule").SelectedItem)
        Assert.Equal(".png", GetField(Of ComboBox)(form, "_preferredFormat").SelectedItem)

        ' Ticking the checkbox saves the settings at once, without closing the form. The saved
        ' folder list comes back as Root.
        GetField(Of CheckBox)(form, "_chkSubfolders").Checked = True
        Dim saved = SettingsService.LoadSettings()
        Assert.True(saved.IncludeSubfolders)
        Assert.Equal({Root}, saved.ImageFolders)
    End Sub

    <Fact>
    Public Sub ExactScanShowsThumbnailsAndOneKeepPerGroup()
        WriteTwoExactGroups()
        Dim form = OpenForm()

        Scan(form)

        ' The two groups of two give four rows, each with an Image in its Thumbnail cell.
        Assert.Equal(4, GridRows(form).Count)
        Assert.All(GridRows(form), Sub(r) Assert.IsAssignableFrom(Of Image)(r.Cells("Thumbnail").Value))
        ' After the scan, the BMP of each group is marked Keep and nothing is marked for removal.
        Assert.Equal({"a.bmp", "b.bmp"}, Marked(form, "Keep"))
        Assert.Empty(Marked(form, "Select"))
        ' The groups label begins with the group count on a line of its own, here 2.
        Assert.StartsWith("2" & Environment.NewLine, GetField(Of Label)(form, "_lblGroups").Text)
    End Sub

    <Fact>
    Public Sub SimilarScanMarksKeepByEachAutoKeepRule()
        ' All four images use seed 3, so they show one picture at four sizes. With heights of
        ' width*3\4 they measure 160x120, 140x105, 120x90 and 80x60, with dates in 2022, 2021,
        ' 2024 and 2019.
        For Each picture In {("big.png", 160, ImageFormat.Png, 2022), ("wide.bmp", 140, ImageFormat.Bmp, 2021), ("mid.jpg", 120, ImageFormat.Jpeg, 2024), ("small.bmp", 80, ImageFormat.Bmp, 2019)}
            Dim written = WriteImage(picture.Item1, picture.Item2, picture.Item2 * 3 \ 4, 3, picture.Item3)
            File.SetLastWriteTimeUtc(written, New DateTime(picture.Item4, 6, 1))
        Next
        Dim form = OpenForm()
        GetField(Of RadioButton)(form, "_rbSimilar").Checked = True
        GetField(Of NumericUpDown)(form, "_numSimilarity").Value = 90

        Scan(form)

        Assert.Equal(4, GridRows(form).Count)
        ' Before any rule is picked, the 160x120 image is kept.
        Assert.Equal({"big.png"}, Marked(form, "Keep"))
        GetField(Of ComboBox)(form, "_preferredFormat").SelectedItem = ".jpg"
        ' Each pair gives a rule and the file it should keep. Largest file picks wide.bmp, because
        ' an uncompressed 140x105 BMP outweighs the PNG and the JPEG. Oldest picks small.bmp
        ' (2019). Newest picks mid.jpg (2024). Preferred format picks the only .jpg. Highest
        ' resolution picks 160x120. Changing the rule re-marks Keep without a new scan.
        For Each rule In {("Largest file", "wide.bmp"), ("Oldest file", "small.bmp"), ("Newest file", "mid.jpg"), ("Preferred format", "mid.jpg"), ("Highest resolution", "big.png")}
            GetField(Of ComboBox)(form, "_keepRule").SelectedItem = rule.Item1
            Assert.Equal({rule.Item2}, Marked(form, "Keep"))
        Next
    End Sub

    <Fact>
    Public Sub NextBatchContinuesWithImagesNotYetExamined()
        WriteTwoExactGroups()
        Dim form = OpenForm()
        Dim batchSize = GetField(Of ComboBox)(form, "_batchSize")
        batchSize.Items.Add(2)
        ' A batch of two covers exactly one group, so each scan shows the a pair and then the b
        ' pair.
        batchSize.SelectedItem = 2

        Scan(form)
        Assert.Equal({"a.bmp", "a.png"}, GridRows(form).Select(Function(r) DirectCast(r.Tag, ImageRecord).FileName).ToArray())
        Scan(form)
        Assert.Equal({"b.bmp", "b.png"}, GridRows(form).Select(Function(r) DirectCast(r.Tag, ImageRecord).FileName).ToArray())
    End Sub

    <Fact>
    Public Sub ReviewActionsMarkKeepAndRemoveAndIgnoreAGroup()
        WriteTwoExactGroups()
        Dim form = OpenForm()
        Scan(form)
        Dim grid = GetField(Of DataGridView)(form, "_grid")
        ' Toggles the cell value, then calls the private click handler directly with that cell's
        ' column and row, as a user's click would trigger it.
        Dim clickCell = Sub(row As Integer, column As String)
                            grid.Rows(row).Cells(column).Value = Not Convert.ToBoolean(grid.Rows(row).Cells(column).Value)
                            CallPrivate(form, "GridCellContentClick", grid, New DataGridViewCellEventArgs(grid.Columns(column).Index, row))
                        End Sub

        GetField(Of Button)(form, "_btnAutoSelect").PerformClick()
        Assert.Equal({"a.bmp", "b.bmp"}, Marked(form, "Keep"))
        ' Auto Select marks every file except each group's kept BMP for removal.
        Assert.Equal({"a.png", "b.png"}, Marked(form, "Select"))

        GetField(Of Button)(form, "_btnClearSelection").PerformClick()
        Assert.Empty(Marked(form, "Select"))

        grid.Rows(1).Selected = True
        ' Row 1 is a.png. Keep Selected makes it the kept file of group a, so a.bmp loses its Keep
        ' mark.
        GetField(Of Button)(form, "_btnKeepSelected").PerformClick()
        Assert.Equal({"a.png", "b.bmp"}, Marked(form, "Keep"))

        ' Ticking Select on a.png, the file currently kept, moves the Keep mark back to a.bmp. A
        ' file is never both kept and selected.
        clickCell(1, "Select")
        Assert.Equal({"a.bmp", "b.bmp"}, Marked(form, "Keep"))
        ' Ticking Keep on row 3, b.png, takes the mark from b.bmp, so each group still has exactly
        ' one kept file.
        clickCell(3, "Keep")
        Assert.Equal({"a.bmp", "b.png"}, Marked(form, "Keep"))

        grid.Rows(2).Selected = True
        ' Row 2 belongs to group b. Ignoring it removes both b rows from the grid and the group
        ' from _currentGroups.
        GetField(Of Button)(form, "_btnIgnoreGroup").PerformClick()
        Assert.Equal({"a.bmp", "a.png"}, GridRows(form).Select(Function(r) DirectCast(r.Tag, ImageRecord).FileName).ToArray())
        Assert.Single(GetField(Of List(Of List(Of ImageRecord)))(form, "_currentGroups"))
    End Sub

    <Fact>
    Public Sub ValidateKeepOnePerGroupRefusesASelectionThatEmptiesAGroup()
        WriteTwoExactGroups()
        Dim form = OpenForm()
        Scan(form)
        Dim records = GridRows(form).Select(Function(r) DirectCast(r.Tag, ImageRecord)).ToList()

        ' Rows 0 to 3 hold a.bmp, a.png, b.bmp and b.png. Taking rows 0 and 2 leaves one file in
        ' each group and passes. Taking rows 2 and 3 empties group b and fails.
        Assert.True(CBool(CallPrivate(form, "ValidateKeepOnePerGroup", New List(Of ImageRecord) From {records(0), records(2)})))
        Assert.False(CBool(CallPrivate(form, "ValidateKeepOnePerGroup", New List(Of ImageRecord) From {records(2), records(3)})))
    End Sub

    <Fact>
    Public Sub ClearImageCacheForgetsTheScannedImages()
        WriteTwoExactGroups()
        Dim form = OpenForm()
        Scan(form)
        Dim photo As New FileInfo(Path.Combine(Root, "a.png"))
        Dim cached As CachedImageInfo = Nothing
        ' A fresh service instance finds the entry, so the scan stored it outside the form. The
        ' lookup is keyed by path, size and write time.
        Assert.True(New ImageCacheService().TryGet(photo.FullName, photo.Length, photo.LastWriteTimeUtc.Ticks, cached))

        ' Clearing opens exactly one modal window, which is closed unanswered.
        Assert.Single(CloseModalForms(Sub() MenuItem(form, "Clear image cache").PerformClick()))

        Assert.False(New ImageCacheService().TryGet(photo.FullName, photo.Length, photo.LastWriteTimeUtc.Ticks, cached))
    End Sub

    <Fact>
    Public Sub DarkModeRecoloursTheFormAndItsComparisonAndIsSaved()
        WriteTwoExactGroups()
        Dim form = OpenForm()
        Scan(form)

        MenuItem(form, "Dark mode").PerformClick()
        GridRows(form)(0).Selected = True
        ' Compare needs a selected row. It opens the comparison as a modal window, which is
        ' captured so its colours can be checked.
        Dim comparison = Assert.Single(CloseModalForms(Sub() GetField(Of Button)(form, "_btnCompare").PerformClick()))

        ' The dark background is RGB 31,31,31; the form, the comparison window and the saved Theme
        ' all have to agree with it.
        Dim dark = Color.FromArgb(31, 31, 31).ToArgb()
        Assert.Equal(dark, form.BackColor.ToArgb())
        Assert.IsType(Of ImageComparisonForm)(comparison)
        Assert.Equal(dark, comparison.BackColor.ToArgb())
        Assert.Equal("Dark", SettingsService.LoadSettings().Theme)
    End Sub

    <Fact>
    Public Sub CheckForUpdatesStopsWhileTheManifestAddressIsTheExample()
        Dim form = OpenForm()
        Dim status = GetField(Of Label)(form, "_lblStatus")
        Dim before = status.Text

        ' The menu command opens a single message box, and the status label keeps its earlier
        ' text, so the check stops at that box.
        Dim boxes = CloseModalForms(Sub() MenuItem(form, "Check for updates").PerformClick())

        Assert.Equal("ImageTwin Updates", Assert.Single(boxes).Text)
        Assert.Equal(before, status.Text)
    End Sub

    <Fact>
    Public Sub ExclusionsDialogRemovesAFolderAndTheListIsSaved()
        Dim kept = Path.Combine(Root, "kept")
        ' The first excluded folder, "gone", is the one removed below.
        SettingsService.SaveSettings(New AppSettings With {.ExcludedFolders = New List(Of String) From {Path.Combine(Root, "gone"), kept}})
        Dim form = OpenForm()

        CloseModalForms(Sub() GetField(Of Button)(form, "_btnExclusions").PerformClick(),
                        Sub(dialog)
                            GetField(Of ListBox)(dialog, "_list").SelectedIndex = 0
                            ' The dialog's buttons are found by position: the FlowLayoutPanel
                            ' inside the dialog's first control. A change to that layout breaks
                            ' this lookup.
                            Dim buttons = dialog.Controls(0).Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)()
                            buttons.Single(Function(b) b.Text = "Remove").PerformClick()
                            ' OK commits the shortened list, which is then saved and read back
                            ' with only "kept".
                            buttons.Single(Function(b) b.Text = "OK").PerformClick()
                        End Sub)

        Assert.Equal({kept}, SettingsService.LoadSettings().ExcludedFolders)
    End Sub

    <Fact>
    Public Sub AFolderDroppedOnTheDragLabelIsListed()
        Dim other = Directory.CreateDirectory(Path.Combine(Root, "other")).FullName
        Dim form = OpenForm()
        Dim all As New List(Of Control) From {form}
        Dim index = 0
        ' Walks the control tree breadth-first: children are appended to the same list that index
        ' moves through, so every nested control is visited once.
        Do While index < all.Count
            all.AddRange(all(index).Controls.Cast(Of Control)())
            index += 1
        Loop
        Dim label = all.OfType(Of Label)().Single(Function(l) l.Text = "or drag folders here")
        ' The drag data carries the new folder as a file drop and allows only Copy.
        Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, {other}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)

        ' OnDragEnter and OnDragDrop are protected, so they are invoked by reflection. Enter must
        ' accept the data by setting Copy before the drop adds the folder after Root.
        CallPrivate(label, "OnDragEnter", drop)
        CallPrivate(label, "OnDragDrop", drop)

        Assert.Equal(DragDropEffects.Copy, drop.Effect)
        Assert.Equal({Root, other}, GetField(Of ListBox)(form, "_folders").Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub RecycleDeleteAndMoveActOnTheCheckedImages()
        For Each name In {"a.png", "b.png", "a.bmp", "b.bmp"}
            ' All four images use seed 1, so they form one group of four.
            WriteImage(name, 30, 20, 1, If(name.EndsWith(".png"), ImageFormat.Png, ImageFormat.Bmp))
        Next
        Dim target = Directory.CreateDirectory(Path.Combine(Root, "moved")).FullName
        Dim form = OpenForm()
        Scan(form)
        Dim check = Sub(name As String) GridRows(form).Single(Function(r) DirectCast(r.Tag, ImageRecord).FileName = name).Cells("Select").Value = True

        check("a.png")
        CloseModalForms(Sub() GetField(Of Button)(form, "_btnRecycle").PerformClick(), Accept())
        ' Each action rebuilds the grid, so the file ticked before it is gone and only the newly
        ' ticked row is acted on.
        check("b.png")
        CloseModalForms(Sub() GetField(Of Button)(form, "_btnDeletePermanent").PerformClick(), Accept())
        check("b.bmp")
        CloseModalForms(Sub() GetField(Of Button)(form, "_btnMove").PerformClick(), Accept(target))

        Assert.Equal({"a.bmp"}, Directory.GetFiles(Root).Select(AddressOf Path.GetFileName).ToArray())
        Assert.True(File.Exists(Path.Combine(target, "b.bmp")))
        ' After three of the four files are removed, a.bmp stands alone. A group of one is not
        ' listed, so the grid is empty.
        Assert.Empty(GridRows(form))
    End Sub

    <Fact>
    Public Sub ExportWritesEachGroupWithItsMarks()
        WriteTwoExactGroups()
        Dim form = OpenForm()
        Scan(form)
        Dim report = Path.Combine(Root, "report.csv")

        ' Accept fills the save dialog with the report path. The last modal window is the message
        ' box shown after the export.
        Dim boxes = CloseModalForms(Sub() GetField(Of Button)(form, "_btnExport").PerformClick(), Accept(report))

        Assert.Equal("ImageTwin", boxes.Last().Text)
        Dim lines = File.ReadAllLines(report)
        Assert.Equal("Group,Keep,SelectedForRemoval,FileName,Width,Height,FileSizeBytes,Folder,FullPath", lines(0))
        ' Only the first four columns are compared: group number, then Keep, SelectedForRemoval
        ' and the file name, each quoted. The defaults after a scan show Keep on each BMP and
        ' nothing selected.
        Assert.Equal({"1,""True"",""False"",""a.bmp""", "1,""False"",""False"",""a.png""", "2,""True"",""False"",""b.bmp""", "2,""False"",""False"",""b.png"""},
                     lines.Skip(1).Select(Function(line) String.Join(",", line.Split(","c).Take(4))).ToArray())
    End Sub
End Class
