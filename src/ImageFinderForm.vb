' Main window of a duplicate image finder. It collects folders and detection options, runs one
' scan batch at a time on a background task, lists the resulting duplicate groups in a grid, and
' lets the user recycle, delete, move, ignore or export them. Settings flow from SettingsService
' into the controls at construction and go back out through SaveUiSettings whenever an option
' changes. ScanClicked gives ImageScanner.ScanBatch a snapshot of the paths already examined,
' merges the paths it returns into _examinedImageFilePaths, and replaces _currentGroups, which
' PopulateGrid turns into rows whose Tag holds the ImageRecord. Later actions go from grid rows
' back to records through that Tag, and removals call RemoveMissingRows to bring groups, rows and
' counters back in line with the disk.
Imports System.IO
Imports System.Threading

''' <summary>
''' State shared across batches lives in the fields below: _examinedImageFilePaths and
''' _imageRoundReachedEnd span a whole round of batches, while _currentGroups and the grid rows
''' describe only the latest batch.
''' </summary>
Public NotInheritable Class ImageFinderForm

    ''' <summary>
    ''' Field initializers run before the constructor body, so the settings are already loaded when
    ''' BuildMenu reads the theme and LoadSettingsIntoUi copies values into the controls.
    ''' </summary>
    Private ReadOnly _settings As AppSettings = SettingsService.LoadSettings()
    ''' <summary>
    ''' Working copy of the excluded folders. It is edited through the exclusions dialog, passed to
    ''' each scan, and copied back into the settings by SaveUiSettings.
    ''' </summary>
    Private ReadOnly _excludedFolders As New List(Of String)
    ''' <summary>
    ''' Shared with the background scan. The UI thread toggles it from the Pause button and resumes
    ''' it before and after each scan and when the form closes.
    ''' </summary>
    Private ReadOnly _pauseController As New PauseController()
    ''' <summary>
    ''' Cache object handed to the scanner. It is saved after every scan and on closing, and it is
    ''' cleared only from the Tools menu.
    ''' </summary>
    Private ReadOnly _cache As New ImageCacheService()
    ''' <summary>
    ''' Non-null only while a scan runs: ScanClicked creates it and its Finally disposes and clears
    ''' it, which is how PauseClicked and CancelClicked tell whether a scan is active.
    ''' </summary>
    Private _cancelSource As CancellationTokenSource
    ''' <summary>
    ''' Duplicate groups of the latest batch, one inner list per group. Grid code matches rows to a
    ''' group by GroupNumber, and IgnoreGroupClicked and CompareGroupClicked read that number from a
    ''' group's first record.
    ''' </summary>
    Private _currentGroups As New List(Of List(Of ImageRecord))
    ''' <summary>
    ''' Paths examined in earlier batches of the current round, compared case-insensitively so one
    ''' file spelled with different casing counts once. ScanClicked passes a copy of this set to
    ''' ScanBatch.
    ''' </summary>
    Private ReadOnly _examinedImageFilePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set from the last successful batch result. When True, the next scan asks before it clears
    ''' the examined set and starts over.
    ''' </summary>
    Private _imageRoundReachedEnd As Boolean = False

    Public Sub New()
        Text = "ImageTwin — Smart Duplicate Image Finder"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1100, 700)
        Size = New Size(1320, 820)
        Font = New Font("Segoe UI", 9.0F)
        AllowDrop = True

        ' Order matters here. BuildUi creates the combo items that LoadSettingsIntoUi selects
        ' from, and WireEvents comes after loading, so setting control values here does not
        ' trigger SaveUiSettings or RefreshKeepMarks.
        BuildUi()
        LoadSettingsIntoUi()
        WireEvents()
        ' The theme is applied last so that it reaches every control added above.
        ApplyCurrentTheme()
    End Sub

    ''' <summary>
    ''' Opens the window with a folder already listed. A missing path, or one already listed under
    ''' any casing, is ignored. The addition is not written to settings until the next
    ''' SaveUiSettings call, such as when a scan starts or the form closes.
    ''' </summary>
    Public Sub New(initialFolder As String)
        Me.New()
        If Not String.IsNullOrWhiteSpace(initialFolder) AndAlso Directory.Exists(initialFolder) Then
            If Not _folders.Items.Cast(Of Object)().Any(Function(item) String.Equals(Convert.ToString(item), initialFolder, StringComparison.OrdinalIgnoreCase)) Then
                _folders.Items.Add(initialFolder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a five-row layout: setup panels, counters, the status line, the grid and preview
    ''' split that takes all spare height, and the action buttons.
    ''' </summary>
    Private Sub BuildUi()
        BuildMenu()

        ' The 42-pixel top padding keeps the layout clear of the menu strip docked at the top of
        ' the form.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(14, 42, 14, 12)
        }
        ' Row heights are in pixels: 190 for setup, 72 for counters and 44 for status. The fourth
        ' row takes the remaining 100 percent and the action bar gets 58.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 190))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        Controls.Add(root)

        ' The setup row splits 55, 25 and 20 percent between folders, detection options and scan
        ' controls.
        Dim setup As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1}
        setup.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        setup.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        setup.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        root.Controls.Add(setup, 0, 0)

        Dim folderBox As New GroupBox() With {.Text = "Where should ImageTwin look?", .Dock = DockStyle.Fill}
        Dim folderTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(8)
        }
        folderTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        folderTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 132))
        folderTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        folderTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' The large button also accepts drops, and WireEvents gives it the same drag handlers as
        ' the form and the folder list.
        _btnChooseFolderLarge.Text = "＋  Choose Folder"
        _btnChooseFolderLarge.Dock = DockStyle.Fill
        _btnChooseFolderLarge.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        _btnChooseFolderLarge.AllowDrop = True
        folderTable.Controls.Add(_btnChooseFolderLarge, 0, 0)

        Dim dragLabel As New Label() With {
            .Text = "or drag folders here",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .AutoSize = False,
            .AllowDrop = True
        }
        folderTable.Controls.Add(dragLabel, 1, 0)
        ' The hint label is wired here rather than in WireEvents because it is a local control
        ' with no field.
        AddHandler dragLabel.DragEnter, AddressOf FolderDragEnter
        AddHandler dragLabel.DragDrop, AddressOf FolderDragDrop

        _folders.Dock = DockStyle.Fill
        _folders.HorizontalScrollbar = True
        _folders.AllowDrop = True
        folderTable.Controls.Add(_folders, 0, 1)

        Dim buttonColumn As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        _btnAddFolder.Text = "Add folder..."
        _btnRemoveFolder.Text = "Remove"
        _btnClearFolders.Text = "Clear"
        _btnExclusions.Text = "Exclusions..."
        ' The folder buttons share one fixed size so the top-down column lines up.
        For Each folderButton In New Button() {_btnAddFolder, _btnRemoveFolder, _btnClearFolders, _btnExclusions}
            folderButton.Width = 112
            folderButton.Height = 28
            buttonColumn.Controls.Add(folderButton)
        Next
        folderTable.Controls.Add(buttonColumn, 1, 1)

        folderBox.Controls.Add(folderTable)
        setup.Controls.Add(folderBox, 0, 0)

        Dim optionsBox As New GroupBox() With {.Text = "Detection", .Dock = DockStyle.Fill}
        Dim optionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(10)
        }
        ' These defaults are overwritten by LoadSettingsIntoUi right after BuildUi.
        _chkSubfolders.Text = "Include subfolders"
        _chkSubfolders.Checked = True
        _rbExact.Text = "Exact image content"
        _rbExact.Checked = True
        _rbSimilar.Text = "Exact + visually similar"
        Dim similarityPanel As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight}
        similarityPanel.Controls.Add(New Label() With {.Text = "Similarity:", .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
        ' The similarity range is 80 to 100 percent, and LoadSettingsIntoUi clamps the saved value
        ' into it. The box starts disabled because exact mode is the default.
        _numSimilarity.Minimum = 80
        _numSimilarity.Maximum = 100
        _numSimilarity.Value = 95
        _numSimilarity.Width = 58
        _numSimilarity.Enabled = False
        similarityPanel.Controls.Add(_numSimilarity)
        similarityPanel.Controls.Add(New Label() With {.Text = "%", .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
        optionsPanel.Controls.Add(_chkSubfolders)
        optionsPanel.Controls.Add(_rbExact)
        optionsPanel.Controls.Add(_rbSimilar)
        optionsPanel.Controls.Add(similarityPanel)
        optionsBox.Controls.Add(optionsPanel)
        setup.Controls.Add(optionsBox, 1, 0)

        Dim scanBox As New GroupBox() With {.Text = "Scan", .Dock = DockStyle.Fill}
        Dim scanPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(10)
        }
        ' DropDownList limits the user to the listed batch sizes. The items are boxed Integers,
        ' which SaveUiSettings and ScanClicked turn back into numbers through their string form.
        _batchSize.DropDownStyle = ComboBoxStyle.DropDownList
        _batchSize.Width = 145
        _batchSize.Items.AddRange(New Object() {5000, 10000, 15000, 20000, 25000, 30000, 40000, 50000})
        ' This selects the scanner's default size when it equals one of the listed values.
        ' Otherwise nothing is selected until SelectComboValue falls back to the first item.
        _batchSize.SelectedItem = ImageScanner.DefaultBatchSize
        _btnScan.Text = "Start / Next Batch"
        _btnScan.Width = 145
        _btnScan.Height = 36
        _btnScan.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        ' Pause and Cancel start disabled; SetScanningState enables them only while a scan runs.
        _btnPause.Text = "Pause"
        _btnPause.Width = 70
        _btnPause.Enabled = False
        _btnCancel.Text = "Cancel"
        _btnCancel.Width = 70
        _btnCancel.Enabled = False
        Dim scanButtons As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        scanButtons.Controls.Add(_btnPause)
        scanButtons.Controls.Add(_btnCancel)
        scanPanel.Controls.Add(New Label() With {.Text = "Batch size", .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
        scanPanel.Controls.Add(_batchSize)
        scanPanel.Controls.Add(_btnScan)
        scanPanel.Controls.Add(scanButtons)
        scanBox.Controls.Add(scanPanel)
        setup.Controls.Add(scanBox, 2, 0)

        ' Four equal 25-percent columns hold the counter labels.
        Dim counters As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0, 7, 0, 7)}
        For i As Integer = 0 To 3
            counters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        ' Each counter shows a value line above a caption line, and UpdateLiveCounters rewrites
        ' them in the same two-line format.
        ConfigureCounter(_lblScanned, "0", "Images scanned")
        ConfigureCounter(_lblGroups, "0", "Duplicate groups")
        ConfigureCounter(_lblDuplicates, "0", "Duplicate copies")
        ConfigureCounter(_lblRecoverable, "0 B", "Recoverable space")
        counters.Controls.Add(_lblScanned, 0, 0)
        counters.Controls.Add(_lblGroups, 1, 0)
        counters.Controls.Add(_lblDuplicates, 2, 0)
        counters.Controls.Add(_lblRecoverable, 3, 0)
        root.Controls.Add(counters, 0, 1)

        Dim status As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1}
        status.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        status.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 27))
        status.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        _lblStatus.Text = "Ready — choose or drag folders to begin"
        _lblStatus.Dock = DockStyle.Fill
        _lblStatus.TextAlign = ContentAlignment.MiddleLeft
        ' UpdateProgress switches the bar to marquee style whenever the scanner reports no total.
        _progress.Dock = DockStyle.Fill
        _progress.Style = ProgressBarStyle.Continuous
        _lblSummary.Text = "No scan yet"
        _lblSummary.Dock = DockStyle.Fill
        _lblSummary.TextAlign = ContentAlignment.MiddleRight
        status.Controls.Add(_lblStatus, 0, 0)
        status.Controls.Add(_progress, 1, 0)
        status.Controls.Add(_lblSummary, 2, 0)
        root.Controls.Add(status, 0, 2)

        ' The top panel holds the result grid and the bottom panel holds the preview and keep
        ' controls.
        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        ConfigureGrid()
        split.Panel1.Controls.Add(_grid)

        Dim previewBox As New GroupBox() With {.Text = "Preview & review", .Dock = DockStyle.Fill}
        Dim previewTable As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 4, .ColumnCount = 1, .Padding = New Padding(7)}
        previewTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        previewTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        previewTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        previewTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 68))
        ' Zoom fits the whole image inside the box while keeping its aspect ratio.
        ' ApplyCurrentTheme sets the dark background again after each theme change.
        _preview.Dock = DockStyle.Fill
        _preview.SizeMode = PictureBoxSizeMode.Zoom
        _preview.BackColor = Color.FromArgb(28, 28, 28)
        _lblPreviewPath.Dock = DockStyle.Fill
        _lblPreviewPath.AutoEllipsis = True
        _lblPreviewPath.TextAlign = ContentAlignment.MiddleLeft
        Dim previewButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        _btnOpenImage.Text = "Open"
        _btnOpenFolder.Text = "Location"
        _btnCompare.Text = "Compare group"
        _btnKeepSelected.Text = "Keep this one"
        previewButtons.Controls.Add(_btnOpenImage)
        previewButtons.Controls.Add(_btnOpenFolder)
        previewButtons.Controls.Add(_btnCompare)
        previewButtons.Controls.Add(_btnKeepSelected)
        Dim keepRulePanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
        keepRulePanel.Controls.Add(New Label() With {.Text = "Auto keep:", .AutoSize = True, .Padding = New Padding(0, 7, 0, 0)})
        _keepRule.DropDownStyle = ComboBoxStyle.DropDownList
        _keepRule.Width = 155
        ' ChooseKeepItem's Select Case matches these texts literally. Any other text, including
        ' the first item, falls to the highest-resolution rule.
        _keepRule.Items.AddRange(New Object() {"Highest resolution", "Largest file", "Oldest file", "Newest file", "Preferred format"})
        _keepRule.SelectedIndex = 0
        _preferredFormat.DropDownStyle = ComboBoxStyle.DropDownList
        _preferredFormat.Width = 75
        ' The extensions include the dot because they are compared with the output of
        ' Path.GetExtension.
        _preferredFormat.Items.AddRange(New Object() {".jpg", ".jpeg", ".png", ".webp", ".bmp", ".tif", ".tiff"})
        _preferredFormat.SelectedIndex = 0
        keepRulePanel.Controls.Add(_keepRule)
        keepRulePanel.Controls.Add(_preferredFormat)
        previewTable.Controls.Add(_preview, 0, 0)
        previewTable.Controls.Add(_lblPreviewPath, 0, 1)
        previewTable.Controls.Add(previewButtons, 0, 2)
        previewTable.Controls.Add(keepRulePanel, 0, 3)
        previewBox.Controls.Add(previewTable)
        split.Panel2.Controls.Add(previewBox)
        root.Controls.Add(split, 0, 3)

        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(0, 10, 0, 0), .WrapContents = False}
        _btnAutoSelect.Text = "Auto-select duplicates"
        _btnClearSelection.Text = "Clear selection"
        _btnIgnoreGroup.Text = "Ignore group"
        _btnExport.Text = "Export CSV..."
        _btnMove.Text = "Move selected..."
        _btnRecycle.Text = "Recycle selected"
        _btnDeletePermanent.Text = "Delete permanently"
        For Each actionButton In New Button() {_btnAutoSelect, _btnClearSelection, _btnIgnoreGroup, _btnExport, _btnMove, _btnRecycle, _btnDeletePermanent}
            actionButton.AutoSize = True
            actions.Controls.Add(actionButton)
        Next
        ' Permanent delete starts disabled. It is enabled only while the grid has rows, in
        ' ScanClicked, RemoveMissingRows and SetScanningState.
        _btnDeletePermanent.Enabled = False
        root.Controls.Add(actions, 0, 4)
    End Sub

    ''' <summary>
    ''' Applies the shared bold, bordered, centered style to one counter label and writes its
    ''' initial two-line text.
    ''' </summary>
    Private Sub ConfigureCounter(label As Label, value As String, caption As String)
        label.Dock = DockStyle.Fill
        label.TextAlign = ContentAlignment.MiddleCenter
        label.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        label.BorderStyle = BorderStyle.FixedSingle
        label.Text = value & Environment.NewLine & caption
    End Sub

    ''' <summary>
    ''' Creates the File, Tools and Help menus and attaches their handlers. Some items reuse button
    ''' handlers, such as ExportClicked and ExclusionsClicked.
    ''' </summary>
    Private Sub BuildMenu()
        Dim fileMenu As New ToolStripMenuItem("File")
        Dim exportReport As New ToolStripMenuItem("Export duplicate report...")
        Dim exitItem As New ToolStripMenuItem("Exit")
        fileMenu.DropDownItems.Add(exportReport)
        fileMenu.DropDownItems.Add(New ToolStripSeparator())
        fileMenu.DropDownItems.Add(exitItem)

        Dim toolsMenu As New ToolStripMenuItem("Tools")
        Dim openExclusions As New ToolStripMenuItem("Excluded folders...")
        Dim openHistory As New ToolStripMenuItem("Scan history")
        Dim clearCache As New ToolStripMenuItem("Clear image cache")
        Dim darkMode As New ToolStripMenuItem("Dark mode") With {.CheckOnClick = True}
        ' Checked is set before the CheckedChanged handler is attached below, so restoring the
        ' saved theme does not save the settings again.
        darkMode.Checked = String.Equals(_settings.Theme, "Dark", StringComparison.OrdinalIgnoreCase)
        toolsMenu.DropDownItems.Add(openExclusions)
        toolsMenu.DropDownItems.Add(openHistory)
        toolsMenu.DropDownItems.Add(clearCache)
        toolsMenu.DropDownItems.Add(New ToolStripSeparator())
        toolsMenu.DropDownItems.Add(darkMode)

        Dim helpMenu As New ToolStripMenuItem("Help")
        Dim checkUpdates As New ToolStripMenuItem("Check for updates")
        Dim whatsNew As New ToolStripMenuItem("What's New")
        Dim userGuide As New ToolStripMenuItem("User Guide")
        Dim reportProblem As New ToolStripMenuItem("Report a Problem")
        Dim about As New ToolStripMenuItem("About ImageTwin")
        helpMenu.DropDownItems.Add(checkUpdates)
        helpMenu.DropDownItems.Add(whatsNew)
        helpMenu.DropDownItems.Add(userGuide)
        helpMenu.DropDownItems.Add(reportProblem)
        helpMenu.DropDownItems.Add(New ToolStripSeparator())
        helpMenu.DropDownItems.Add(about)

        _menu.Items.Add(fileMenu)
        _menu.Items.Add(toolsMenu)
        _menu.Items.Add(helpMenu)
        ' MainMenuStrip marks this strip as the form's main menu.
        _menu.Dock = DockStyle.Top
        MainMenuStrip = _menu
        Controls.Add(_menu)

        AddHandler exportReport.Click, AddressOf ExportClicked
        AddHandler exitItem.Click, Sub() Close()
        AddHandler openExclusions.Click, AddressOf ExclusionsClicked
        AddHandler openHistory.Click, Sub() ShowHistory()
        AddHandler clearCache.Click, Sub() ClearImageCache()
        ' Toggling dark mode writes the new theme straight to settings and re-themes the form,
        ' rather than waiting for SaveUiSettings.
        AddHandler darkMode.CheckedChanged, Sub()
                                               _settings.Theme = If(darkMode.Checked, "Dark", "Light")
                                               SettingsService.SaveSettings(_settings)
                                               ApplyCurrentTheme()
                                           End Sub
        AddHandler checkUpdates.Click, AddressOf CheckForUpdatesClicked
        AddHandler whatsNew.Click, Sub() OpenWeb("https://example.com/changelog.html")
        AddHandler userGuide.Click, Sub() OpenWeb("https://example.com/user-guide.html")
        AddHandler reportProblem.Click, Sub() OpenWeb("https://example.com/support.html")
        AddHandler about.Click, Sub() ShowAbout()
    End Sub

    ''' <summary>
    ''' The column Name values Select, Keep and Thumbnail are used as string keys throughout the
    ''' form, so renaming a column breaks those lookups. The Select column is shown with the header
    ''' Remove.
    ''' </summary>
    Private Sub ConfigureGrid()
        _grid.Dock = DockStyle.Fill
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        _grid.AllowUserToResizeRows = False
        _grid.MultiSelect = False
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.RowHeadersVisible = False
        _grid.AutoGenerateColumns = False
        _grid.BackgroundColor = SystemColors.Window
        _grid.BorderStyle = BorderStyle.FixedSingle
        ' A row height of 68 leaves room for the 76 by 60 thumbnails made in PopulateGrid.
        _grid.RowTemplate.Height = 68

        ' Checkbox and image columns cannot be sorted. The text columns sort automatically, which
        ' reorders rows, so other methods find records through each row's Tag rather than by
        ' position.
        Dim selected As New DataGridViewCheckBoxColumn() With {.Name = "Select", .HeaderText = "Remove", .Width = 62, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim keep As New DataGridViewCheckBoxColumn() With {.Name = "Keep", .HeaderText = "Keep", .Width = 48, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim thumbnail As New DataGridViewImageColumn() With {.Name = "Thumbnail", .HeaderText = "Preview", .Width = 82, .ImageLayout = DataGridViewImageCellLayout.Zoom, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim group As New DataGridViewTextBoxColumn() With {.Name = "Group", .HeaderText = "Group", .Width = 58, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.Automatic}
        Dim fileName As New DataGridViewTextBoxColumn() With {.Name = "FileName", .HeaderText = "File", .Width = 190, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.Automatic}
        Dim dimensions As New DataGridViewTextBoxColumn() With {.Name = "Dimensions", .HeaderText = "Dimensions", .Width = 105, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.Automatic}
        Dim fileSizeColumn As New DataGridViewTextBoxColumn() With {.Name = "FileSize", .HeaderText = "File size", .Width = 92, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.Automatic}
        ' The Folder column fills whatever width remains.
        Dim folder As New DataGridViewTextBoxColumn() With {.Name = "Folder", .HeaderText = "Folder", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.Automatic}
        _grid.Columns.Add(selected)
        _grid.Columns.Add(keep)
        _grid.Columns.Add(thumbnail)
        _grid.Columns.Add(group)
        _grid.Columns.Add(fileName)
        _grid.Columns.Add(dimensions)
        _grid.Columns.Add(fileSizeColumn)
        _grid.Columns.Add(folder)
    End Sub

    ''' <summary>
    ''' Attaches all control handlers. The constructor calls it once, after settings are loaded.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler _btnChooseFolderLarge.Click, AddressOf AddFolderClicked
        AddHandler _btnAddFolder.Click, AddressOf AddFolderClicked
        AddHandler _btnRemoveFolder.Click, AddressOf RemoveFolderClicked
        AddHandler _btnClearFolders.Click, Sub() ClearFolders()
        AddHandler _btnExclusions.Click, AddressOf ExclusionsClicked
        AddHandler _rbSimilar.CheckedChanged, Sub() SimilarityModeChanged()
        AddHandler _chkSubfolders.CheckedChanged, Sub() SaveUiSettings()
        AddHandler _numSimilarity.ValueChanged, Sub() SaveUiSettings()
        AddHandler _batchSize.SelectedIndexChanged, Sub() SaveUiSettings()
        AddHandler _keepRule.SelectedIndexChanged, Sub() KeepRuleChanged()
        AddHandler _preferredFormat.SelectedIndexChanged, Sub() PreferredFormatChanged()
        AddHandler _btnScan.Click, AddressOf ScanClicked
        AddHandler _btnPause.Click, AddressOf PauseClicked
        AddHandler _btnCancel.Click, AddressOf CancelClicked
        AddHandler _grid.SelectionChanged, AddressOf GridSelectionChanged
        AddHandler _grid.CellContentClick, AddressOf GridCellContentClick
        AddHandler _btnAutoSelect.Click, AddressOf AutoSelectClicked
        AddHandler _btnClearSelection.Click, AddressOf ClearSelectionClicked
        AddHandler _btnRecycle.Click, AddressOf RecycleClicked
        AddHandler _btnDeletePermanent.Click, AddressOf DeletePermanentClicked
        AddHandler _btnMove.Click, AddressOf MoveClicked
        AddHandler _btnOpenFolder.Click, AddressOf OpenFolderClicked
        AddHandler _btnOpenImage.Click, AddressOf OpenImageClicked
        AddHandler _btnKeepSelected.Click, AddressOf KeepSelectedClicked
        AddHandler _btnIgnoreGroup.Click, AddressOf IgnoreGroupClicked
        AddHandler _btnCompare.Click, AddressOf CompareGroupClicked
        AddHandler _btnExport.Click, AddressOf ExportClicked
        ' The form, the folder list, the large button and the hint label all share the same two
        ' drag handlers.
        AddHandler DragEnter, AddressOf FolderDragEnter
        AddHandler DragDrop, AddressOf FolderDragDrop
        AddHandler _folders.DragEnter, AddressOf FolderDragEnter
        AddHandler _folders.DragDrop, AddressOf FolderDragDrop
        AddHandler _btnChooseFolderLarge.DragEnter, AddressOf FolderDragEnter
        AddHandler _btnChooseFolderLarge.DragDrop, AddressOf FolderDragDrop
        AddHandler FormClosing, AddressOf ImageFinderFormClosing
    End Sub

    ''' <summary>
    ''' Signals the token passed to ScanBatch, and ScanClicked treats an OperationCanceledException
    ''' from the awaited batch as a cancelled scan. Nothing happens when no scan is running.
    ''' </summary>
    Private Sub CancelClicked(sender As Object, e As EventArgs)
        If _cancelSource IsNot Nothing Then
            _cancelSource.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Adds one folder from the browser dialog, skipping it when the list already holds it under
    ''' any casing, then saves settings. Cancelling the dialog saves nothing.
    ''' </summary>
    Private Sub AddFolderClicked(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select a folder containing images"
            dialog.ShowNewFolderButton = False

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim selectedFolder As String = dialog.SelectedPath
            If Not _folders.Items.Cast(Of Object)().Any(Function(x) String.Equals(Convert.ToString(x), selectedFolder, StringComparison.OrdinalIgnoreCase)) Then
                _folders.Items.Add(selectedFolder)
            End If
            SaveUiSettings()
        End Using
    End Sub

    ''' <summary>
    ''' Removes the highlighted folder, if any; settings are saved either way.
    ''' </summary>
    Private Sub RemoveFolderClicked(sender As Object, e As EventArgs)
        If _folders.SelectedIndex >= 0 Then
            _folders.Items.RemoveAt(_folders.SelectedIndex)
        End If
        SaveUiSettings()
    End Sub


    ''' <summary>
    ''' Runs on the UI thread because the Progress(Of ScanProgress) that calls it is created in
    ''' ScanClicked on that thread.
    ''' </summary>
    Private Sub UpdateProgress(value As ScanProgress)
        _lblStatus.Text = value.Message
        ' The scanned counter is refreshed only for messages that start with this text, so the
        ' counter depends on the scanner's wording. Other messages change only the status label.
        If value.Message.StartsWith("Loading current image batch", StringComparison.OrdinalIgnoreCase) Then
            _lblScanned.Text = value.Current.ToString("N0") & Environment.NewLine & "Images scanned"
        End If
        ' A total of zero or less means the amount of work is unknown. The bar then shows a
        ' marquee, and the division below, which would divide by zero, is skipped.
        If value.Total <= 0 Then
            _progress.Style = ProgressBarStyle.Marquee
            Return
        End If
        _progress.Style = ProgressBarStyle.Continuous
        ' The percent is truncated and clamped to the bar's range of 0 to 100. For example,
        ' Current 37 of Total 150 gives 3700 / 150 = 24.67, shown as 24.
        Dim percent As Integer = CInt(Math.Truncate(value.Current * 100.0 / value.Total))
        _progress.Value = Math.Max(0, Math.Min(100, percent))
    End Sub

    ''' <summary>
    ''' Adds one row per record, group by group, with Remove unchecked and Keep set on the record
    ''' that ChooseKeepItem picks under the current rule. Each row's Tag holds its ImageRecord,
    ''' which later actions read back. ScanClicked clears the grid and disposes old thumbnails
    ''' before calling this.
    ''' </summary>
    Private Sub PopulateGrid()
        ' SuspendLayout and the ResumeLayout in the Finally bracket the row additions, so layout
        ' is resumed even if adding a row throws.
        _grid.SuspendLayout()
        Try
            For Each group In _currentGroups
                Dim keepItem As ImageRecord = ChooseKeepItem(group)
                For Each record In group
                    Dim isKeep As Boolean = keepItem IsNot Nothing AndAlso String.Equals(record.FilePath, keepItem.FilePath, StringComparison.OrdinalIgnoreCase)
                    ' Thumbnails are decoded on the UI thread, one file per row. A file that
                    ' cannot be read gets an empty cell because CreateThumbnail returns Nothing.
                    Dim thumbnail As Image = CreateThumbnail(record.FilePath, 76, 60)
                    Dim rowIndex As Integer = _grid.Rows.Add(False, isKeep, thumbnail, record.GroupNumber, record.FileName, record.Dimensions, FormatBytes(record.FileSize), record.FolderName)
                    _grid.Rows(rowIndex).Tag = record
                Next
            Next
        Finally
            _grid.ResumeLayout()
        End Try

        ' Selecting the first row fires GridSelectionChanged, which loads its preview.
        If _grid.Rows.Count > 0 Then
            _grid.Rows(0).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected row's image in the preview. It clears the preview when nothing is
    ''' selected, the row has no record, or the file no longer exists.
    ''' </summary>
    Private Sub GridSelectionChanged(sender As Object, e As EventArgs)
        If _grid.SelectedRows.Count = 0 Then
            ClearPreview()
            Return
        End If

        Dim record As ImageRecord = TryCast(_grid.SelectedRows(0).Tag, ImageRecord)
        If record Is Nothing OrElse Not File.Exists(record.FilePath) Then
            ClearPreview()
            Return
        End If

        Try
            Dim replacement As Bitmap
            ' The file is opened with read, write and delete sharing, so the preview does not
            ' block other programs, or this form's own delete and move actions, while it reads.
            Using stream As New FileStream(record.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using sourceImage As Image = Image.FromStream(stream, False, False)
                    ' Copying into a new Bitmap lets the stream close at once, because an Image
                    ' loaded from a stream needs that stream open for as long as the image lives.
                    replacement = New Bitmap(sourceImage)
                End Using
            End Using

            ' The new image is assigned before the old one is disposed, so the PictureBox does not
            ' hold a disposed image in between.
            Dim oldImage As Image = _preview.Image
            _preview.Image = replacement
            oldImage?.Dispose()
            _lblPreviewPath.Text = record.FilePath
        Catch
            ClearPreview()
            _lblPreviewPath.Text = record.FilePath
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the image before disposing it. It is called before rows are removed, when a scan
    ''' starts and when the form closes.
    ''' </summary>
    Private Sub ClearPreview()
        Dim oldImage As Image = _preview.Image
        _preview.Image = Nothing
        oldImage?.Dispose()
        _lblPreviewPath.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Resets both checkbox columns. Then, for each group, it keeps the rule's pick and marks every
    ''' other row of that group for removal; a group of three, for example, gets one Keep and two
    ''' Remove ticks. Rows are matched to groups by GroupNumber, so each group walks all rows.
    ''' </summary>
    Private Sub AutoSelectClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Select").Value = False
            row.Cells("Keep").Value = False
        Next

        For Each group In _currentGroups
            Dim keepItem As ImageRecord = ChooseKeepItem(group)
            If keepItem Is Nothing Then
                Continue For
            End If

            For Each row As DataGridViewRow In _grid.Rows
                Dim record As ImageRecord = TryCast(row.Tag, ImageRecord)
                If record IsNot Nothing AndAlso record.GroupNumber = keepItem.GroupNumber Then
                    Dim shouldKeep As Boolean = String.Equals(record.FilePath, keepItem.FilePath, StringComparison.OrdinalIgnoreCase)
                    row.Cells("Keep").Value = shouldKeep
                    row.Cells("Select").Value = Not shouldKeep
                End If
            Next
        Next

        UpdateSelectedRecoverable()
    End Sub

    ''' <summary>
    ''' Unchecks only the Remove column; Keep marks stay as they were.
    ''' </summary>
    Private Sub ClearSelectionClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Select").Value = False
        Next

        UpdateSelectedRecoverable()
    End Sub

    ''' <summary>
    ''' Sends checked files to the Recycle Bin after two gates. The selection must leave a file in
    ''' every group, and the user must confirm, with No as the default button.
    ''' </summary>
    Private Sub RecycleClicked(sender As Object, e As EventArgs)
        Dim checkedItems As List(Of ImageRecord) = GetCheckedItems()
        If checkedItems.Count = 0 Then
            Return
        End If

        If Not ValidateKeepOnePerGroup(checkedItems) Then
            MessageBox.Show(Me, "At least one image must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If MessageBox.Show(Me, $"Send {checkedItems.Count} selected image(s) to the Windows Recycle Bin?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim failed As New List(Of String)()
        For Each record In checkedItems
            Try
                ' Files already gone are skipped without error, and RemoveMissingRows then drops
                ' their rows anyway.
                If File.Exists(record.FilePath) Then
                    ' OnlyErrorDialogs shows the shell's own error dialog for a failed file.
                    ' ThrowException turns a user cancel of that dialog into an exception, which
                    ' puts the file in the failed list.
                    FileIO.FileSystem.DeleteFile(record.FilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                End If
            Catch
                failed.Add(record.FilePath)
            End Try
        Next

        ' Rows are brought back in line even after failures. Files that were recycled drop out
        ' while failed ones stay listed, and at most eight failed paths are shown.
        RemoveMissingRows()
        If failed.Count > 0 Then
            MessageBox.Show(Me, $"Some files could not be recycled:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same gates and flow as RecycleClicked, but File.Delete removes the files
    ''' outright instead of sending them to the Recycle Bin.
    ''' </summary>
    Private Sub DeletePermanentClicked(sender As Object, e As EventArgs)
        Dim checkedItems As List(Of ImageRecord) = GetCheckedItems()
        If checkedItems.Count = 0 Then
            Return
        End If

        If Not ValidateKeepOnePerGroup(checkedItems) Then
            MessageBox.Show(Me, "At least one image must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If MessageBox.Show(Me, $"Permanently delete {checkedItems.Count:N0} checked image(s)? This cannot be undone.", "Permanent delete", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim failed As New List(Of String)()
        For Each record In checkedItems
            Try
                If File.Exists(record.FilePath) Then
                    File.Delete(record.FilePath)
                End If
            Catch
                failed.Add(record.FilePath)
            End Try
        Next

        RemoveMissingRows()
        If failed.Count > 0 Then
            MessageBox.Show(Me, $"Some images could not be permanently deleted:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Moves checked files into a chosen folder, renaming them on name clashes through
    ''' GetUniqueDestination. The keep-one check runs before the folder dialog, so a blocked
    ''' selection never opens it. Moved files no longer exist at their old paths, so
    ''' RemoveMissingRows drops them from the view like deleted ones.
    ''' </summary>
    Private Sub MoveClicked(sender As Object, e As EventArgs)
        Dim checkedItems As List(Of ImageRecord) = GetCheckedItems()
        If checkedItems.Count = 0 Then
            Return
        End If

        If Not ValidateKeepOnePerGroup(checkedItems) Then
            MessageBox.Show(Me, "At least one image must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Move selected duplicate images to this folder"
            dialog.ShowNewFolderButton = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim failed As New List(Of String)()
            For Each record In checkedItems
                Try
                    If Not File.Exists(record.FilePath) Then
                        Continue For
                    End If

                    ' The destination is chosen per file, so two checked files with the same name
                    ' from different folders end up as name and name (1).
                    Dim destination As String = GetUniqueDestination(dialog.SelectedPath, Path.GetFileName(record.FilePath))
                    File.Move(record.FilePath, destination)
                Catch
                    failed.Add(record.FilePath)
                End Try
            Next

            RemoveMissingRows()
            If failed.Count > 0 Then
                MessageBox.Show(Me, $"Some files could not be moved:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns False when some group would lose all its files that are still on disk. Only existing
    ''' files are counted. A group of three existing files fails with all three checked and passes
    ''' with two; a group where only one file still exists fails if that file is checked.
    ''' </summary>
    Private Function ValidateKeepOnePerGroup(selected As List(Of ImageRecord)) As Boolean
        Dim selectedPaths As New HashSet(Of String)(selected.Select(Function(x) x.FilePath), StringComparer.OrdinalIgnoreCase)

        For Each group In _currentGroups
            Dim existingCount As Integer = Enumerable.Count(group, Function(x) File.Exists(x.FilePath))
            Dim selectedCount As Integer = Enumerable.Count(group, Function(x) selectedPaths.Contains(x.FilePath) AndAlso File.Exists(x.FilePath))

            ' existingCount > 0 lets a group pass when all its files are already gone, since none
            ' of them is left to keep.
            If existingCount > 0 AndAlso existingCount = selectedCount Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' EndEdit first commits a checkbox still in edit mode, so a box the user just clicked is
    ''' counted. It returns the records of rows whose Remove box is checked, in grid order.
    ''' </summary>
    Private Function GetCheckedItems() As List(Of ImageRecord)
        _grid.EndEdit()
        Dim result As New List(Of ImageRecord)()
        For Each row As DataGridViewRow In _grid.Rows
            ' An unset cell value is Nothing and is read as unchecked.
            If Convert.ToBoolean(If(row.Cells("Select").Value, False)) Then
                Dim record As ImageRecord = TryCast(row.Tag, ImageRecord)
                If record IsNot Nothing Then
                    result.Add(record)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Syncs the view with the disk after files are removed: groups left with one file or none are
    ''' dropped, then rows whose file is gone or whose group was dropped are deleted with their
    ''' thumbnails. The loop runs backwards so RemoveAt does not shift rows that have not been
    ''' visited yet.
    ''' </summary>
    Private Sub RemoveMissingRows()
        ClearPreview()
        _currentGroups = _currentGroups.
            Select(Function(group) group.Where(Function(x) File.Exists(x.FilePath)).ToList()).
            Where(Function(group) group.Count > 1).
            ToList()
        Dim groupedRecords As New HashSet(Of ImageRecord)(_currentGroups.SelectMany(Function(group) group))

        For i As Integer = _grid.Rows.Count - 1 To 0 Step -1
            Dim record As ImageRecord = TryCast(_grid.Rows(i).Tag, ImageRecord)
            If record Is Nothing OrElse Not groupedRecords.Contains(record) Then
                DisposeThumbnailCell(_grid.Rows(i))
                _grid.Rows.RemoveAt(i)
            End If
        Next

        ' Duplicates count every file but one per group. The recoverable bytes here add every file
        ' except the first in each list, whatever the keep rule; RefreshSummaryFromGroups leaves
        ' out the rule's pick instead.
        Dim duplicates As Integer = _currentGroups.Sum(Function(group) Math.Max(0, group.Count - 1))
        Dim recoverable As Long = _currentGroups.Sum(Function(group) group.Skip(1).Sum(Function(x) x.FileSize))
        _lblSummary.Text = $"{_currentGroups.Count} groups | {_currentGroups.Sum(Function(group) group.Count)} files"
        ' The scanned counter shows the size of the examined set for the whole round, not only the
        ' last batch.
        UpdateLiveCounters(_examinedImageFilePaths.Count, _currentGroups.Count, duplicates, recoverable)
        _btnDeletePermanent.Enabled = _grid.Rows.Count > 0
    End Sub

    ''' <summary>
    ''' Opens Explorer with the file highlighted. The path is quoted so spaces survive the /select
    ''' argument, and launch failures are ignored.
    ''' </summary>
    Private Sub OpenFolderClicked(sender As Object, e As EventArgs)
        Dim record As ImageRecord = CurrentItem()
        If record Is Nothing OrElse Not File.Exists(record.FilePath) Then
            Return
        End If

        Try
            Process.Start(New ProcessStartInfo("explorer.exe", $"/select,""{record.FilePath}""") With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shell execution opens the file with the program registered for its type. Errors, such as a
    ''' file type with no associated program, are swallowed.
    ''' </summary>
    Private Sub OpenImageClicked(sender As Object, e As EventArgs)
        Dim record As ImageRecord = CurrentItem()
        If record Is Nothing OrElse Not File.Exists(record.FilePath) Then
            Return
        End If

        Try
            Process.Start(New ProcessStartInfo(record.FilePath) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' MultiSelect is off, so at most one row is selected. Returns Nothing when no row is selected
    ''' or the row carries no record.
    ''' </summary>
    Private Function CurrentItem() As ImageRecord
        If _grid.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Return TryCast(_grid.SelectedRows(0).Tag, ImageRecord)
    End Function

    ''' <summary>
    ''' Locks every input that feeds a scan while one runs and enables only Pause and Cancel.
    ''' Passing False restores the controls: the similarity box comes back only in similar mode, and
    ''' permanent delete only when the grid has rows.
    ''' </summary>
    Private Sub SetScanningState(scanning As Boolean)
        _btnScan.Enabled = Not scanning
        _btnCancel.Enabled = scanning
        _btnPause.Enabled = scanning
        _btnAddFolder.Enabled = Not scanning
        _btnChooseFolderLarge.Enabled = Not scanning
        _btnExclusions.Enabled = Not scanning
        _btnRemoveFolder.Enabled = Not scanning
        _btnClearFolders.Enabled = Not scanning
        _chkSubfolders.Enabled = Not scanning
        _batchSize.Enabled = Not scanning
        _rbExact.Enabled = Not scanning
        _rbSimilar.Enabled = Not scanning
        _numSimilarity.Enabled = Not scanning AndAlso _rbSimilar.Checked
        _btnDeletePermanent.Enabled = Not scanning AndAlso _grid.Rows.Count > 0
    End Sub

    ''' <summary>
    ''' Returns folder\fileName if that name is free; otherwise it adds a counter before the
    ''' extension. With photo.jpg and photo (1).jpg taken, it returns photo (2).jpg.
    ''' </summary>
    Private Shared Function GetUniqueDestination(folder As String, fileName As String) As String
        Dim destination As String = Path.Combine(folder, fileName)
        If Not File.Exists(destination) Then
            Return destination
        End If

        Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
        Dim extension As String = Path.GetExtension(fileName)
        Dim counter As Integer = 1
        Do
            destination = Path.Combine(folder, $"{baseName} ({counter}){extension}")
            counter += 1
        Loop While File.Exists(destination)
        Return destination
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is under 1024 or the unit reaches TB, then prints up to two
    ''' decimals. For example, 1536 gives 1.5 KB, 1048576 gives 1 MB and 500 gives 500 B; larger
    ''' values stay in TB.
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        Dim value As Double = bytes
        Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim index As Integer = 0
        While value >= 1024 AndAlso index < units.Length - 1
            value /= 1024
            index += 1
        End While
        Return String.Format("{0:0.##} {1}", value, units(index))
    End Function


    ''' <summary>
    ''' Toggles the shared pause controller and relabels the button. It does nothing when no scan is
    ''' running, because _cancelSource is Nothing then.
    ''' </summary>
    Private Sub PauseClicked(sender As Object, e As EventArgs)
        If _cancelSource Is Nothing Then
            Return
        End If
        If _pauseController.IsPaused Then
            _pauseController.Resume()
            _btnPause.Text = "Pause"
            _lblStatus.Text = "Scan resumed..."
        Else
            _pauseController.Pause()
            _btnPause.Text = "Resume"
            _lblStatus.Text = "Scan paused. Click Resume to continue."
        End If
    End Sub

    ''' <summary>
    ''' Accepts any file-drop payload with the Copy effect; whether the items are folders is decided
    ''' on drop.
    ''' </summary>
    Private Sub FolderDragEnter(sender As Object, e As DragEventArgs)
        If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Adds each dropped folder, or the folder that holds each dropped file. Paths that do not lead
    ''' to an existing directory are skipped, as are folders already listed under any casing.
    ''' Settings are saved once, after the whole drop.
    ''' </summary>
    Private Sub FolderDragDrop(sender As Object, e As DragEventArgs)
        If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Return
        End If
        Dim paths As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If paths Is Nothing Then
            Return
        End If
        For Each droppedPath In paths
            Dim folder As String = droppedPath
            If File.Exists(droppedPath) Then
                folder = Path.GetDirectoryName(droppedPath)
            End If
            If Not String.IsNullOrWhiteSpace(folder) AndAlso Directory.Exists(folder) Then
                If Not _folders.Items.Cast(Of Object)().Any(Function(item) String.Equals(Convert.ToString(item), folder, StringComparison.OrdinalIgnoreCase)) Then
                    _folders.Items.Add(folder)
                End If
            End If
        Next
        SaveUiSettings()
    End Sub

    ''' <summary>
    ''' The dialog receives the current list and is themed before it is shown. Only an OK result
    ''' replaces _excludedFolders and saves, so Cancel leaves the exclusions untouched.
    ''' </summary>
    Private Sub ExclusionsClicked(sender As Object, e As EventArgs)
        Using dialog As New ExclusionsForm(_excludedFolders)
            ThemeService.ApplyTheme(dialog, IsDarkMode())
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            _excludedFolders.Clear()
            _excludedFolders.AddRange(dialog.ExcludedFolders)
            SaveUiSettings()
        End Using
    End Sub


    ''' <summary>
    ''' Handles clicks on the two checkbox columns and keeps the Keep and Remove columns in step
    ''' with each other.
    ''' </summary>
    Private Sub GridCellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
            Return
        End If

        Dim columnName As String = _grid.Columns(e.ColumnIndex).Name
        If String.Equals(columnName, "Keep", StringComparison.Ordinal) Then
            ' CommitEdit is needed because a checkbox click leaves the cell in edit mode; without
            ' it, the cell values read below would still hold the old state.
            _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
            Dim record As ImageRecord = TryCast(_grid.Rows(e.RowIndex).Tag, ImageRecord)
            If record IsNot Nothing Then
                ' Clicking Keep, whether it ticks or unticks the box, makes this record the only
                ' Keep row of its group.
                MarkKeepItem(record)
            End If
        ElseIf String.Equals(columnName, "Select", StringComparison.Ordinal) Then
            _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
            Dim row As DataGridViewRow = _grid.Rows(e.RowIndex)
            ' Ticking Remove on a row clears its Keep mark and sets Keep on another row of the
            ' group that is not ticked for removal.
            If Convert.ToBoolean(If(row.Cells("Select").Value, False)) Then
                row.Cells("Keep").Value = False
                Dim record As ImageRecord = TryCast(row.Tag, ImageRecord)
                If record IsNot Nothing Then
                    EnsureAnotherKeep(record.GroupNumber, row)
                End If
            End If
            ' The summary is refreshed on both tick and untick.
            UpdateSelectedRecoverable()
        End If
    End Sub

    ''' <summary>
    ''' Marks the first other row of the group, in current grid order, whose Remove box is clear.
    ''' When every other row is ticked, no row gets Keep. Keep marks already set on other rows are
    ''' left as they are.
    ''' </summary>
    Private Sub EnsureAnotherKeep(groupNumber As Integer, excludedRow As DataGridViewRow)
        For Each gridRow As DataGridViewRow In _grid.Rows
            If gridRow Is excludedRow Then
                Continue For
            End If
            Dim candidate As ImageRecord = TryCast(gridRow.Tag, ImageRecord)
            If candidate IsNot Nothing AndAlso candidate.GroupNumber = groupNumber Then
                If Not Convert.ToBoolean(If(gridRow.Cells("Select").Value, False)) Then
                    gridRow.Cells("Keep").Value = True
                    Exit For
                End If
            End If
        Next
    End Sub

    Private Sub KeepSelectedClicked(sender As Object, e As EventArgs)
        Dim record As ImageRecord = CurrentItem()
        If record IsNot Nothing Then
            MarkKeepItem(record)
        End If
    End Sub

    ''' <summary>
    ''' Sets Keep on the given record's row and clears it on the rest of its group, matching by path
    ''' case-insensitively. It also unticks Remove on the kept row; Remove boxes on the other rows
    ''' are not changed.
    ''' </summary>
    Private Sub MarkKeepItem(itemToKeep As ImageRecord)
        If itemToKeep Is Nothing Then
            Return
        End If
        For Each row As DataGridViewRow In _grid.Rows
            Dim record As ImageRecord = TryCast(row.Tag, ImageRecord)
            If record IsNot Nothing AndAlso record.GroupNumber = itemToKeep.GroupNumber Then
                Dim isKeep As Boolean = String.Equals(record.FilePath, itemToKeep.FilePath, StringComparison.OrdinalIgnoreCase)
                row.Cells("Keep").Value = isKeep
                If isKeep Then
                    row.Cells("Select").Value = False
                End If
            End If
        Next
        UpdateSelectedRecoverable()
    End Sub

    ''' <summary>
    ''' Drops the selected row's group from the grid and from _currentGroups without touching any
    ''' file. Rows are removed from the end so RemoveAt does not shift rows not yet checked, and
    ''' their thumbnails are disposed first.
    ''' </summary>
    Private Sub IgnoreGroupClicked(sender As Object, e As EventArgs)
        Dim record As ImageRecord = CurrentItem()
        If record Is Nothing Then
            Return
        End If
        Dim groupNumber As Integer = record.GroupNumber
        ClearPreview()
        For i As Integer = _grid.Rows.Count - 1 To 0 Step -1
            Dim gridRecord As ImageRecord = TryCast(_grid.Rows(i).Tag, ImageRecord)
            If gridRecord IsNot Nothing AndAlso gridRecord.GroupNumber = groupNumber Then
                DisposeThumbnailCell(_grid.Rows(i))
                _grid.Rows.RemoveAt(i)
            End If
        Next
        ' Groups are matched by the GroupNumber of their first record. An empty group has no first
        ' record and is kept.
        _currentGroups = _currentGroups.Where(Function(group) group.Count = 0 OrElse group(0).GroupNumber <> groupNumber).ToList()
        RefreshSummaryFromGroups()
    End Sub

    ''' <summary>
    ''' Opens the comparison dialog with the whole group of the selected row, in the current theme.
    ''' Groups with fewer than two records are not shown.
    ''' </summary>
    Private Sub CompareGroupClicked(sender As Object, e As EventArgs)
        Dim record As ImageRecord = CurrentItem()
        If record Is Nothing Then
            Return
        End If
        Dim group As List(Of ImageRecord) = _currentGroups.FirstOrDefault(Function(value) value.Count > 0 AndAlso value(0).GroupNumber = record.GroupNumber)
        If group Is Nothing OrElse group.Count < 2 Then
            Return
        End If
        Using comparison As New ImageComparisonForm(group, IsDarkMode())
            comparison.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Writes one CSV row per grid row, so the file follows the grid's current sort order and
    ''' includes the current Keep and Remove ticks. The default file name carries the current local
    ''' time to the minute. A write error shows its message and skips the success notice.
    ''' </summary>
    Private Sub ExportClicked(sender As Object, e As EventArgs)
        If _currentGroups.Count = 0 Then
            MessageBox.Show(Me, "There are no duplicate groups to export.", "ImageTwin", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dialog As New SaveFileDialog() With {
            .Filter = "CSV files (*.csv)|*.csv",
            .FileName = "ImageTwin_Duplicates_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".csv"
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            Try
                Using writer As New StreamWriter(dialog.FileName, False, System.Text.Encoding.UTF8)
                    writer.WriteLine("Group,Keep,SelectedForRemoval,FileName,Width,Height,FileSizeBytes,Folder,FullPath")
                    For Each row As DataGridViewRow In _grid.Rows
                        Dim record As ImageRecord = TryCast(row.Tag, ImageRecord)
                        If record IsNot Nothing Then
                            ' Text fields go through Csv so that commas and quotes in names or
                            ' paths stay inside one field; numeric fields are written bare.
                            writer.WriteLine(String.Join(",",
                                record.GroupNumber.ToString(),
                                Csv(Convert.ToBoolean(If(row.Cells("Keep").Value, False)).ToString()),
                                Csv(Convert.ToBoolean(If(row.Cells("Select").Value, False)).ToString()),
                                Csv(record.FileName),
                                record.Width.ToString(),
                                record.Height.ToString(),
                                record.FileSize.ToString(),
                                Csv(record.FolderName),
                                Csv(record.FilePath)))
                        End If
                    Next
                End Using
            Catch ex As Exception
                MessageBox.Show(Me, "The report could not be written:" & Environment.NewLine & ex.Message, "Export failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            MessageBox.Show(Me, "Duplicate report exported successfully.", "ImageTwin", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Wraps the value in double quotes and doubles any quote inside it, treating Nothing as empty.
    ''' For example, a"b becomes "a""b".
    ''' </summary>
    Private Shared Function Csv(value As String) As String
        Dim quote As String = Chr(34)
        Dim escaped As String = (If(value, String.Empty)).Replace(quote, quote & quote)
        Return quote & escaped & quote
    End Function

    ''' <summary>
    ''' Picks the record to keep from a group under the rule chosen in the Auto keep box. The ThenBy
    ''' on the path makes the choice repeatable when the main keys tie. Returns Nothing for a null
    ''' or empty group.
    ''' </summary>
    Private Function ChooseKeepItem(group As List(Of ImageRecord)) As ImageRecord
        If group Is Nothing OrElse group.Count = 0 Then
            Return Nothing
        End If
        Select Case Convert.ToString(_keepRule.SelectedItem)
            Case "Largest file"
                Return group.OrderByDescending(Function(item) item.FileSize).ThenBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).First()
            Case "Oldest file"
                ' A file whose write time cannot be read gets DateTime.MaxValue, so it ranks last
                ' for Oldest file and first for Newest file.
                Return group.OrderBy(Function(item) SafeLastWriteUtc(item.FilePath)).ThenBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).First()
            Case "Newest file"
                Return group.OrderByDescending(Function(item) SafeLastWriteUtc(item.FilePath)).ThenBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).First()
            Case "Preferred format"
                Dim preferred As String = Convert.ToString(_preferredFormat.SelectedItem)
                ' False sorts before True, so descending order puts files with the preferred
                ' extension first, and ties fall back to pixel count and then size. This rule has
                ' no path tie-break, so equal keys keep the group's original order, since LINQ
                ' ordering is stable.
                Return group.OrderByDescending(Function(item) String.Equals(Path.GetExtension(item.FilePath), preferred, StringComparison.OrdinalIgnoreCase)).
                    ThenByDescending(Function(item) CLng(item.Width) * CLng(item.Height)).
                    ThenByDescending(Function(item) item.FileSize).First()
            Case Else
                ' This is the default rule, used for Highest resolution and any unknown text.
                ' Width and Height become Long before multiplying, because 50000 by 50000 =
                ' 2,500,000,000 would overflow Integer. For example, 4000x3000 (12,000,000 pixels)
                ' beats 1920x1080 (2,073,600).
                Return group.OrderByDescending(Function(item) CLng(item.Width) * CLng(item.Height)).ThenByDescending(Function(item) item.FileSize).ThenBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).First()
        End Select
    End Function

    Private Shared Function SafeLastWriteUtc(filePath As String) As DateTime
        Try
            Return File.GetLastWriteTimeUtc(filePath)
        Catch
            Return DateTime.MaxValue
        End Try
    End Function

    ''' <summary>
    ''' Draws the image centered on a dark background and scaled to fit a width by height bitmap,
    ''' keeping its aspect ratio. A 1920x1080 image into 76x60 uses scale min(76/1920, 60/1080) =
    ''' 0.0396, so it is drawn 76 by 43 at x 0, y 8. Any failure returns Nothing.
    ''' </summary>
    Private Shared Function CreateThumbnail(filePath As String, width As Integer, height As Integer) As Image
        Try
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using sourceImage As Image = Image.FromStream(stream, False, False)
                    ' The caller owns the returned bitmap; grid rows release it through
                    ' DisposeThumbnailCell.
                    Dim thumbnail As New Bitmap(width, height)
                    Using canvas As Graphics = Graphics.FromImage(thumbnail)
                        canvas.Clear(Color.FromArgb(32, 32, 32))
                        canvas.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        Dim scale As Double = Math.Min(width / sourceImage.Width, height / sourceImage.Height)
                        ' Math.Max keeps each side at least one pixel for very thin images.
                        Dim drawWidth As Integer = Math.Max(1, CInt(sourceImage.Width * scale))
                        Dim drawHeight As Integer = Math.Max(1, CInt(sourceImage.Height * scale))
                        Dim x As Integer = (width - drawWidth) \ 2
                        Dim y As Integer = (height - drawHeight) \ 2
                        canvas.DrawImage(sourceImage, New Rectangle(x, y, drawWidth, drawHeight))
                    End Using
                    Return thumbnail
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Releases every row's thumbnail. It is called before the grid is cleared for a new scan and
    ''' when the form closes.
    ''' </summary>
    Private Sub DisposeGridThumbnails()
        For Each row As DataGridViewRow In _grid.Rows
            DisposeThumbnailCell(row)
        Next
    End Sub

    ''' <summary>
    ''' Does nothing for a row detached from its grid or for a grid without the Thumbnail column.
    ''' The cell is cleared before the image is disposed, so the cell no longer refers to it.
    ''' </summary>
    Private Shared Sub DisposeThumbnailCell(row As DataGridViewRow)
        If row Is Nothing OrElse row.DataGridView Is Nothing OrElse Not row.DataGridView.Columns.Contains("Thumbnail") Then
            Return
        End If
        Dim thumbnailImage As Image = TryCast(row.Cells("Thumbnail").Value, Image)
        row.Cells("Thumbnail").Value = Nothing
        thumbnailImage?.Dispose()
    End Sub

    ''' <summary>
    ''' Reapplies the current keep rule's choice to the Keep column of every group after the rule or
    ''' preferred format changes, then refreshes the summary. Remove ticks are left as they are.
    ''' When the grid is empty it skips everything, including the summary refresh.
    ''' </summary>
    Private Sub RefreshKeepMarks()
        If _grid.Rows.Count = 0 Then
            Return
        End If
        For Each group In _currentGroups
            Dim keepItem As ImageRecord = ChooseKeepItem(group)
            If keepItem IsNot Nothing Then
                For Each row As DataGridViewRow In _grid.Rows
                    Dim record As ImageRecord = TryCast(row.Tag, ImageRecord)
                    If record IsNot Nothing AndAlso record.GroupNumber = keepItem.GroupNumber Then
                        row.Cells("Keep").Value = String.Equals(record.FilePath, keepItem.FilePath, StringComparison.OrdinalIgnoreCase)
                    End If
                Next
            End If
        Next
        RefreshSummaryFromGroups()
    End Sub


    Private Sub UpdateLiveCounters(scanned As Integer, groups As Integer, duplicates As Integer, recoverableBytes As Long)
        _lblScanned.Text = scanned.ToString("N0") & Environment.NewLine & "Images scanned"
        _lblGroups.Text = groups.ToString("N0") & Environment.NewLine & "Duplicate groups"
        _lblDuplicates.Text = duplicates.ToString("N0") & Environment.NewLine & "Duplicate copies"
        _lblRecoverable.Text = FormatBytes(recoverableBytes) & Environment.NewLine & "Recoverable space"
    End Sub

    ''' <summary>
    ''' With any rows ticked for removal, the summary shows their count and total size, such as 3
    ''' selected | 4.5 MB. With none ticked, it falls back to the group summary.
    ''' </summary>
    Private Sub UpdateSelectedRecoverable()
        Dim marked As List(Of ImageRecord) = GetCheckedItems()
        Dim recoverable As Long = marked.Sum(Function(item) item.FileSize)
        If marked.Count > 0 Then
            _lblSummary.Text = marked.Count.ToString("N0") & " selected | " & FormatBytes(recoverable)
        Else
            RefreshSummaryFromGroups()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the summary and counters from _currentGroups. Recoverable space adds every file
    ''' except the current rule's pick in each group of two or more; sizes of 3, 2 and 1 MB under
    ''' Largest file give 3 MB. Keep ticks in the grid do not enter this total.
    ''' </summary>
    Private Sub RefreshSummaryFromGroups()
        Dim groupedCount As Integer = _currentGroups.Sum(Function(group) group.Count)
        Dim duplicateCount As Integer = _currentGroups.Sum(Function(group) Math.Max(0, group.Count - 1))
        Dim recoverable As Long = 0
        For Each group In _currentGroups
            If group.Count <= 1 Then
                Continue For
            End If
            Dim keepItem As ImageRecord = ChooseKeepItem(group)
            For Each row In group
                If keepItem Is Nothing OrElse Not String.Equals(row.FilePath, keepItem.FilePath, StringComparison.OrdinalIgnoreCase) Then
                    recoverable += row.FileSize
                End If
            Next
        Next
        _lblSummary.Text = $"{_currentGroups.Count:N0} groups | {groupedCount:N0} files"
        UpdateLiveCounters(_examinedImageFilePaths.Count, _currentGroups.Count, duplicateCount, recoverable)
    End Sub

    ''' <summary>
    ''' Copies stored settings into the controls. Saved folders that no longer exist are skipped,
    ''' and a null folder list is replaced with an empty one. It runs before WireEvents, so none of
    ''' these assignments save settings back.
    ''' </summary>
    Private Sub LoadSettingsIntoUi()
        _folders.Items.Clear()
        If _settings.ImageFolders Is Nothing Then
            _settings.ImageFolders = New List(Of String)()
        End If
        For Each folder In _settings.ImageFolders
            If Not String.IsNullOrWhiteSpace(folder) AndAlso Directory.Exists(folder) Then
                _folders.Items.Add(folder)
            End If
        Next
        _excludedFolders.Clear()
        If _settings.ExcludedFolders IsNot Nothing Then
            _excludedFolders.AddRange(_settings.ExcludedFolders)
        End If
        _chkSubfolders.Checked = _settings.IncludeSubfolders
        _rbSimilar.Checked = _settings.SimilarMode
        _rbExact.Checked = Not _settings.SimilarMode
        ' The stored percent is clamped to 80..100 first, because assigning a NumericUpDown Value
        ' outside its range throws; a stored 70 becomes 80.
        _numSimilarity.Value = Math.Max(_numSimilarity.Minimum, Math.Min(_numSimilarity.Maximum, CDec(_settings.SimilarityPercent)))
        _numSimilarity.Enabled = _rbSimilar.Checked
        ' Combo values are matched by their text, so a stored batch size of 10000 selects the item
        ' 10000.
        SelectComboValue(_batchSize, _settings.BatchSize)
        SelectComboValue(_keepRule, _settings.KeepRule)
        SelectComboValue(_preferredFormat, _settings.PreferredFormat)
    End Sub

    ''' <summary>
    ''' Selects the first item whose text equals the value's text, ignoring case. When nothing
    ''' matches, an existing selection is kept, and only an empty selection falls back to the first
    ''' item.
    ''' </summary>
    Private Shared Sub SelectComboValue(combo As ComboBox, value As Object)
        For i As Integer = 0 To combo.Items.Count - 1
            If String.Equals(Convert.ToString(combo.Items(i)), Convert.ToString(value), StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = i
                Return
            End If
        Next
        If combo.Items.Count > 0 AndAlso combo.SelectedIndex < 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole UI state to the settings object and saves it. It is called on most option
    ''' changes, so each save stores a complete snapshot rather than only the changed value.
    ''' </summary>
    Private Sub SaveUiSettings()
        If _settings Is Nothing Then
            Return
        End If
        _settings.ImageFolders = _folders.Items.Cast(Of Object)().Select(Function(item) Convert.ToString(item)).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
        _settings.ExcludedFolders = New List(Of String)(_excludedFolders)
        _settings.IncludeSubfolders = _chkSubfolders.Checked
        _settings.SimilarMode = _rbSimilar.Checked
        _settings.SimilarityPercent = Decimal.ToInt32(_numSimilarity.Value)
        Dim batchValue As Integer = ImageScanner.DefaultBatchSize
        ' TryParse sets the value to 0 when it fails, so the check below restores the default.
        Integer.TryParse(Convert.ToString(_batchSize.SelectedItem), batchValue)
        If batchValue <= 0 Then
            batchValue = ImageScanner.DefaultBatchSize
        End If
        _settings.BatchSize = batchValue
        _settings.KeepRule = Convert.ToString(_keepRule.SelectedItem)
        _settings.PreferredFormat = Convert.ToString(_preferredFormat.SelectedItem)
        SettingsService.SaveSettings(_settings)
    End Sub

    Private Function IsDarkMode() As Boolean
        Return String.Equals(_settings.Theme, "Dark", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The preview background is set again after theming, so the preview keeps its dark color
    ''' whatever the theme applies.
    ''' </summary>
    Private Sub ApplyCurrentTheme()
        ThemeService.ApplyTheme(Me, IsDarkMode())
        _preview.BackColor = Color.FromArgb(28, 28, 28)
    End Sub

    Private Sub ShowHistory()
        Using dialog As New ScanHistoryForm()
            ThemeService.ApplyTheme(dialog, IsDarkMode())
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ClearImageCache()
        _cache.Clear()
        MessageBox.Show(Me, "The image cache was cleared.", "ImageTwin", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub


    ''' <summary>
    ''' Opens the address with the default handler; failures are ignored.
    ''' </summary>
    Private Shared Sub OpenWeb(url As String)
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The version text comes from the assembly; if there is none, the name appears alone.
    ''' </summary>
    Private Sub ShowAbout()
        Dim version = GetType(ImageFinderForm).Assembly.GetName().Version
        MessageBox.Show(Me, "ImageTwin " & If(version Is Nothing, String.Empty, version.ToString()) & Environment.NewLine & "Smart Duplicate Image Finder for Windows", "About ImageTwin", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub ClearFolders()
        _folders.Items.Clear()
        SaveUiSettings()
    End Sub

    ''' <summary>
    ''' The similarity box is editable only in similar mode.
    ''' </summary>
    Private Sub SimilarityModeChanged()
        _numSimilarity.Enabled = _rbSimilar.Checked
        SaveUiSettings()
    End Sub

    ''' <summary>
    ''' Saves first, then re-marks the keep rows under the new rule.
    ''' </summary>
    Private Sub KeepRuleChanged()
        SaveUiSettings()
        RefreshKeepMarks()
    End Sub

    Private Sub PreferredFormatChanged()
        SaveUiSettings()
        RefreshKeepMarks()
    End Sub


    ''' <summary>
    ''' In this Async Sub handler, each Await resumes on the UI thread, so the status label and
    ''' message boxes are used directly. The flow is: check the manifest, ask, download, start the
    ''' installer and close the form. A null manifest means no newer version. An empty installer
    ''' path is turned into an exception, so it reaches the same error message as download failures,
    ''' and the Finally resets the status on every path.
    ''' </summary>
    Private Async Sub CheckForUpdatesClicked(sender As Object, e As EventArgs)
        ' When no usable manifest address is configured, the user gets setup instructions instead
        ' of a network request.
        If String.IsNullOrWhiteSpace(_settings.UpdateManifestUrl) OrElse _settings.UpdateManifestUrl.IndexOf("example.com", StringComparison.OrdinalIgnoreCase) >= 0 Then
            MessageBox.Show(Me, "Set your real update manifest URL in %LocalAppData%\ImageTwin\settings.json before publishing updates.", "ImageTwin Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            _lblStatus.Text = "Checking for updates..."
            Dim manifest As UpdateManifest = Await UpdateService.CheckAsync(_settings.UpdateManifestUrl)
            If manifest Is Nothing Then
                MessageBox.Show(Me, "You already have the latest version.", "ImageTwin Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim answer As DialogResult = MessageBox.Show(Me, "ImageTwin " & manifest.Version & " is available. Download and install it now?", "Update available", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            If answer <> DialogResult.Yes Then
                Return
            End If

            _lblStatus.Text = "Downloading update..."
            Dim installerPath As String = Await UpdateService.DownloadInstallerAsync(manifest.InstallerUrl)
            If String.IsNullOrWhiteSpace(installerPath) Then
                Throw New InvalidOperationException("The update installer could not be downloaded.")
            End If

            UpdateService.LaunchInstaller(installerPath)
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Update error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _lblStatus.Text = "Ready"
        End Try
    End Sub

    ''' <summary>
    ''' Stops a running scan, releases the pause controller, saves settings and cache, and frees the
    ''' preview and thumbnail images. Closing does not wait for the background task to finish.
    ''' </summary>
    Private Sub ImageFinderFormClosing(sender As Object, e As FormClosingEventArgs)
        If _cancelSource IsNot Nothing Then
            _cancelSource.Cancel()
        End If
        _pauseController.Resume()
        SaveUiSettings()
        _cache.Save()
        ClearPreview()
        DisposeGridThumbnails()
    End Sub

    ''' <summary>
    ''' Runs one batch of a round, where a round covers the chosen folders across several batches.
    ''' Paths examined in earlier batches are kept in _examinedImageFilePaths and given to the
    ''' scanner as a snapshot. After a result reports ReachedEnd, the next click asks whether to
    ''' clear that set and begin a new round.
    ''' </summary>
    Private Async Sub ScanClicked(sender As Object, e As EventArgs)
        If _folders.Items.Count = 0 Then
            MessageBox.Show(Me, "Add at least one folder to scan.", "Duplicate Image Finder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If _imageRoundReachedEnd Then
            If MessageBox.Show(Me, "The complete image collection was reached." & Environment.NewLine & Environment.NewLine & "Start a new round again from the beginning?", "Start new image round", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
            _examinedImageFilePaths.Clear()
            _imageRoundReachedEnd = False
        End If

        ' Clears the previous batch's preview, thumbnails, rows and groups, and releases any
        ' leftover pause state.
        ClearPreview()
        DisposeGridThumbnails()
        _grid.Rows.Clear()
        _currentGroups.Clear()
        _pauseController.Resume()
        _btnPause.Text = "Pause"
        SetScanningState(True)
        SaveUiSettings()
        _cancelSource = New CancellationTokenSource()

        Dim batchSize As Integer = ImageScanner.DefaultBatchSize
        ' TryParse sets the value to 0 when parsing fails, and the check below then restores the
        ' default.
        Integer.TryParse(Convert.ToString(_batchSize.SelectedItem), batchSize)
        If batchSize <= 0 Then
            batchSize = ImageScanner.DefaultBatchSize
        End If

        ' Everything the background task needs is copied into locals here, so it does not read
        ' controls from another thread.
        Dim folders As List(Of String) = _folders.Items.Cast(Of Object)().Select(Function(item) Convert.ToString(item)).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
        ' The snapshot lets the UI thread keep sole use of _examinedImageFilePaths while the scan
        ' reads its own copy.
        Dim examinedSnapshot As New HashSet(Of String)(_examinedImageFilePaths, StringComparer.OrdinalIgnoreCase)
        Dim subfolders As Boolean = _chkSubfolders.Checked
        Dim similar As Boolean = _rbSimilar.Checked
        Dim similarityThreshold As Integer = Decimal.ToInt32(_numSimilarity.Value)
        ' Progress is created on the UI thread, so the UpdateProgress calls reported by the
        ' scanner run back on that thread.
        Dim progress As New Progress(Of ScanProgress)(AddressOf UpdateProgress)
        _lblStatus.Text = "Loading the next selected batch unprocessed images..."
        _lblSummary.Text = "One image batch only"

        Try
            ' Task.Run moves the scan off the UI thread, and Await returns here on the UI thread
            ' with the batch result.
            Dim result As ScanResult = Await Task.Run(Function() ImageScanner.ScanBatch(folders, subfolders, similar, similarityThreshold, examinedSnapshot, batchSize, progress, _cancelSource.Token, _excludedFolders, _pauseController, _cache))
            ' Examined paths are merged only after a batch completes, so a cancelled or failed
            ' batch leaves the round's record unchanged.
            For Each processedPath In result.ExaminedFilePaths
                _examinedImageFilePaths.Add(processedPath)
            Next
            _imageRoundReachedEnd = result.ReachedEnd
            ' The result's groups replace the old ones. The recoverable total below uses the same
            ' per-group rule pick as RefreshSummaryFromGroups.
            _currentGroups = result.DuplicateGroups
            PopulateGrid()
            _btnDeletePermanent.Enabled = _grid.Rows.Count > 0
            Dim groupedCount As Integer = _currentGroups.Sum(Function(group) group.Count)
            Dim duplicateCount As Integer = _currentGroups.Sum(Function(group) Math.Max(0, group.Count - 1))
            Dim recoverable As Long = 0
            For Each group In _currentGroups
                Dim keepItem As ImageRecord = ChooseKeepItem(group)
                For Each row In group
                    If keepItem Is Nothing OrElse Not String.Equals(row.FilePath, keepItem.FilePath, StringComparison.OrdinalIgnoreCase) Then
                        recoverable += row.FileSize
                    End If
                Next
            Next
            ' Here the scanned counter shows this batch's count, whereas later updates through
            ' RemoveMissingRows or RefreshSummaryFromGroups show the round total from
            ' _examinedImageFilePaths.
            UpdateLiveCounters(result.ImageFilesScanned, _currentGroups.Count, duplicateCount, recoverable)
            _lblSummary.Text = $"{_currentGroups.Count} groups | {groupedCount} files"
            ' Each completed batch adds one history entry, including batches that found no images.
            ScanHistoryService.Add(New ScanHistoryEntry() With {
                .ScanDate = DateTime.Now,
                .Mode = If(similar, "Similar", "Exact"),
                .ImagesScanned = result.ImageFilesScanned,
                .DuplicateGroups = _currentGroups.Count,
                .DuplicateFiles = duplicateCount,
                .RecoverableBytes = recoverable
            })
            ' No images scanned means the round is used up. Otherwise the status reports the batch
            ' totals, and the final batch gets an extra sentence.
            If result.ImageFilesScanned = 0 Then
                _lblStatus.Text = "No more unprocessed images. This image round is finished."
            ElseIf _currentGroups.Count > 0 Then
                _lblStatus.Text = $"Batch finished. Images checked: {result.ImageFilesScanned:N0}; " &
                                  $"duplicate copies: {duplicateCount:N0}; " &
                                  $"recoverable: {FormatBytes(recoverable)}. " &
                                  "Review/recycle them, then click 'Scan next batch'."
            Else
                _lblStatus.Text = $"Batch finished. Images checked: {result.ImageFilesScanned:N0}; " &
                                  "no duplicates in this batch. Click 'Scan next batch'."
            End If
            If result.ReachedEnd Then
                _lblStatus.Text &= " This was the final image batch of this round."
            End If
            _progress.Value = 100
        Catch ex As OperationCanceledException
            _lblStatus.Text = "Scan cancelled. This batch was not added to the completed set."
            _progress.Value = 0
        Catch ex As Exception
            _lblStatus.Text = "Scan failed."
            MessageBox.Show(Me, ex.Message, "Scan error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _cancelSource?.Dispose()
            _cancelSource = Nothing
            _pauseController.Resume()
            _btnPause.Text = "Pause"
            _cache.Save()
            SetScanningState(False)
        End Try
    End Sub

End Class
