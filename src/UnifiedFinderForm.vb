' Scans the chosen folders in batches for duplicate documents, images and videos, lists each
' duplicate group in a grid with Keep and Remove check boxes, and then moves, recycles or
' permanently deletes the files marked for removal. A scan runs each selected type in turn on a
' worker task and remembers where it stopped: a start index for documents, and sets of examined
' paths for images and videos. It appends the new groups to the grid, so repeated clicks walk
' through large folders one batch at a time. Each grid row carries a DuplicateRow in its Tag, and
' the check-box handlers keep those objects and the cells in step while leaving at least one
' unmarked file per group. UpdateStats and UpdateActionState run after changes to refresh the
' counters and to enable only the actions that fit the current state. Settings are loaded in the
' constructor and written back after each completed scan and when the window closes.
Imports System.IO
Imports System.Threading

Partial Public NotInheritable Class UnifiedFinderForm

    ''' <summary>
    ''' One result file as shown in the grid. The instance is stored in its grid row's Tag. Remove
    ''' and Keep mirror that row's two check-box cells: SyncRowsFromGrid copies them back from the
    ''' cells, and SetKeepForGroup writes cell and property together. Rows that share a GroupKey
    ''' form one duplicate group.
    ''' </summary>
    Private NotInheritable Class DuplicateRow
        Public Property Remove As Boolean
        Public Property Keep As Boolean
        ''' <summary>
        ''' "Document", "Video" or "Image". AddRows chooses its keep rule from this value, and the
        ''' preview, Compare and CompareClicked act only on "Image".
        ''' </summary>
        Public Property Kind As String = String.Empty
        ''' <summary>
        ''' Built as prefix, scan number and the scanner's group number, for example "IMG-3-7". It
        ''' is always compared ordinally, so keys that differ only in case are different groups.
        ''' </summary>
        Public Property GroupKey As String = String.Empty
        Public Property FilePath As String = String.Empty
        Public Property FileName As String = String.Empty
        Public Property Extension As String = String.Empty
        Public Property SizeBytes As Long
        Public Property Modified As DateTime
        ''' <summary>
        ''' Holds the upper-case extension for documents and videos and the dimensions text for
        ''' images. AddRows and CompareClicked parse the image form as width and height.
        ''' </summary>
        Public Property Details As String = String.Empty
    End Class

    ''' <summary>
    ''' Loaded once in the constructor. SaveSettings and the exclusions dialog change it in place
    ''' before writing it out.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' Paths the image scanner has already returned. Each batch receives the set so it can skip
    ''' those files, and the set grows after every batch. Only ResetScanState clears it. The
    ''' case-insensitive comparer counts a path once even when its letter case differs.
    ''' </summary>
    Private ReadOnly _imageExamined As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Same role as the image set, but for the video scanner.
    ''' </summary>
    Private ReadOnly _videoExamined As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Index where the next document batch starts. It is taken from the previous result's
    ''' EndIndexExclusive and reset to zero by ResetScanState.
    ''' </summary>
    Private _documentStartIndex As Long
    ''' <summary>
    ''' True when the last scan reported the end for every selected type. The next Scan click then
    ''' offers to start over instead of scanning an empty batch.
    ''' </summary>
    Private _allSelectedReachedEnd As Boolean
    ''' <summary>
    ''' Non-null only while ScanClicked runs. The Cancel button and form closing signal it, and
    ''' ScanClicked's Finally disposes it and sets it back to Nothing.
    ''' </summary>
    Private _cancelSource As CancellationTokenSource
    ''' <summary>
    ''' Shared with every scanner call. PauseClicked toggles it, and ScanClicked resumes it before
    ''' each scan.
    ''' </summary>
    Private _pauseController As New PauseController()
    ''' <summary>
    ''' Set for the whole of ScanClicked. It blocks a second scan and locks folder editing, and
    ''' UpdateActionState reads it to disable most controls.
    ''' </summary>
    Private _isScanning As Boolean
    ''' <summary>
    ''' Only tracks which way the Pause button toggles next.
    ''' </summary>
    Private _isPaused As Boolean
    ''' <summary>
    ''' Set while a check-box change is applied. Mono raises CellValueChanged even when a cell is
    ''' given the value it already has, so the writes below must not re-enter the handler.
    ''' </summary>
    Private _applyingChecks As Boolean
    ''' <summary>
    ''' Passed to the image scanner and saved together with the settings.
    ''' </summary>
    Private _imageCache As ImageCacheService
    ''' <summary>
    ''' Incremented at the start of each scan and embedded in group keys, so groups from different
    ''' batches stay apart even when their group numbers repeat. ResetScanState sets it back to
    ''' zero.
    ''' </summary>
    Private _scanNumber As Integer
    ''' <summary>
    ''' Shared colour palette for buttons, stat strips and backgrounds.
    ''' </summary>
    Private Shared ReadOnly AccentBlue As Color = Color.FromArgb(36, 123, 255)
    Private Shared ReadOnly AccentCyan As Color = Color.FromArgb(37, 197, 218)
    Private Shared ReadOnly AccentGreen As Color = Color.FromArgb(54, 190, 126)
    Private Shared ReadOnly AccentOrange As Color = Color.FromArgb(255, 166, 48)
    Private Shared ReadOnly AccentPurple As Color = Color.FromArgb(130, 91, 245)
    Private Shared ReadOnly Surface As Color = Color.FromArgb(248, 250, 253)
    Private Shared ReadOnly Card As Color = Color.White
    Private Shared ReadOnly Ink As Color = Color.FromArgb(31, 42, 55)
    Private Shared ReadOnly Muted As Color = Color.FromArgb(100, 116, 139)

    ''' <summary>
    ''' Settings must be loaded before RestoreSettings uses them, and the controls must be built and
    ''' wired first. UpdateActionState comes last so the Scan button reflects the restored folder
    ''' list.
    ''' </summary>
    Public Sub New(Optional initialFolder As String = Nothing)
        Text = "ImageTwin — Smart Duplicate Finder"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1120, 720)
        BackColor = Surface
        Font = New Font("Segoe UI", 9.5F)
        AllowDrop = True
        DoubleBuffered = True
        _settings = SettingsService.LoadSettings()
        _imageCache = New ImageCacheService()
        BuildMenu()
        BuildUi()
        ConfigureGrid()
        WireEvents()
        RestoreSettings(initialFolder)
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Builds the File, Tools and Help menus. Several entries reuse handlers that the buttons also
    ''' use.
    ''' </summary>
    Private Sub BuildMenu()
        Dim menu As New MenuStrip() With {.BackColor = Color.White, .ForeColor = Ink}

        Dim fileMenu As New ToolStripMenuItem("File")
        Dim addFolder As New ToolStripMenuItem("Add folder...")
        Dim exportItem As New ToolStripMenuItem("Export duplicate report...")
        Dim exitItem As New ToolStripMenuItem("Exit")
        fileMenu.DropDownItems.Add(addFolder)
        fileMenu.DropDownItems.Add(exportItem)
        fileMenu.DropDownItems.Add(New ToolStripSeparator())
        fileMenu.DropDownItems.Add(exitItem)

        Dim tools As New ToolStripMenuItem("Tools")
        Dim exclusions As New ToolStripMenuItem("Excluded folders...")
        Dim history As New ToolStripMenuItem("Scan history")
        Dim resetItem As New ToolStripMenuItem("Start a fresh scan")
        tools.DropDownItems.Add(exclusions)
        tools.DropDownItems.Add(history)
        tools.DropDownItems.Add(New ToolStripSeparator())
        tools.DropDownItems.Add(resetItem)

        Dim help As New ToolStripMenuItem("Help")
        Dim check As New ToolStripMenuItem("Check for updates")
        Dim changelog As New ToolStripMenuItem("What's new")
        Dim guide As New ToolStripMenuItem("User guide")
        Dim support As New ToolStripMenuItem("Report a problem")
        Dim about As New ToolStripMenuItem("About ImageTwin")
        help.DropDownItems.Add(check)
        help.DropDownItems.Add(changelog)
        help.DropDownItems.Add(guide)
        help.DropDownItems.Add(support)
        help.DropDownItems.Add(New ToolStripSeparator())
        help.DropDownItems.Add(about)

        menu.Items.Add(fileMenu)
        menu.Items.Add(tools)
        menu.Items.Add(help)
        MainMenuStrip = menu
        Controls.Add(menu)

        ' The menu and the "+ Add" button share this handler. That is why AddFolderClicked checks
        ' _isScanning itself: a disabled button does not stop the menu.
        AddHandler addFolder.Click, AddressOf AddFolderClicked
        AddHandler exportItem.Click, AddressOf ExportClicked
        AddHandler exitItem.Click, Sub() Close()
        AddHandler exclusions.Click, AddressOf ShowExclusions
        AddHandler history.Click, AddressOf ShowHistory
        ' Has no effect while a scan is running, because ResetScanState returns early when
        ' _isScanning is set.
        AddHandler resetItem.Click, Sub() ResetScanState()
        AddHandler check.Click, AddressOf CheckForUpdatesClicked
        ' The changelog address is derived from the configured update URL by replacing its file
        ' name. If that name is absent, String.Replace leaves the URL unchanged.
        AddHandler changelog.Click, Sub() OpenWeb(_settings.UpdateManifestUrl.Replace("update.json", "../changelog.html"))
        AddHandler guide.Click, Sub() OpenWeb("https://example.com/user-guide.html")
        AddHandler support.Click, Sub() OpenWeb("https://example.com/support.html")
        AddHandler about.Click, Sub()
                                    MessageBox.Show(Me,
                                                    "ImageTwin 2.1.1" & Environment.NewLine &
                                                    "Smart duplicate finder for documents, images and videos." & Environment.NewLine &
                                                    Environment.NewLine &
                                                    "Safe keep-one protection • Batch scanning • Recycle Bin",
                                                    "About ImageTwin",
                                                    MessageBoxButtons.OK,
                                                    MessageBoxIcon.Information)
                                End Sub
    End Sub

    ''' <summary>
    ''' Stacks six rows: header, setup card, stats, progress, results and action bar. Only the
    ''' results row stretches, at 100 percent; the others have fixed pixel heights.
    ''' </summary>
    Private Sub BuildUi()
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(16),
            .BackColor = Surface
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 224.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        Controls.Add(root)

        root.Controls.Add(BuildHeader(), 0, 0)
        root.Controls.Add(BuildSetupCard(), 0, 1)
        root.Controls.Add(BuildStatsRow(), 0, 2)
        root.Controls.Add(BuildProgressRow(), 0, 3)
        root.Controls.Add(BuildResultsArea(), 0, 4)
        root.Controls.Add(BuildActionBar(), 0, 5)
    End Sub

    Private Function BuildHeader() As Control
        Dim header As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Surface}
        Dim title As New Label() With {
            .Text = "ImageTwin",
            .Font = New Font("Segoe UI", 22.0F, FontStyle.Bold),
            .ForeColor = Ink,
            .AutoSize = True,
            .Location = New Point(2, 3)
        }
        Dim subtitle As New Label() With {
            .Text = "Find duplicate documents, images and videos — safely and beautifully.",
            .Font = New Font("Segoe UI", 10.5F),
            .ForeColor = Muted,
            .AutoSize = True,
            .Location = New Point(5, 40)
        }
        header.Controls.Add(title)
        header.Controls.Add(subtitle)
        Return header
    End Function

    ''' <summary>
    ''' A white card holding four columns in a 46/18/18/18 percent split: folders, types, detection
    ''' and scan. PaintCardBorder draws its outline.
    ''' </summary>
    Private Function BuildSetupCard() As Control
        Dim cardPanel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Card, .Padding = New Padding(14)}
        AddHandler cardPanel.Paint, AddressOf PaintCardBorder

        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.0F))
        cardPanel.Controls.Add(grid)

        grid.Controls.Add(BuildFolderPanel(), 0, 0)
        grid.Controls.Add(BuildTypePanel(), 1, 0)
        grid.Controls.Add(BuildDetectionPanel(), 2, 0)
        grid.Controls.Add(BuildScanPanel(), 3, 0)
        Return cardPanel
    End Function

    ''' <summary>
    ''' The _folders list filled here is the source of folders for every scan and for the saved
    ''' settings.
    ''' </summary>
    Private Function BuildFolderPanel() As Control
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .Padding = New Padding(0, 0, 14, 0)}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 142.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))

        Dim title As New Label() With {
            .Text = "📁  Folders to scan",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Ink,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        panel.Controls.Add(title, 0, 0)
        panel.SetColumnSpan(title, 2)

        _folders.Dock = DockStyle.Fill
        _folders.BorderStyle = BorderStyle.FixedSingle
        _folders.HorizontalScrollbar = True
        _folders.BackColor = Color.White
        panel.Controls.Add(_folders, 0, 1)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(8, 0, 0, 0)}
        StyleButton(_btnChoose, "Choose Folder", AccentBlue, Color.White)
        StyleButton(_btnAddFolder, "+ Add", Color.FromArgb(229, 238, 255), AccentBlue)
        StyleButton(_btnRemoveFolder, "Remove", Color.FromArgb(245, 247, 250), Ink)
        _btnChoose.Width = 106
        _btnAddFolder.Width = 106
        _btnRemoveFolder.Width = 106

        buttons.Controls.Add(_btnChoose)
        buttons.Controls.Add(_btnAddFolder)
        buttons.Controls.Add(_btnRemoveFolder)
        panel.Controls.Add(buttons, 1, 1)

        ' Defaults to checked, but RestoreSettings overwrites it with the saved value.
        _chkSubfolders.Text = "Include subfolders"
        _chkSubfolders.Checked = True
        _chkSubfolders.AutoSize = True
        _chkSubfolders.ForeColor = Ink
        panel.Controls.Add(_chkSubfolders, 0, 2)

        Return panel
    End Function

    Private Function BuildTypePanel() As Control
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .Padding = New Padding(14, 0, 14, 0)}
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim title As New Label() With {
            .Text = "✓  File types",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Ink,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        panel.Controls.Add(title, 0, 0)

        _types.Dock = DockStyle.Fill
        _types.CheckOnClick = True
        _types.BorderStyle = BorderStyle.None
        _types.BackColor = Color.White
        _types.ForeColor = Ink
        _types.Font = New Font("Segoe UI", 10.0F)
        ' These texts must match the strings ScanClicked compares ordinally and the names stored
        ' in settings. Renaming one would silently skip that type.
        _types.Items.Add("Documents")
        _types.Items.Add("Images")
        _types.Items.Add("Videos")
        panel.Controls.Add(_types, 0, 1)

        Return panel
    End Function

    Private Function BuildDetectionPanel() As Control
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 5, .Padding = New Padding(14, 0, 14, 0)}
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        panel.Controls.Add(New Label() With {
            .Text = "🔎  Detection",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Ink,
            .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)

        _rbExact.Text = "Exact duplicates"
        _rbExact.Checked = True
        _rbExact.AutoSize = True
        _rbSimilar.Text = "Exact + similar images"
        _rbSimilar.AutoSize = True
        panel.Controls.Add(_rbExact, 0, 1)
        panel.Controls.Add(_rbSimilar, 0, 2)

        Dim similarityRow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .FlowDirection = FlowDirection.LeftToRight}
        similarityRow.Controls.Add(New Label() With {.Text = "Similarity", .AutoSize = True, .Margin = New Padding(0, 5, 6, 0), .ForeColor = Muted})
        ' Similarity is limited to 90–100 percent. RestoreSettings clamps the stored value into
        ' this range before assigning it.
        _similarity.Minimum = 90
        _similarity.Maximum = 100
        _similarity.Value = 95
        _similarity.Width = 58
        similarityRow.Controls.Add(_similarity)
        similarityRow.Controls.Add(New Label() With {.Text = "%", .AutoSize = True, .Margin = New Padding(3, 5, 0, 0), .ForeColor = Muted})
        panel.Controls.Add(similarityRow, 0, 3)

        Return panel
    End Function

    Private Function BuildScanPanel() As Control
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 5, .Padding = New Padding(14, 0, 0, 0)}
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        panel.Controls.Add(New Label() With {
            .Text = "⚡  Scan",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Ink,
            .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)

        _batchSize.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are strings, so RestoreSettings matches the saved size by its string form and
        ' GetBatchSize parses the selected text.
        _batchSize.Items.AddRange(New Object() {"1000", "2500", "5000", "10000", "15000", "20000"})
        _batchSize.SelectedItem = "5000"
        _batchSize.Dock = DockStyle.Top
        panel.Controls.Add(_batchSize, 0, 1)

        StyleButton(_btnScan, "Start / Next Batch", AccentGreen, Color.White)
        _btnScan.Dock = DockStyle.Top
        _btnScan.Height = 36
        panel.Controls.Add(_btnScan, 0, 2)

        Dim buttonRow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .FlowDirection = FlowDirection.LeftToRight}
        StyleButton(_btnPause, "Pause", Color.FromArgb(255, 244, 223), Color.FromArgb(180, 104, 0))
        StyleButton(_btnCancel, "Cancel", Color.FromArgb(255, 235, 238), Color.FromArgb(196, 55, 73))
        _btnPause.Width = 75
        _btnCancel.Width = 75
        buttonRow.Controls.Add(_btnPause)
        buttonRow.Controls.Add(_btnCancel)
        panel.Controls.Add(buttonRow, 0, 3)

        Return panel
    End Function

    Private Function BuildStatsRow() As Control
        Dim row As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .Padding = New Padding(0, 10, 0, 6)}
        For i As Integer = 0 To 3
            row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next

        row.Controls.Add(BuildStatCard(_lblScanned, "FILES SCANNED", AccentBlue), 0, 0)
        row.Controls.Add(BuildStatCard(_lblGroups, "DUPLICATE GROUPS", AccentPurple), 1, 0)
        row.Controls.Add(BuildStatCard(_lblCopies, "DUPLICATE COPIES", AccentOrange), 2, 0)
        row.Controls.Add(BuildStatCard(_lblSpace, "RECOVERABLE SPACE", AccentGreen), 3, 0)
        Return row
    End Function

    ''' <summary>
    ''' Builds one statistic tile and styles the passed-in label so the caller's field keeps
    ''' pointing at the live value label. The fill caption is added first and the strip last because
    ''' docking lays out later-added controls first. That way the strip takes the full left edge and
    ''' the caption fills what remains.
    ''' </summary>
    Private Function BuildStatCard(valueLabel As Label, caption As String, accent As Color) As Control
        Dim cardPanel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Card, .Margin = New Padding(5, 0, 5, 0)}
        Dim strip As New Panel() With {.Dock = DockStyle.Left, .Width = 5, .BackColor = accent}

        ' UpdateStats replaces this text.
        valueLabel.Text = "0"
        valueLabel.Dock = DockStyle.Top
        valueLabel.Height = 33
        valueLabel.Padding = New Padding(14, 4, 0, 0)
        valueLabel.Font = New Font("Segoe UI", 15.0F, FontStyle.Bold)
        valueLabel.ForeColor = Ink

        Dim captionLabel As New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(15, 0, 0, 5),
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
            .ForeColor = Muted,
            .TextAlign = ContentAlignment.TopLeft
        }

        cardPanel.Controls.Add(captionLabel)
        cardPanel.Controls.Add(valueLabel)
        cardPanel.Controls.Add(strip)
        Return cardPanel
    End Function

    Private Function BuildProgressRow() As Control
        Dim row As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .Padding = New Padding(3, 6, 3, 4)}
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 27.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15.0F))

        _status.Text = "Ready — choose folders and file types to begin"
        _status.ForeColor = Ink
        _status.Dock = DockStyle.Fill
        _status.TextAlign = ContentAlignment.MiddleLeft

        _progress.Dock = DockStyle.Fill
        _progress.Margin = New Padding(12, 9, 12, 9)

        _batchStatus.Text = "No scan yet"
        _batchStatus.ForeColor = Muted
        _batchStatus.Dock = DockStyle.Fill
        _batchStatus.TextAlign = ContentAlignment.MiddleRight

        row.Controls.Add(_status, 0, 0)
        row.Controls.Add(_progress, 1, 0)
        row.Controls.Add(_batchStatus, 2, 0)
        Return row
    End Function

    Private Function BuildResultsArea() As Control
        ' On resize, wide layouts give the grid about 68 percent and keep at least 330 pixels for
        ' the preview, never less than 450 for the grid. At width 1200: 0.68×1200=816,
        ' 1200−330=870, so the splitter sits at 816. At width 1000: 680 against 670 gives 670. At
        ' 900 or below the splitter is left where it is.
        Dim resultsSplit As New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical, .BackColor = Surface, .SplitterWidth = 7}
        AddHandler resultsSplit.Resize, Sub(sender, e)
                                            Dim resized = DirectCast(sender, SplitContainer)
                                            If resized.ClientSize.Width > 900 Then resized.SplitterDistance = Math.Max(450, Math.Min(CInt(resized.ClientSize.Width * 0.68), Math.Max(450, resized.ClientSize.Width - 330)))
                                        End Sub

        Dim gridPanel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Card, .Padding = New Padding(8)}
        gridPanel.Controls.Add(_grid)
        resultsSplit.Panel1.Controls.Add(gridPanel)

        ' The preview column holds a title, the image, the details text, the decision buttons and
        ' a hint. Only the image row stretches.
        Dim preview As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Card, .Padding = New Padding(14), .RowCount = 5}
        preview.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        preview.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        preview.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        preview.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        preview.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))

        _previewTitle.Text = "Preview & review"
        _previewTitle.Dock = DockStyle.Fill
        _previewTitle.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        _previewTitle.ForeColor = Ink
        preview.Controls.Add(_previewTitle, 0, 0)

        _preview.Dock = DockStyle.Fill
        _preview.SizeMode = PictureBoxSizeMode.Zoom
        _preview.BackColor = Color.FromArgb(242, 245, 249)
        preview.Controls.Add(_preview, 0, 1)

        _previewDetails.Text = "Select a duplicate to inspect it."
        _previewDetails.Dock = DockStyle.Fill
        _previewDetails.ForeColor = Muted
        _previewDetails.TextAlign = ContentAlignment.MiddleLeft
        preview.Controls.Add(_previewDetails, 0, 2)

        ' Decision buttons act on the current grid row and are enabled only when one exists.
        Dim decisions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .FlowDirection = FlowDirection.LeftToRight}
        StyleButton(_btnOpen, "Open", Color.FromArgb(232, 241, 255), AccentBlue)
        StyleButton(_btnLocation, "Location", Color.FromArgb(232, 241, 255), AccentBlue)
        StyleButton(_btnCompare, "Compare", Color.FromArgb(239, 234, 255), AccentPurple)
        StyleButton(_btnKeep, "Keep this one", Color.FromArgb(228, 248, 238), Color.FromArgb(29, 135, 85))
        decisions.Controls.Add(_btnOpen)
        decisions.Controls.Add(_btnLocation)
        decisions.Controls.Add(_btnCompare)
        decisions.Controls.Add(_btnKeep)
        preview.Controls.Add(decisions, 0, 3)

        Dim hint As New Label() With {
            .Text = "Tip: Keep one file in every group. ImageTwin prevents accidental deletion of an entire duplicate group.",
            .Dock = DockStyle.Fill,
            .ForeColor = Muted,
            .Font = New Font("Segoe UI", 8.5F),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        preview.Controls.Add(hint, 0, 4)
        resultsSplit.Panel2.Controls.Add(preview)
        Return resultsSplit
    End Function

    Private Function BuildActionBar() As Control
        ' The bar wraps and scrolls so all seven action buttons stay reachable on narrow windows.
        Dim bar As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .Padding = New Padding(2, 9, 2, 2)}
        bar.AutoScroll = True

        StyleButton(_btnAutoSelect, "Auto-select duplicates", Color.FromArgb(232, 241, 255), AccentBlue)
        StyleButton(_btnClear, "Clear selection", Color.FromArgb(245, 247, 250), Ink)
        StyleButton(_btnIgnoreGroup, "Ignore group", Color.FromArgb(245, 247, 250), Ink)
        StyleButton(_btnExport, "Export CSV", Color.FromArgb(239, 234, 255), AccentPurple)
        StyleButton(_btnMove, "Move selected", Color.FromArgb(255, 244, 223), Color.FromArgb(180, 104, 0))
        StyleButton(_btnRecycle, "Recycle selected", Color.FromArgb(228, 248, 238), Color.FromArgb(29, 135, 85))
        StyleButton(_btnDelete, "Delete permanently", Color.FromArgb(255, 235, 238), Color.FromArgb(196, 55, 73))

        For Each actionButton In New Button() {_btnAutoSelect, _btnClear, _btnIgnoreGroup, _btnExport, _btnMove, _btnRecycle, _btnDelete}
            actionButton.Height = 34
            bar.Controls.Add(actionButton)
        Next

        Return bar
    End Function

    ''' <summary>
    ''' Shared flat look for all buttons. AutoSize with GrowAndShrink fits the button to its text,
    ''' and MinimumSize keeps short labels at least 70×30.
    ''' </summary>
    Private Shared Sub StyleButton(target As Button, buttonText As String, back As Color, fore As Color)
        target.Text = buttonText
        target.AutoSize = True
        target.AutoSizeMode = AutoSizeMode.GrowAndShrink
        target.Padding = New Padding(12, 4, 12, 4)
        target.FlatStyle = FlatStyle.Flat
        target.FlatAppearance.BorderSize = 0
        target.BackColor = back
        target.ForeColor = fore
        target.Cursor = Cursors.Hand
        target.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        target.Margin = New Padding(4, 2, 4, 2)
        target.MinimumSize = New Size(70, 30)
    End Sub

    ''' <summary>
    ''' Draws a one-pixel outline. Width and height are reduced by one so the right and bottom edges
    ''' fall inside the control, and Math.Max avoids a negative rectangle when the panel has
    ''' collapsed to zero size.
    ''' </summary>
    Private Shared Sub PaintCardBorder(sender As Object, e As PaintEventArgs)
        Dim c = DirectCast(sender, Control)
        Using borderPen As New Pen(Color.FromArgb(225, 231, 239))
            e.Graphics.DrawRectangle(borderPen, 0, 0, Math.Max(0, c.Width - 1), Math.Max(0, c.Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Columns are added by hand with fixed names because AutoGenerateColumns is off. AddGridRow
    ''' passes its values in exactly this column order, and the handlers look cells up by the names
    ''' "Remove" and "Keep".
    ''' </summary>
    Private Sub ConfigureGrid()
        _grid.Dock = DockStyle.Fill
        _grid.BackgroundColor = Color.White
        _grid.BorderStyle = BorderStyle.None
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        _grid.AllowUserToResizeRows = False
        _grid.AutoGenerateColumns = False
        _grid.MultiSelect = False
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.RowHeadersVisible = False
        _grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        _grid.RowTemplate.Height = 42
        _grid.EnableHeadersVisualStyles = False
        _grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(237, 242, 249)
        _grid.ColumnHeadersDefaultCellStyle.ForeColor = Ink
        _grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        _grid.ColumnHeadersHeight = 38
        _grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(224, 236, 255)
        _grid.DefaultCellStyle.SelectionForeColor = Ink
        _grid.DefaultCellStyle.ForeColor = Ink
        _grid.GridColor = Color.FromArgb(235, 239, 245)

        ' The two check-box columns the user edits. Their values are mirrored into each row's
        ' DuplicateRow.
        _grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Remove", .HeaderText = "Remove", .Width = 62})
        _grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Keep", .HeaderText = "Keep", .Width = 52})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Kind", .HeaderText = "Type", .Width = 86, .SortMode = DataGridViewColumnSortMode.Automatic})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Group", .HeaderText = "Group", .Width = 72, .SortMode = DataGridViewColumnSortMode.Automatic})
        ' File and Folder share the width left over by the fixed columns in a 36:44 ratio.
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "File", .HeaderText = "File name", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .FillWeight = 36.0F, .SortMode = DataGridViewColumnSortMode.Automatic})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Size", .HeaderText = "Size", .Width = 92, .SortMode = DataGridViewColumnSortMode.Automatic})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Modified", .HeaderText = "Modified", .Width = 135, .SortMode = DataGridViewColumnSortMode.Automatic})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Details", .HeaderText = "Details", .Width = 120, .SortMode = DataGridViewColumnSortMode.Automatic})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Folder", .HeaderText = "Folder", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .FillWeight = 44.0F, .SortMode = DataGridViewColumnSortMode.Automatic})
    End Sub

    ''' <summary>
    ''' Connects every button, grid and form event. The menu handlers are connected separately in
    ''' BuildMenu.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler _btnChoose.Click, AddressOf ChooseFolderClicked
        AddHandler _btnAddFolder.Click, AddressOf AddFolderClicked
        AddHandler _btnRemoveFolder.Click, AddressOf RemoveFolderClicked
        AddHandler _btnScan.Click, AddressOf ScanClicked
        AddHandler _btnPause.Click, AddressOf PauseClicked
        AddHandler _btnCancel.Click, AddressOf CancelClicked
        ' The similarity box is usable only in similar-image mode. UpdateActionState applies the
        ' same rule and also disables it during a scan.
        AddHandler _rbSimilar.CheckedChanged, Sub() _similarity.Enabled = _rbSimilar.Checked
        AddHandler _grid.SelectionChanged, AddressOf GridSelectionChanged
        ' The value-changed handler and the dirty-state handler below work as a pair: committing a
        ' dirty cell at once makes a check-box click raise CellValueChanged right away instead of
        ' when the cell loses focus.
        AddHandler _grid.CellValueChanged, AddressOf GridCellValueChanged
        AddHandler _grid.CurrentCellDirtyStateChanged, AddressOf GridDirtyStateChanged
        AddHandler _btnKeep.Click, AddressOf KeepClicked
        AddHandler _btnOpen.Click, AddressOf OpenClicked
        AddHandler _btnLocation.Click, AddressOf LocationClicked
        AddHandler _btnCompare.Click, AddressOf CompareClicked
        AddHandler _btnAutoSelect.Click, AddressOf AutoSelectClicked
        AddHandler _btnClear.Click, AddressOf ClearClicked
        AddHandler _btnIgnoreGroup.Click, AddressOf IgnoreGroupClicked
        AddHandler _btnExport.Click, AddressOf ExportClicked

        AddHandler _btnMove.Click, AddressOf MoveClicked
        AddHandler _btnRecycle.Click, AddressOf RecycleClicked
        AddHandler _btnDelete.Click, AddressOf DeleteClicked
        AddHandler DragEnter, AddressOf FormDragEnter
        AddHandler DragDrop, AddressOf FormDragDrop
        AddHandler FormClosing, AddressOf UnifiedFinderFormClosing
    End Sub

    ''' <summary>
    ''' Restores saved choices. Saved folders go through AddFolderIfValid, so folders that no longer
    ''' exist are dropped without notice, and the initial folder is appended after them.
    ''' </summary>
    Private Sub RestoreSettings(initialFolder As String)
        If _settings.ImageFolders IsNot Nothing Then
            For Each folder In _settings.ImageFolders
                AddFolderIfValid(folder)
            Next
        End If
        If Not String.IsNullOrWhiteSpace(initialFolder) Then AddFolderIfValid(initialFolder)

        _chkSubfolders.Checked = _settings.IncludeSubfolders
        _rbSimilar.Checked = _settings.SimilarMode
        _rbExact.Checked = Not _settings.SimilarMode
        ' Clamps the stored percentage, so a saved 80 becomes 90 and 120 becomes 100.
        _similarity.Value = Math.Max(_similarity.Minimum, Math.Min(_similarity.Maximum, CDec(_settings.SimilarityPercent)))

        Dim batch = _settings.BatchSize.ToString()
        ' A saved size that is not in the list leaves the default "5000" selected.
        If _batchSize.Items.Contains(batch) Then _batchSize.SelectedItem = batch

        Dim types = _settings.SelectedTypes
        ' With no saved type list, all three types start checked.
        If types Is Nothing Then types = New List(Of String)() From {"Documents", "Images", "Videos"}
        Dim selectedTypes = New HashSet(Of String)(types, StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To _types.Items.Count - 1
            _types.SetItemChecked(i, selectedTypes.Contains(Convert.ToString(_types.Items(i))))
        Next

        ' Set explicitly because CheckedChanged fires only when the radio value actually changes.
        _similarity.Enabled = _rbSimilar.Checked
    End Sub

    ''' <summary>
    ''' Copies the current UI choices into the settings object and writes it, then saves the image
    ''' cache. The folder list is stored under ImageFolders whatever types were scanned.
    ''' </summary>
    Private Sub SaveSettings()
        _settings.ImageFolders = New List(Of String)()
        For Each item In _folders.Items
            _settings.ImageFolders.Add(Convert.ToString(item))
        Next
        ' Persist the selected file types so that the user's choices are restored
        _settings.SelectedTypes = New List(Of String)()
        For Each item In _types.CheckedItems
            _settings.SelectedTypes.Add(Convert.ToString(item))
        Next
        _settings.IncludeSubfolders = _chkSubfolders.Checked
        _settings.SimilarMode = _rbSimilar.Checked
        ' The spin box value is a Decimal, so it is converted for the integer setting.
        _settings.SimilarityPercent = Convert.ToInt32(_similarity.Value)
        _settings.BatchSize = GetBatchSize()
        SettingsService.SaveSettings(_settings)
        If _imageCache IsNot Nothing Then _imageCache.Save()
    End Sub

    ''' <summary>
    ''' Replaces the whole folder list with the chosen folder, unlike "+ Add". Then it clears
    ''' results and resume positions because they belong to the old folders.
    ''' </summary>
    Private Sub ChooseFolderClicked(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog() With {.Description = "Choose a folder to scan for duplicate files", .ShowNewFolderButton = False}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _folders.Items.Clear()
                AddFolderIfValid(dialog.SelectedPath)
                ResetScanState()
            End If
        End Using
    End Sub

    Private Sub AddFolderClicked(sender As Object, e As EventArgs)
        ' The File menu reaches this during a scan too, when the folder list is locked.
        If _isScanning Then Return
        Using dialog As New FolderBrowserDialog() With {.Description = "Add another folder to the scan", .ShowNewFolderButton = False}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                AddFolderIfValid(dialog.SelectedPath)
                ResetScanState()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Does nothing when no folder is selected. Otherwise it removes that folder and resets the
    ''' scan state.
    ''' </summary>
    Private Sub RemoveFolderClicked(sender As Object, e As EventArgs)
        If _folders.SelectedIndex < 0 Then Return
        _folders.Items.RemoveAt(_folders.SelectedIndex)
        ResetScanState()
    End Sub

    ''' <summary>
    ''' Ignores blank paths, folders that do not exist, and duplicates compared without case, so
    ''' "C:\Photos" and "c:\photos" are listed once.
    ''' </summary>
    Private Sub AddFolderIfValid(folder As String)
        If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then Return
        For Each item In _folders.Items
            If String.Equals(Convert.ToString(item), folder, StringComparison.OrdinalIgnoreCase) Then Return
        Next
        _folders.Items.Add(folder)
    End Sub

    Private Sub FormDragEnter(sender As Object, e As DragEventArgs)
        ' Only file-system drops get the Copy effect. Anything else keeps the default None, so the
        ' drop is refused.
        If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub FormDragDrop(sender As Object, e As DragEventArgs)
        ' The folder list is locked while a scan runs, as its buttons are.
        If e.Data Is Nothing OrElse _isScanning Then Return
        ' Dropped files are ignored and only directories are added. The scan state is reset even
        ' if nothing new was added.
        Dim paths = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If paths Is Nothing Then Return
        For Each droppedPath In paths
            If Directory.Exists(droppedPath) Then AddFolderIfValid(droppedPath)
        Next
        ResetScanState()
    End Sub

    ''' <summary>
    ''' Turns document groups into grid rows. Null or empty groups are skipped, the key comes from
    ''' the first member's GroupId, and AddRows then drops any group with fewer than two entries.
    ''' </summary>
    Private Sub AddDocumentGroups(groups As List(Of List(Of DocumentRecord)))
        For Each documentGroup In groups
            If documentGroup Is Nothing OrElse documentGroup.Count = 0 Then Continue For
            Dim groupKey = $"DOC-{_scanNumber}-{documentGroup(0).GroupId}"
            Dim rows As New List(Of DuplicateRow)()
            For Each document In documentGroup
                Dim row As New DuplicateRow() With {
                    .Kind = "Document",
                    .GroupKey = groupKey,
                    .FilePath = document.FilePath,
                    .FileName = document.FileName,
                    .Extension = document.Extension,
                    .SizeBytes = document.SizeBytes,
                    .Modified = document.LastModified,
                    .Details = document.Extension.ToUpperInvariant()
                }
                rows.Add(row)
            Next
            AddRows(rows)
        Next
    End Sub

    ''' <summary>
    ''' Same conversion as for documents, with the "VID" key prefix.
    ''' </summary>
    Private Sub AddVideoGroups(groups As List(Of List(Of VideoRecord)))
        For Each videoGroup In groups
            If videoGroup Is Nothing OrElse videoGroup.Count = 0 Then Continue For
            Dim groupKey = $"VID-{_scanNumber}-{videoGroup(0).GroupId}"
            Dim rows As New List(Of DuplicateRow)()
            For Each video In videoGroup
                Dim row As New DuplicateRow() With {
                    .Kind = "Video",
                    .GroupKey = groupKey,
                    .FilePath = video.FilePath,
                    .FileName = video.FileName,
                    .Extension = video.Extension,
                    .SizeBytes = video.SizeBytes,
                    .Modified = video.LastModified,
                    .Details = video.Extension.ToUpperInvariant()
                }
                rows.Add(row)
            Next
            AddRows(rows)
        Next
    End Sub

    ''' <summary>
    ''' Images carry their group number, size, dimensions text and modification time in different
    ''' members, so the row is mapped field by field.
    ''' </summary>
    Private Sub AddImageGroups(groups As List(Of List(Of ImageRecord)))
        For Each imageGroup In groups
            If imageGroup Is Nothing OrElse imageGroup.Count = 0 Then Continue For
            Dim groupKey = $"IMG-{_scanNumber}-{imageGroup(0).GroupNumber}"
            Dim rows As New List(Of DuplicateRow)()
            For Each imageRecord In imageGroup
                Dim row As New DuplicateRow() With {
                    .Kind = "Image",
                    .GroupKey = groupKey,
                    .FilePath = imageRecord.FilePath,
                    .FileName = imageRecord.FileName,
                    .Extension = Path.GetExtension(imageRecord.FilePath),
                    .SizeBytes = imageRecord.FileSize,
                    .Modified = New DateTime(imageRecord.LastWriteUtcTicks, DateTimeKind.Utc).ToLocalTime(),
                    .Details = imageRecord.Dimensions
                }
                rows.Add(row)
            Next
            AddRows(rows)
        Next
    End Sub

    ''' <summary>
    ''' Adds one group to the grid and marks exactly one file in it as Keep and every other file as
    ''' Remove. A group with fewer than two files is not a duplicate and is skipped.
    ''' </summary>
    Private Sub AddRows(items As List(Of DuplicateRow))
        If items.Count < 2 Then Return
        Dim keepIndex As Integer = 0
        ' Documents and videos keep the first file. Images keep the one with the most pixels;
        ' because of the strict greater-than test, ties keep the earliest.
        If items(0).Kind = "Image" Then
            keepIndex = 0
            Dim highestPixels As Long = -1L
            For index = 0 To items.Count - 1
                ' Details for images contain "Width×Height"; files whose dimensions
                ' cannot be parsed are skipped in keep selection.
                Dim parts = items(index).Details.Replace("×", "x").Split("x"c)
                Dim pixelWidth As Long
                Dim pixelHeight As Long
                If parts.Length = 2 AndAlso
                   Long.TryParse(parts(0).Trim(), pixelWidth) AndAlso
                   Long.TryParse(parts(1).Trim(), pixelHeight) Then
                    Dim pixels As Long = pixelWidth * pixelHeight
                    If pixels > highestPixels Then
                        highestPixels = pixels
                        keepIndex = index
                    End If
                End If
            Next
        End If
        ' A new group therefore starts with one kept file and every other file marked for removal.
        For index = 0 To items.Count - 1
            Dim row = items(index)
            row.Keep = index = keepIndex
            row.Remove = index <> keepIndex
            AddGridRow(row)
        Next
        ' Every row is recoloured, so groups keep alternating colours after each added group.
        ColorGroupRows()
        ' Passing 0 refreshes the group, copy and space counters without changing the scanned-file
        ' total.
        UpdateStats(0)
    End Sub

    Private Sub AddGridRow(item As DuplicateRow)
        ' Values follow the column order from ConfigureGrid. Size is shown formatted, and the
        ' Folder column is the file's directory.
        Dim rowIndex = _grid.Rows.Add(item.Remove, item.Keep, item.Kind, item.GroupKey, item.FileName, FormatBytes(item.SizeBytes), item.Modified.ToString("yyyy-MM-dd HH:mm"), item.Details, Path.GetDirectoryName(item.FilePath))
        ' The Tag link lets every handler get from a grid row back to its DuplicateRow.
        _grid.Rows(rowIndex).Tag = item
    End Sub

    ''' <summary>
    ''' Assigns colours per group in grid order, cycling through four tints. The fifth group seen
    ''' gets index 4 mod 4 = 0, so it reuses the first tint.
    ''' </summary>
    Private Sub ColorGroupRows()
        Dim groupColors As Color() = {Color.FromArgb(247, 251, 255), Color.FromArgb(250, 248, 255), Color.FromArgb(247, 253, 250), Color.FromArgb(255, 251, 244)}
        Dim colors As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim nextColor As Integer = 0
        For Each row As DataGridViewRow In _grid.Rows
            Dim item = TryCast(row.Tag, DuplicateRow)
            If item Is Nothing Then Continue For
            If Not colors.ContainsKey(item.GroupKey) Then
                colors(item.GroupKey) = nextColor Mod groupColors.Length
                nextColor += 1
            End If
            row.DefaultCellStyle.BackColor = groupColors(colors(item.GroupKey))
        Next
    End Sub

    ''' <summary>
    ''' Commits a pending check-box edit immediately so CellValueChanged fires on the click itself.
    ''' </summary>
    Private Sub GridDirtyStateChanged(sender As Object, e As EventArgs)
        If _grid.IsCurrentCellDirty Then _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>
    ''' Reacts to a Keep or Remove click. Header cells, rows without a DuplicateRow, and changes
    ''' made by this handler itself are ignored.
    ''' </summary>
    Private Sub GridCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse _applyingChecks Then Return
        Dim row = _grid.Rows(e.RowIndex)
        Dim item = TryCast(row.Tag, DuplicateRow)
        If item Is Nothing Then Return

        _applyingChecks = True
        ' Checking Keep makes this row the only kept file in its group and marks the rest for
        ' removal. Unchecking Keep changes nothing else.
        If _grid.Columns(e.ColumnIndex).Name = "Keep" Then
            If Convert.ToBoolean(row.Cells("Keep").Value) Then SetKeepForGroup(item.GroupKey, e.RowIndex)
        ElseIf _grid.Columns(e.ColumnIndex).Name = "Remove" Then
            item.Remove = Convert.ToBoolean(row.Cells("Remove").Value)
            If item.Remove Then
                row.Cells("Keep").Value = False
                item.Keep = False
            End If
            EnsureGroupSafety(item.GroupKey)
        End If
        ' The flag is cleared before syncing because SyncRowsFromGrid writes only to the objects,
        ' not to cells. Syncing picks up the cell changes EnsureGroupSafety made without updating
        ' the items.
        _applyingChecks = False
        SyncRowsFromGrid()
        UpdateStats(0)
    End Sub

    ''' <summary>
    ''' Rows are matched by group key and the kept one by grid index. Cells and objects are written
    ''' together, so no sync is needed afterwards.
    ''' </summary>
    Private Sub SetKeepForGroup(groupKey As String, keepRowIndex As Integer)
        For Each row As DataGridViewRow In _grid.Rows
            Dim item = TryCast(row.Tag, DuplicateRow)
            If item Is Nothing OrElse Not String.Equals(item.GroupKey, groupKey, StringComparison.Ordinal) Then Continue For
            Dim keep As Boolean = row.Index = keepRowIndex
            row.Cells("Keep").Value = keep
            row.Cells("Remove").Value = Not keep
            item.Keep = keep
            item.Remove = Not keep
        Next
    End Sub

    ''' <summary>
    ''' Reads the Remove cells, not the objects. If every row of the group is checked, the first row
    ''' in current grid order is unchecked and set to Keep. With three rows all marked, the top one
    ''' becomes the kept file.
    ''' </summary>
    Private Sub EnsureGroupSafety(groupKey As String)
        Dim rows As New List(Of DataGridViewRow)()
        For Each row As DataGridViewRow In _grid.Rows
            Dim item = TryCast(row.Tag, DuplicateRow)
            If item IsNot Nothing AndAlso String.Equals(item.GroupKey, groupKey, StringComparison.Ordinal) Then rows.Add(row)
        Next
        If rows.Count = 0 Then Return

        Dim hasNonRemoved As Boolean = False
        For Each row In rows
            If Not Convert.ToBoolean(row.Cells("Remove").Value) Then
                hasNonRemoved = True
                Exit For
            End If
        Next
        If Not hasNonRemoved Then
            rows(0).Cells("Remove").Value = False
            rows(0).Cells("Keep").Value = True
        End If
    End Sub

    ''' <summary>
    ''' Copies both check-box cells into every row's DuplicateRow. Deletion, moving and export read
    ''' the objects, so this must run after any code that writes only cells.
    ''' </summary>
    Private Sub SyncRowsFromGrid()
        For Each row As DataGridViewRow In _grid.Rows
            Dim item = TryCast(row.Tag, DuplicateRow)
            If item Is Nothing Then Continue For
            item.Remove = Convert.ToBoolean(row.Cells("Remove").Value)
            item.Keep = Convert.ToBoolean(row.Cells("Keep").Value)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the preview for the new current row and disposes the previous image first. Only
    ''' image files that still exist are loaded. Documents and videos show text only.
    ''' </summary>
    Private Sub GridSelectionChanged(sender As Object, e As EventArgs)
        DisposePreviewImage()
        Dim item = CurrentItem()
        If item Is Nothing Then
            _previewTitle.Text = "Preview & review"
            _previewDetails.Text = "Select a duplicate to inspect it."
            Return
        End If
        _previewTitle.Text = item.FileName
        _previewDetails.Text = $"{item.Kind}  •  {FormatBytes(item.SizeBytes)}  •  {item.Details}{Environment.NewLine}{item.FilePath}"
        If item.Kind = "Image" AndAlso File.Exists(item.FilePath) Then
            Try
                ' Opening with shared read, write and delete access keeps the preview from
                ' blocking other programs.
                Using stream As New FileStream(item.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    Using source As Image = Image.FromStream(stream)
                        ' The image is copied into a new Bitmap so the stream and file can close
                        ' at once. An Image built from a stream needs that stream open for its
                        ' lifetime, and a held file could not then be moved or deleted.
                        _preview.Image = New Bitmap(source)
                    End Using
                End Using
            Catch
                ' Unreadable or non-image files leave an empty preview instead of an error.
                _preview.Image = Nothing
            End Try
        End If
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Nothing when no row is current or the row has no DuplicateRow.
    ''' </summary>
    Private Function CurrentItem() As DuplicateRow
        Return If(_grid.CurrentRow Is Nothing, Nothing, TryCast(_grid.CurrentRow.Tag, DuplicateRow))
    End Function

    ''' <summary>
    ''' Same effect as checking Keep in the grid: the current row becomes the group's only kept
    ''' file.
    ''' </summary>
    Private Sub KeepClicked(sender As Object, e As EventArgs)
        Dim item = CurrentItem()
        If item Is Nothing OrElse _grid.CurrentRow Is Nothing Then Return
        SetKeepForGroup(item.GroupKey, _grid.CurrentRow.Index)
        UpdateStats(0)
    End Sub

    ''' <summary>
    ''' Keeps the first row of each group in current display order and marks the others. After
    ''' sorting the grid by a column, "first" is therefore the top row of each group in that sorted
    ''' view, for example the oldest file after sorting by Modified.
    ''' </summary>
    Private Sub AutoSelectClicked(sender As Object, e As EventArgs)
        Dim groups = _grid.Rows.Cast(Of DataGridViewRow)().
            Where(Function(r) r.Tag IsNot Nothing).
            GroupBy(Function(r) DirectCast(r.Tag, DuplicateRow).GroupKey)

        For Each group In groups
            Dim rows = group.ToList()
            If rows.Count = 0 Then Continue For
            SetKeepForGroup(group.Key, rows(0).Index)
        Next
        UpdateStats(0)
    End Sub

    ''' <summary>
    ''' Clears both boxes on every row, so nothing is kept or marked. The move, recycle and delete
    ''' actions then find no files to act on.
    ''' </summary>
    Private Sub ClearClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Remove").Value = False
            row.Cells("Keep").Value = False
        Next
        SyncRowsFromGrid()
        UpdateStats(0)
    End Sub

    ''' <summary>
    ''' Removes the current row's group from the list only; no file is touched. The loop runs
    ''' backwards so removing a row does not shift the indices still to be visited.
    ''' </summary>
    Private Sub IgnoreGroupClicked(sender As Object, e As EventArgs)
        Dim item = CurrentItem()
        If item Is Nothing Then Return
        For i As Integer = _grid.Rows.Count - 1 To 0 Step -1
            Dim row = TryCast(_grid.Rows(i).Tag, DuplicateRow)
            If row IsNot Nothing AndAlso String.Equals(row.GroupKey, item.GroupKey, StringComparison.Ordinal) Then _grid.Rows.RemoveAt(i)
        Next
        UpdateStats(0)
    End Sub

    Private Sub OpenClicked(sender As Object, e As EventArgs)
        Dim item = CurrentItem()
        ' A file that has since been deleted or moved is ignored. Launch errors are shown instead
        ' of being thrown.
        If item Is Nothing OrElse Not File.Exists(item.FilePath) Then Return
        Try
            Process.Start(New ProcessStartInfo(item.FilePath) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Open file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LocationClicked(sender As Object, e As EventArgs)
        Dim item = CurrentItem()
        If item Is Nothing Then Return
        Try
            ' Opens Explorer with the file selected. The path is quoted so spaces do not split the
            ' argument.
            Process.Start(New ProcessStartInfo("explorer.exe", $"/select,""{item.FilePath}""") With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Open location", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Collects every image row of the current group into ImageRecord objects for the comparison
    ''' dialog. Dimensions that fail to parse become 0.
    ''' </summary>
    Private Sub CompareClicked(sender As Object, e As EventArgs)
        Dim item = CurrentItem()
        If item Is Nothing Then Return
        If item.Kind <> "Image" Then
            MessageBox.Show(Me, "Visual comparison is available for image groups. Documents and videos can be opened from their associated applications.", "Compare", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim group As New List(Of ImageRecord)()
        For Each row As DataGridViewRow In _grid.Rows
            Dim duplicate = TryCast(row.Tag, DuplicateRow)
            If duplicate IsNot Nothing AndAlso duplicate.Kind = "Image" AndAlso duplicate.GroupKey = item.GroupKey Then
                Dim pixelWidth As Integer = 0, pixelHeight As Integer = 0
                Dim parts = duplicate.Details.Replace("×", "x").Split("x"c)
                If parts.Length = 2 Then
                    Integer.TryParse(parts(0).Trim(), pixelWidth)
                    Integer.TryParse(parts(1).Trim(), pixelHeight)
                End If
                group.Add(New ImageRecord() With {
                    .FilePath = duplicate.FilePath,
                    .Width = pixelWidth,
                    .Height = pixelHeight,
                    .FileSize = duplicate.SizeBytes
                })
            End If
        Next
        ' A group reduced to one visible row has nothing to compare with.
        If group.Count <= 1 Then Return
        Using comparison As New ImageComparisonForm(group, False)
            comparison.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Writes every listed file with its Remove and Keep flags. The flags come from the objects,
    ''' which the check-box handlers keep in step. Write errors are reported, not thrown.
    ''' </summary>
    Private Sub ExportClicked(sender As Object, e As EventArgs)
        If _grid.Rows.Count = 0 Then Return
        Using dialog As New SaveFileDialog() With {.Filter = "CSV file (*.csv)|*.csv", .FileName = "ImageTwin-duplicates.csv"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' UTF-8 with a byte-order mark, so spreadsheet programs detect the encoding of
                ' non-ASCII file names.
                Using writer As New StreamWriter(dialog.FileName, False, New System.Text.UTF8Encoding(True))
                    writer.WriteLine("Action,Keep,Type,Group,File,SizeBytes,Modified,Details,Path")
                    For Each row As DataGridViewRow In _grid.Rows
                        Dim item = TryCast(row.Tag, DuplicateRow)
                        If item Is Nothing Then Continue For
                        writer.WriteLine(String.Join(",",
                                                     CsvEscape(If(item.Remove, "Remove", "")),
                                                     CsvEscape(If(item.Keep, "Keep", "")),
                                                     CsvEscape(item.Kind),
                                                     CsvEscape(item.GroupKey),
                                                     CsvEscape(item.FileName),
                                                     item.SizeBytes.ToString(),
                                                     CsvEscape(item.Modified.ToString("s")),
                                                     CsvEscape(item.Details),
                                                     CsvEscape(item.FilePath)))
                    Next
                End Using
            Catch ex As Exception
                MessageBox.Show(Me, "The report could not be written:" & Environment.NewLine & ex.Message, "Export failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Quotes every field and doubles embedded quotes. For example, He said "hi" becomes "He said
    ''' ""hi""". A null value gives an empty quoted field.
    ''' </summary>
    Private Shared Function CsvEscape(value As String) As String
        Dim escaped = If(value, String.Empty).Replace("""", """""")
        Return """" & escaped & """"
    End Function

    ''' <summary>
    ''' Confirms keep-one protection, asks for a target folder, then moves each marked file. A file
    ''' that fails is skipped and stays listed, and only moved files leave the grid.
    ''' </summary>
    Private Sub MoveClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedForRemoval()
        If selected.Count = 0 OrElse Not ConfirmSafeSelection(selected) Then Return
        Using dialog As New FolderBrowserDialog() With {.Description = "Move selected duplicate files to this folder"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim removed As New List(Of DuplicateRow)()
            For Each item In selected
                Try
                    ' Name clashes in the target folder get a numbered name instead of failing the
                    ' move.
                    Dim target = UniqueDestination(dialog.SelectedPath, item.FileName)
                    File.Move(item.FilePath, target)
                    removed.Add(item)
                Catch
                    ' Continue with the remaining files.
                End Try
            Next
            RemoveItemsFromGrid(removed)
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as moving, with a Yes/No prompt, and files are sent to the Recycle Bin.
    ''' </summary>
    Private Sub RecycleClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedForRemoval()
        If selected.Count = 0 OrElse Not ConfirmSafeSelection(selected) Then Return
        If MessageBox.Show(Me, $"Send {selected.Count:N0} selected duplicate file(s) to the Windows Recycle Bin?", "Recycle duplicates", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim removed As New List(Of DuplicateRow)()
        For Each item In selected
            Try
                ' ThrowException turns a cancel in the shell's dialog into an exception. The catch
                ' below then treats that file as not recycled.
                FileIO.FileSystem.DeleteFile(item.FilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                removed.Add(item)
            Catch
                ' Skip files that could not be recycled.
            End Try
        Next
        RemoveItemsFromGrid(removed)
    End Sub

    ''' <summary>
    ''' Permanent deletion needs two confirmations, and both default to No. Files that cannot be
    ''' deleted are skipped and stay listed.
    ''' </summary>
    Private Sub DeleteClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedForRemoval()
        If selected.Count = 0 OrElse Not ConfirmSafeSelection(selected) Then Return
        If MessageBox.Show(Me, $"Permanently delete {selected.Count:N0} selected file(s)? This cannot be undone.", "Permanent deletion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        If MessageBox.Show(Me, "Confirm permanent deletion one more time.", "Final confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim removed As New List(Of DuplicateRow)()
        For Each item In selected
            Try
                File.Delete(item.FilePath)
                removed.Add(item)
            Catch
                ' Skip files that could not be deleted.
            End Try
        Next
        RemoveItemsFromGrid(removed)
    End Sub

    ''' <summary>
    ''' Syncs the objects from the cells first, then returns marked rows whose files still exist on
    ''' disk, in grid order.
    ''' </summary>
    Private Function SelectedForRemoval() As List(Of DuplicateRow)
        SyncRowsFromGrid()
        Return (From r As DataGridViewRow In _grid.Rows
                Let item = TryCast(r.Tag, DuplicateRow)
                Where item IsNot Nothing AndAlso item.Remove AndAlso File.Exists(item.FilePath)
                Select item).ToList()
    End Function

    ''' <summary>
    ''' Returns False and warns if any listed group would lose all of its files to this selection. A
    ''' group with three rows, all three selected, stops the whole action, not just that group.
    ''' Paths are compared without case.
    ''' </summary>
    Private Function ConfirmSafeSelection(selected As List(Of DuplicateRow)) As Boolean
        Dim selectedPaths As New HashSet(Of String)((From i In selected Select i.FilePath), StringComparer.OrdinalIgnoreCase)
        Dim groups = _grid.Rows.Cast(Of DataGridViewRow)().
            Select(Function(r) TryCast(r.Tag, DuplicateRow)).
            Where(Function(i) i IsNot Nothing).
            GroupBy(Function(i) i.GroupKey)
        For Each group In groups
            If group.All(Function(i) selectedPaths.Contains(i.FilePath)) Then
                MessageBox.Show(Me, $"Safety protection stopped the action because every file in group {group.Key} was selected. Keep at least one copy.", "Keep-one protection", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Drops the rows of processed files, matched by path without case. A group left with one row
    ''' stays listed, and UpdateStats then counts it as a group with no copies.
    ''' </summary>
    Private Sub RemoveItemsFromGrid(items As List(Of DuplicateRow))
        Dim removedPaths As New HashSet(Of String)((From i In items Select i.FilePath), StringComparer.OrdinalIgnoreCase)
        For i As Integer = _grid.Rows.Count - 1 To 0 Step -1
            Dim item = TryCast(_grid.Rows(i).Tag, DuplicateRow)
            If item IsNot Nothing AndAlso removedPaths.Contains(item.FilePath) Then _grid.Rows.RemoveAt(i)
        Next
        UpdateStats(0)
    End Sub

    ''' <summary>
    ''' Returns the plain target path when it is free. Otherwise it appends a counter starting at 2:
    ''' if "a.jpg" exists it tries "a (2).jpg", then "a (3).jpg", until a name is unused.
    ''' </summary>
    Private Shared Function UniqueDestination(folder As String, fileName As String) As String
        Dim destination = Path.Combine(folder, fileName)
        If Not File.Exists(destination) Then Return destination
        Dim nameOnly = Path.GetFileNameWithoutExtension(fileName)
        Dim extension = Path.GetExtension(fileName)
        Dim index As Integer = 2
        Do
            destination = Path.Combine(folder, $"{nameOnly} ({index}){extension}")
            index += 1
        Loop While File.Exists(destination)
        Return destination
    End Function

    ''' <summary>
    ''' Toggles between pause and resume. _isPaused only decides which way the next click goes and
    ''' the button's label.
    ''' </summary>
    Private Sub PauseClicked(sender As Object, e As EventArgs)
        If Not _isScanning Then Return
        If _isPaused Then
            _pauseController.Resume()
            _isPaused = False
            _btnPause.Text = "Pause"
            _status.Text = "Resuming scan..."
        Else
            _pauseController.Pause()
            _isPaused = True
            _btnPause.Text = "Resume"
            _status.Text = "Paused"
        End If
    End Sub

    ''' <summary>
    ''' Only signals the token. ScanClicked observes it, and its OperationCanceledException handler
    ''' updates the status.
    ''' </summary>
    Private Sub CancelClicked(sender As Object, e As EventArgs)
        If _cancelSource IsNot Nothing Then _cancelSource.Cancel()
    End Sub

    ''' <summary>
    ''' Forgets all results and resume positions so the next scan starts from the beginning. It does
    ''' nothing during a scan, so a running batch never loses its state.
    ''' </summary>
    Private Sub ResetScanState()
        If _isScanning Then Return
        _imageExamined.Clear()
        _videoExamined.Clear()
        _documentStartIndex = 0
        _allSelectedReachedEnd = False
        ' Zero here makes the next scan number 1, so group keys restart once the grid is empty.
        _scanNumber = 0
        _grid.Rows.Clear()
        _progress.Value = 0
        _status.Text = "Ready — choose file types and start scanning"
        _batchStatus.Text = "No scan yet"
        _lblScanned.Text = "0"
        UpdateStats(0)
    End Sub

    ''' <summary>
    ''' The scanned-file total lives only in its label. It is parsed back, increased by this run's
    ''' count and written again, so it accumulates over batches until ResetScanState writes "0". The
    ''' other three counters are recomputed from the rows.
    ''' </summary>
    Private Sub UpdateStats(scannedThisRun As Integer)
        Dim scanned As Long
        ' The label holds the count formatted with the current culture's group separators
        Long.TryParse(_lblScanned.Text, Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, scanned)
        If scannedThisRun > 0 Then scanned += scannedThisRun
        _lblScanned.Text = scanned.ToString("N0")
        Dim rows = (From r As DataGridViewRow In _grid.Rows Let item = TryCast(r.Tag, DuplicateRow) Where item IsNot Nothing Select item).ToList()
        Dim groups = (From item In rows Select item.GroupKey).Distinct(StringComparer.Ordinal).Count()
        ' Copies are rows beyond one per group. Five rows in two groups give 3 copies.
        Dim copyCount = Math.Max(0, rows.Count - groups)
        ' Recoverable space counts only rows marked Remove.
        Dim reclaim = rows.Where(Function(i) i.Remove).Sum(Function(i) i.SizeBytes)
        _lblGroups.Text = groups.ToString("N0")
        _lblCopies.Text = copyCount.ToString("N0")
        _lblSpace.Text = FormatBytes(reclaim)
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Scanning disables every input and every result action. Result actions also need rows, and
    ''' the row actions need a current row. Compare additionally needs the current row to be an
    ''' image.
    ''' </summary>
    Private Sub UpdateActionState()
        _btnScan.Enabled = Not _isScanning AndAlso _folders.Items.Count > 0
        _btnPause.Enabled = _isScanning
        _btnCancel.Enabled = _isScanning
        _btnChoose.Enabled = Not _isScanning
        _btnAddFolder.Enabled = Not _isScanning
        _btnRemoveFolder.Enabled = Not _isScanning
        _types.Enabled = Not _isScanning
        _batchSize.Enabled = Not _isScanning
        _chkSubfolders.Enabled = Not _isScanning
        _rbExact.Enabled = Not _isScanning
        _rbSimilar.Enabled = Not _isScanning
        _similarity.Enabled = Not _isScanning AndAlso _rbSimilar.Checked
        Dim hasResults = _grid.Rows.Count > 0 AndAlso Not _isScanning
        _btnAutoSelect.Enabled = hasResults
        _btnClear.Enabled = hasResults
        _btnExport.Enabled = hasResults
        _btnMove.Enabled = hasResults
        _btnRecycle.Enabled = hasResults
        _btnDelete.Enabled = hasResults
        Dim hasCurrent = CurrentItem() IsNot Nothing AndAlso Not _isScanning
        _btnIgnoreGroup.Enabled = hasCurrent
        _btnOpen.Enabled = hasCurrent
        _btnLocation.Enabled = hasCurrent
        _btnKeep.Enabled = hasCurrent
        _btnCompare.Enabled = hasCurrent AndAlso CurrentItem().Kind = "Image"
    End Sub

    ''' <summary>
    ''' Falls back to 5000 when nothing is selected or the text is not a positive integer.
    ''' </summary>
    Private Function GetBatchSize() As Integer
        Dim parsed As Integer
        If Integer.TryParse(Convert.ToString(_batchSize.SelectedItem), parsed) AndAlso parsed > 0 Then Return parsed
        Return 5000
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is under 1024 or the unit is TB. For example, 1536 gives
    ''' "1.50 KB", 500 gives "500 B", and negative input is treated as 0 bytes.
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        Dim value = CDbl(Math.Max(0L, bytes))
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim index = 0
        Do While value >= 1024.0R AndAlso index < units.Length - 1
            value /= 1024.0R
            index += 1
        Loop
        ' Plain bytes print the original count with separators. Larger units print the scaled
        ' value to two decimals.
        Return If(index = 0, $"{bytes:N0} B", $"{value:N2} {units(index)}")
    End Function

    ''' <summary>
    ''' The image is detached before disposal so the PictureBox never paints a disposed bitmap.
    ''' </summary>
    Private Sub DisposePreviewImage()
        Dim oldImage = _preview.Image
        _preview.Image = Nothing
        oldImage?.Dispose()
    End Sub

    ''' <summary>
    ''' Signals any running scan, releases the preview bitmap and saves the settings and image
    ''' cache.
    ''' </summary>
    Private Sub UnifiedFinderFormClosing(sender As Object, e As FormClosingEventArgs)
        If _cancelSource IsNot Nothing Then _cancelSource.Cancel()
        DisposePreviewImage()
        SaveSettings()
    End Sub

    ''' <summary>
    ''' The new exclusion list is saved at once and results are reset. ScanClicked passes this list
    ''' to the image scanner.
    ''' </summary>
    Private Sub ShowExclusions(sender As Object, e As EventArgs)
        Using dialog As New ExclusionsForm(_settings.ExcludedFolders)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _settings.ExcludedFolders = dialog.ExcludedFolders
                SettingsService.SaveSettings(_settings)
                ResetScanState()
            End If
        End Using
    End Sub

    Private Sub ShowHistory(sender As Object, e As EventArgs)
        Using history As New ScanHistoryForm()
            history.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the address with the shell's default handler. Blank input is ignored and launch
    ''' failures are swallowed.
    ''' </summary>
    Private Shared Sub OpenWeb(url As String)
        If String.IsNullOrWhiteSpace(url) Then Return
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing manifest means no update is available. The installer is downloaded only after the
    ''' user agrees, and it is launched only when the download returns a non-empty result.
    ''' </summary>
    Private Async Sub CheckForUpdatesClicked(sender As Object, e As EventArgs)
        Try
            _status.Text = "Checking for updates..."
            Dim manifest = Await UpdateService.CheckAsync(_settings.UpdateManifestUrl)
            If manifest Is Nothing Then
                MessageBox.Show(Me, "You're up to date.", "ImageTwin updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If MessageBox.Show(Me, $"ImageTwin {manifest.Version} is available. Download and install it now?", "Update available", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then Return
            _status.Text = "Downloading update..."
            Dim installer = Await UpdateService.DownloadInstallerAsync(manifest.InstallerUrl)
            If installer.Length > 0 Then UpdateService.LaunchInstaller(installer)
        Catch ex As Exception
            MessageBox.Show(Me, "ImageTwin could not check for updates right now." & Environment.NewLine & ex.Message, "Update check", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on every path, including the early Return, so the status never stays on
            ' "Checking" or "Downloading".
            _status.Text = "Ready"
        End Try
    End Sub

    ''' <summary>
    ''' Runs one batch for each checked type in list order and appends the new groups to the grid.
    ''' Afterwards it records a history entry and saves settings. Every path through Finally clears
    ''' the scanning state and re-enables the controls.
    ''' </summary>
    Private Async Sub ScanClicked(sender As Object, e As EventArgs)
        If _isScanning Then Return
        If _folders.Items.Count = 0 Then
            MessageBox.Show(Me, "Choose at least one folder first.", "ImageTwin", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _types.CheckedItems.Count = 0 Then
            MessageBox.Show(Me, "Select at least one file type: Documents, Images or Videos.", "ImageTwin", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' If every type has reached its end, the user may start over. Declining leaves the current
        ' results untouched.
        If _allSelectedReachedEnd Then
            If MessageBox.Show(Me, "The selected folders have already been fully scanned. Start again from the beginning?", "ImageTwin", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            ResetScanState()
        End If

        _isScanning = True
        _isPaused = False
        _btnPause.Text = "Pause"
        ' Resuming here makes a new scan start unpaused even if the previous one ended while
        ' paused.
        _pauseController.Resume()
        _cancelSource = New CancellationTokenSource()
        _progress.Value = 0
        ' A fresh scan number keeps this batch's group keys distinct from earlier batches still in
        ' the grid.
        _scanNumber += 1
        UpdateActionState()
        Try
            Dim selectedFolders = (From i In _folders.Items Select Convert.ToString(i)).ToList()
            Dim batchSize = GetBatchSize()
            Dim selectedTypes = (From i In _types.CheckedItems Select Convert.ToString(i)).ToList()
            Dim reachedEnd As New List(Of Boolean)()
            Dim scannedThisRun As Integer = 0
            For typeIndex = 0 To selectedTypes.Count - 1
                ' Cancellation is checked between types as well as inside the scanners, so a
                ' cancel stops before the next type starts.
                _cancelSource.Token.ThrowIfCancellationRequested()
                Dim currentType = selectedTypes(typeIndex)
                _status.Text = $"Scanning {currentType.ToLowerInvariant()}..."
                _batchStatus.Text = $"Type {typeIndex + 1}/{selectedTypes.Count}"
                If String.Equals(currentType, "Documents", StringComparison.Ordinal) Then
                    Dim documentScanner As New DocumentScanner()
                    ' Progress is created on the UI thread, so reports from the worker task are
                    ' delivered back on the UI thread where ShowProgress can update controls.
                    Dim documentProgress As New Progress(Of ScanProgressInfo)(AddressOf ShowProgress)
                    Dim result = Await Task.Run(Function() documentScanner.ScanBatch(selectedFolders, _chkSubfolders.Checked, _documentStartIndex, batchSize, documentProgress, _cancelSource.Token, _pauseController))
                    ' Documents resume by position: the next batch starts where this one ended.
                    _documentStartIndex = result.EndIndexExclusive
                    scannedThisRun += result.FilesLoaded
                    AddDocumentGroups(result.Groups)
                    reachedEnd.Add(result.ReachedEnd)
                ElseIf String.Equals(currentType, "Videos", StringComparison.Ordinal) Then
                    Dim videoScanner As New VideoScanner()
                    Dim videoProgress As New Progress(Of ScanProgressInfo)(AddressOf ShowProgress)
                    Dim result = Await Task.Run(Function() videoScanner.ScanBatch(selectedFolders, _chkSubfolders.Checked, _videoExamined, batchSize, videoProgress, _cancelSource.Token, _pauseController))
                    ' Videos and images resume by path: the examined paths are added to the shared
                    ' set so later batches skip them.
                    For Each examinedPath In result.ExaminedFilePaths
                        _videoExamined.Add(examinedPath)
                    Next
                    scannedThisRun += result.FilesLoaded
                    AddVideoGroups(result.Groups)
                    reachedEnd.Add(result.ReachedEnd)
                ElseIf String.Equals(currentType, "Images", StringComparison.Ordinal) Then
                    Dim imageProgress As New Progress(Of ScanProgress)(AddressOf ShowImageProgress)
                    Dim result = Await Task.Run(Function() ImageScanner.ScanBatch(selectedFolders, _chkSubfolders.Checked, _rbSimilar.Checked, Convert.ToInt32(_similarity.Value), _imageExamined, batchSize, imageProgress, _cancelSource.Token, _settings.ExcludedFolders, _pauseController, _imageCache))
                    For Each examinedPath In result.ExaminedFilePaths
                        _imageExamined.Add(examinedPath)
                    Next
                    scannedThisRun += result.ImageFilesScanned
                    AddImageGroups(result.DuplicateGroups)
                    reachedEnd.Add(result.ReachedEnd)
                End If
            Next
            ' The end counts as reached only when every type scanned in this run reports it.
            _allSelectedReachedEnd = reachedEnd.Count > 0 AndAlso reachedEnd.All(Function(value) value)
            _status.Text = If(_grid.Rows.Count = 0, "Scan complete — no duplicates found in this batch.", "Scan complete — review duplicates below.")
            _batchStatus.Text = If(_allSelectedReachedEnd, "End reached", $"Batch {_scanNumber:N0} complete")
            _progress.Value = 100
            UpdateStats(scannedThisRun)
            ' The history entry records this run's scanned count, but groups, copies and
            ' recoverable bytes cover everything currently listed, including earlier batches.
            Dim visibleRows = (From r As DataGridViewRow In _grid.Rows Let item = TryCast(r.Tag, DuplicateRow) Where item IsNot Nothing Select item).ToList()
            Dim groups = (From item In visibleRows Select item.GroupKey).Distinct(StringComparer.Ordinal).Count()
            Dim recoverable = (From item In visibleRows Where item.Remove).Sum(Function(item) item.SizeBytes)
            ScanHistoryService.Add(New ScanHistoryEntry() With {
                .ScanDate = DateTime.Now,
                .Mode = String.Join(" + ", selectedTypes),
                .ImagesScanned = scannedThisRun,
                .DuplicateGroups = groups,
                .DuplicateFiles = Math.Max(0, visibleRows.Count - groups),
                .RecoverableBytes = recoverable
            })
            ' Settings are saved only after a successful scan. Cancelled or failed scans skip
            ' this.
            SaveSettings()
        Catch ex As OperationCanceledException
            _status.Text = "Scan cancelled."
            _batchStatus.Text = "Cancelled"
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "ImageTwin scan error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _status.Text = "The scan stopped because of an error."
        Finally
            _isScanning = False
            _cancelSource.Dispose()
            _cancelSource = Nothing
            UpdateActionState()
        End Try
    End Sub


    ''' <summary>
    ''' Clamps the reported percent into the progress bar's 0–100 range.
    ''' </summary>
    Private Sub ShowProgress(info As ScanProgressInfo)
        _status.Text = info.Message
        _progress.Value = Math.Max(0, Math.Min(100, info.Percent))
    End Sub

    ''' <summary>
    ''' Converts a count into a percent, using at least 1 as the total to avoid dividing by zero.
    ''' For example, Current 30 of Total 120 gives 25, and a Total of 0 is treated as 1.
    ''' </summary>
    Private Sub ShowImageProgress(info As ScanProgress)
        _status.Text = info.Message
        Dim total = Math.Max(1, info.Total)
        _progress.Value = Math.Max(0, Math.Min(100, CInt(info.Current / total * 100.0R)))
    End Sub


End Class
