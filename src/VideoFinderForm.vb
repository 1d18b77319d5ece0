' Implements a Windows Forms window for finding duplicate videos. The user picks folders and scans
' them in batches on a background thread, then reviews and acts on the duplicate groups that
' VideoScanner returns. ScanClicked passes a copy of the already-examined paths to ScanBatch and
' merges the returned paths back into _examinedPaths. It then stores the groups in _currentGroups
' and shows them through PopulateGrid, which tags each row with its VideoRecord. The recycle,
' delete and move handlers read the checked rows and refuse any selection that would leave a group
' with no existing file. After acting on disk they call RemoveMissingRows, which rebuilds the
' groups from what still exists. _examinedPaths and _roundReachedEnd persist across batches, so
' repeated scans walk through the collection once per round until the user agrees to start over.
Imports System.IO
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO

Public NotInheritable Class VideoFinderForm
    Inherits Form

    ''' <summary>
    ''' Set only while a scan runs. The Finally block in ScanClicked disposes it and resets it to
    ''' Nothing, so CancelClicked and VideoFinderFormClosing never call Cancel on a disposed source.
    ''' </summary>
    Private _cancelSource As CancellationTokenSource
    ''' <summary>
    ''' Groups shown in the grid, in display order. Selection, validation and RemoveMissingRows all
    ''' work from this list rather than from the grid rows.
    ''' </summary>
    Private _currentGroups As New List(Of List(Of VideoRecord))()
    ''' <summary>
    ''' Paths already handed out by earlier batches of the current round, compared
    ''' case-insensitively. It only grows after a scan completes, and is cleared only when a new
    ''' round is confirmed.
    ''' </summary>
    Private ReadOnly _examinedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Copied from the last scan result. When True, the next scan asks whether to clear
    ''' _examinedPaths and restart the round.
    ''' </summary>
    Private _roundReachedEnd As Boolean = False

    Public Sub New()
        Text = "Duplicate Video Finder"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(1050, 680)
        Size = New Size(1450, 860)
        BuildUi()
        AddHandler _btnAddFolder.Click, AddressOf AddFolderClicked
        AddHandler _btnRemoveFolder.Click, AddressOf RemoveFolderClicked
        AddHandler _btnScan.Click, AddressOf ScanClicked
        AddHandler _btnCancel.Click, AddressOf CancelClicked
        AddHandler _btnSelectDuplicates.Click, AddressOf SelectDuplicatesClicked
        AddHandler _btnClearChecks.Click, AddressOf ClearChecksClicked
        AddHandler _btnRecycle.Click, AddressOf RecycleClicked
        AddHandler _btnDeletePermanent.Click, AddressOf DeletePermanentClicked
        AddHandler _btnMove.Click, AddressOf MoveClicked
        AddHandler _btnOpenLocation.Click, AddressOf OpenLocationClicked
        AddHandler _grid.CellDoubleClick, AddressOf GridCellDoubleClick
        AddHandler FormClosing, AddressOf VideoFinderFormClosing
    End Sub

    Private Sub BuildUi()
        ' Five rows, top to bottom: folder setup (175 px), action buttons (56 px), the grid
        ' filling the remaining height, status and progress (38 px), and the summary line (30 px).
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(10)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 175))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        Controls.Add(root)

        Dim setup As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        setup.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        setup.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220))
        _folders.Dock = DockStyle.Fill
        _folders.SelectionMode = SelectionMode.MultiExtended

        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(6)}
        buttons.AutoScroll = True
        _btnAddFolder.Text = "Add Folder..." : _btnAddFolder.Width = 175
        _btnRemoveFolder.Text = "Remove Folder" : _btnRemoveFolder.Width = 175
        _includeSubfolders.Text = "Include subfolders" : _includeSubfolders.Checked = True : _includeSubfolders.AutoSize = True
        _batchSize.DropDownStyle = ComboBoxStyle.DropDownList : _batchSize.Width = 175
        ' The items are boxed Integers. ScanClicked reads the choice back through its string form.
        _batchSize.Items.AddRange(New Object() {5000, 10000, 15000, 20000, 25000, 30000, 40000, 50000})
        _batchSize.SelectedItem = 5000
        buttons.Controls.Add(_btnAddFolder)
        buttons.Controls.Add(_btnRemoveFolder)
        buttons.Controls.Add(_includeSubfolders)
        buttons.Controls.Add(New Label With {.Text = "Batch size", .AutoSize = True, .Font = New Font(Font, FontStyle.Bold), .Margin = New Padding(3, 8, 3, 2)})
        buttons.Controls.Add(_batchSize)
        setup.Controls.Add(_folders, 0, 0)
        setup.Controls.Add(buttons, 1, 0)
        root.Controls.Add(setup, 0, 0)

        Dim actionsPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
        _btnScan.Text = "Scan next batch" : _btnScan.Width = 125
        _btnCancel.Text = "Cancel" : _btnCancel.Width = 90 : _btnCancel.Enabled = False
        _btnSelectDuplicates.Text = "Check duplicates (keep one)" : _btnSelectDuplicates.Width = 175 : _btnSelectDuplicates.Enabled = False
        _btnClearChecks.Text = "Clear checks" : _btnClearChecks.Width = 100 : _btnClearChecks.Enabled = False
        _btnRecycle.Text = "Recycle" : _btnRecycle.Width = 100 : _btnRecycle.Enabled = False
        _btnDeletePermanent.Text = "Delete permanently" : _btnDeletePermanent.Width = 135 : _btnDeletePermanent.Enabled = False
        _btnMove.Text = "Move..." : _btnMove.Width = 95 : _btnMove.Enabled = False
        _btnOpenLocation.Text = "Open" : _btnOpenLocation.Width = 90 : _btnOpenLocation.Enabled = False
        actionsPanel.Controls.AddRange(New Control() {_btnScan, _btnCancel, _btnSelectDuplicates, _btnClearChecks, _btnRecycle, _btnDeletePermanent, _btnMove, _btnOpenLocation})
        root.Controls.Add(actionsPanel, 0, 1)

        ConfigureGrid()
        root.Controls.Add(_grid, 0, 2)

        Dim statusPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        statusPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        statusPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 280))
        _status.Dock = DockStyle.Fill : _status.TextAlign = ContentAlignment.MiddleLeft : _status.Text = "Select folders and a batch size, then scan."
        _progress.Dock = DockStyle.Fill : _progress.Minimum = 0 : _progress.Maximum = 100
        statusPanel.Controls.Add(_status, 0, 0)
        statusPanel.Controls.Add(_progress, 1, 0)
        root.Controls.Add(statusPanel, 0, 3)

        _summary.Dock = DockStyle.Fill : _summary.TextAlign = ContentAlignment.MiddleLeft : _summary.Text = "Exact-content video duplicate detection."
        root.Controls.Add(_summary, 0, 4)
    End Sub

    ''' <summary>
    ''' Column order here must match the value order passed to Rows.Add in PopulateGrid. Only the
    ''' checkbox column is editable.
    ''' </summary>
    Private Sub ConfigureGrid()
        _grid.Dock = DockStyle.Fill
        _grid.AllowUserToAddRows = False : _grid.AllowUserToDeleteRows = False : _grid.AutoGenerateColumns = False : _grid.MultiSelect = True
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect : _grid.RowHeadersVisible = False
        _grid.Columns.AddRange(New DataGridViewColumn() {
            New DataGridViewCheckBoxColumn With {.Name = "Checked", .HeaderText = "Delete/Move", .Width = 85},
            New DataGridViewTextBoxColumn With {.Name = "GroupId", .HeaderText = "Group", .Width = 65, .ReadOnly = True},
            New DataGridViewTextBoxColumn With {.Name = "FileName", .HeaderText = "File name", .Width = 260, .ReadOnly = True},
            New DataGridViewTextBoxColumn With {.Name = "Extension", .HeaderText = "Type", .Width = 75, .ReadOnly = True},
            New DataGridViewTextBoxColumn With {.Name = "Size", .HeaderText = "Size", .Width = 95, .ReadOnly = True},
            New DataGridViewTextBoxColumn With {.Name = "Modified", .HeaderText = "Modified", .Width = 145, .ReadOnly = True},
            New DataGridViewTextBoxColumn With {.Name = "Folder", .HeaderText = "Folder", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 260, .ReadOnly = True}})
    End Sub

    Private Sub AddFolderClicked(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog With {.Description = "Select a folder containing videos", .ShowNewFolderButton = False}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Adds the chosen folder only if no existing entry matches it ignoring case, so the
            ' same folder is never scanned twice in one batch.
            If Not _folders.Items.Cast(Of Object)().Any(Function(item) String.Equals(Convert.ToString(item), dialog.SelectedPath, StringComparison.OrdinalIgnoreCase)) Then _folders.Items.Add(dialog.SelectedPath)
        End Using
    End Sub

    Private Sub RemoveFolderClicked(sender As Object, e As EventArgs)
        ' Removes indexes from highest to lowest so each removal does not shift the ones still
        ' pending; with 1 and 3 selected, item 3 goes first, then item 1.
        Dim indexes = _folders.SelectedIndices.Cast(Of Integer)().OrderByDescending(Function(i) i).ToList()
        For Each index In indexes
            _folders.Items.RemoveAt(index)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds all rows from _currentGroups and stores each VideoRecord in the row Tag. Every
    ''' handler that needs the file behind a row reads it from that Tag.
    ''' </summary>
    Private Sub PopulateGrid()
        _grid.Rows.Clear()
        For Each group In _currentGroups
            For Each video In group
                Dim rowIndex = _grid.Rows.Add(False, video.GroupId, video.FileName, video.Extension, video.SizeDisplay, video.LastModified.ToString("yyyy-MM-dd HH:mm:ss"), video.Folder)
                _grid.Rows(rowIndex).Tag = video
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears every check, then in each group keeps the file with the oldest LastModified, breaking
    ''' ties by path ignoring case, and checks the group's other rows. Groups with fewer than two
    ''' files still on disk are left unchecked.
    ''' </summary>
    Private Sub SelectDuplicatesClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Checked").Value = False
        Next
        For Each group In _currentGroups
            Dim existing = group.Where(Function(item) File.Exists(item.FilePath)).ToList()
            If existing.Count <= 1 Then Continue For
            ' Example: for files modified in 2019, 2021 and 2019 again, the two 2019 files tie and
            ' the one whose path sorts first is kept. The other two rows get checked.
            Dim keeper = existing.OrderBy(Function(item) item.LastModified).ThenBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).First()
            For Each row As DataGridViewRow In _grid.Rows
                Dim video = TryCast(row.Tag, VideoRecord)
                ' Rows are matched by GroupId, so RemoveMissingRows must keep ids unique per
                ' group. Any row in the group whose path differs from the keeper's is checked,
                ' including one whose file has since disappeared.
                If video IsNot Nothing AndAlso video.GroupId = keeper.GroupId Then row.Cells("Checked").Value = Not String.Equals(video.FilePath, keeper.FilePath, StringComparison.OrdinalIgnoreCase)
            Next
        Next
    End Sub

    Private Sub ClearChecksClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Checked").Value = False
        Next
    End Sub

    Private Function GetCheckedItems() As List(Of VideoRecord)
        ' Commits a checkbox edit still in progress, otherwise the cell just clicked would not be
        ' counted.
        _grid.EndEdit()
        Dim result As New List(Of VideoRecord)
        For Each row As DataGridViewRow In _grid.Rows
            Dim checked As Boolean = False
            ' An unset cell converts to an empty string, which TryParse rejects, leaving checked
            ' False.
            Boolean.TryParse(Convert.ToString(row.Cells("Checked").Value), checked)
            If checked Then
                Dim video = TryCast(row.Tag, VideoRecord)
                If video IsNot Nothing Then result.Add(video)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns False when any group would lose every file that still exists on disk. Example: a
    ''' group of three with one already missing and the other two checked gives existingCount 2 =
    ''' selectedCount 2, so the action is blocked. Groups with no existing files are ignored.
    ''' </summary>
    Private Function ValidateKeepOnePerGroup(selected As List(Of VideoRecord)) As Boolean
        Dim selectedPaths As New HashSet(Of String)(selected.Select(Function(item) item.FilePath), StringComparer.OrdinalIgnoreCase)
        For Each group In _currentGroups
            Dim existingCount = Enumerable.Count(group, Function(item) File.Exists(item.FilePath))
            Dim selectedCount = Enumerable.Count(group, Function(item) selectedPaths.Contains(item.FilePath) AndAlso File.Exists(item.FilePath))
            If existingCount > 0 AndAlso existingCount = selectedCount Then Return False
        Next
        Return True
    End Function

    Private Sub RecycleClicked(sender As Object, e As EventArgs)
        Dim selectedItems = GetCheckedItems()
        If selectedItems.Count = 0 Then Return
        If Not ValidateKeepOnePerGroup(selectedItems) Then MessageBox.Show(Me, "At least one video must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        ' The default button is No, so pressing Enter does not recycle.
        If MessageBox.Show(Me, $"Send {selectedItems.Count:N0} checked video(s) to the Windows Recycle Bin?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim failed As New List(Of String)
        For Each item In selectedItems
            Try
                ' With ThrowException, cancelling the shell's dialog raises an exception. That
                ' lands in the Catch and the file is reported as failed instead of ending the
                ' loop.
                If File.Exists(item.FilePath) Then FileIO.FileSystem.DeleteFile(item.FilePath, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin, UICancelOption.ThrowException)
            Catch
                failed.Add(item.FilePath)
            End Try
        Next
        ' Recycled files no longer exist at their paths, so this drops them and any group reduced
        ' to one file.
        RemoveMissingRows()
        ' Only the first eight failed paths are listed, to keep the message box a readable size.
        If failed.Count > 0 Then MessageBox.Show(Me, $"Some videos could not be recycled:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub DeletePermanentClicked(sender As Object, e As EventArgs)
        Dim selectedItems = GetCheckedItems()
        If selectedItems.Count = 0 Then Return
        If Not ValidateKeepOnePerGroup(selectedItems) Then MessageBox.Show(Me, "At least one video must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        If MessageBox.Show(Me, $"Permanently delete {selectedItems.Count:N0} checked video(s)? This cannot be undone.", "Permanent delete", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim failed As New List(Of String)
        For Each item In selectedItems
            Try
                ' Deletes outright with no Recycle Bin copy. Files already gone are skipped
                ' silently rather than counted as failures.
                If File.Exists(item.FilePath) Then File.Delete(item.FilePath)
            Catch
                failed.Add(item.FilePath)
            End Try
        Next
        RemoveMissingRows()
        If failed.Count > 0 Then MessageBox.Show(Me, $"Some videos could not be permanently deleted:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub MoveClicked(sender As Object, e As EventArgs)
        Dim selectedItems = GetCheckedItems()
        If selectedItems.Count = 0 Then Return
        If Not ValidateKeepOnePerGroup(selectedItems) Then MessageBox.Show(Me, "At least one video must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        Dim failed As New List(Of String)
        Using dialog As New FolderBrowserDialog With {.Description = "Move checked duplicate videos to this folder", .ShowNewFolderButton = True}
            ' Cancelling the folder choice returns before anything is moved or the grid is
            ' refreshed.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            For Each item In selectedItems
                Try
                    ' GetUniqueDestination avoids overwriting a same-named file in the target
                    ' folder. The moved file vanishes from its old path, so RemoveMissingRows
                    ' treats it like a deleted one.
                    If File.Exists(item.FilePath) Then File.Move(item.FilePath, GetUniqueDestination(dialog.SelectedPath, Path.GetFileName(item.FilePath)))
                Catch
                    failed.Add(item.FilePath)
                End Try
            Next
        End Using
        RemoveMissingRows()
        If failed.Count > 0 Then MessageBox.Show(Me, $"Some videos could not be moved:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Keeps only files still on disk and drops groups left with one file or none. It then
    ''' renumbers groups from 1 in list order, rewriting GroupId on the shared VideoRecord objects,
    ''' before rebuilding the grid and button states.
    ''' </summary>
    Private Sub RemoveMissingRows()
        Dim updatedGroups As New List(Of List(Of VideoRecord))
        For Each group In _currentGroups
            Dim existingGroup = group.Where(Function(item) File.Exists(item.FilePath)).ToList()
            If existingGroup.Count > 1 Then updatedGroups.Add(existingGroup)
        Next
        _currentGroups = updatedGroups
        Dim nextGroupId As Integer = 1
        For Each group In _currentGroups
            For Each video In group : video.GroupId = nextGroupId : Next
            nextGroupId += 1
        Next
        PopulateGrid()
        UpdateActionButtons()
    End Sub

    Private Sub OpenLocationClicked(sender As Object, e As EventArgs)
        If _grid.SelectedRows.Count = 0 Then Return
        Dim video = TryCast(_grid.SelectedRows(0).Tag, VideoRecord)
        ' Uses only the first selected row. Explorer's /select switch opens the containing folder
        ' with the file highlighted, and the path is quoted so spaces survive.
        If video IsNot Nothing AndAlso File.Exists(video.FilePath) Then Process.Start(New ProcessStartInfo With {.FileName = "explorer.exe", .Arguments = $"/select,""{video.FilePath}""", .UseShellExecute = True})
    End Sub

    Private Sub GridCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 when the header is double-clicked, so that case is ignored here.
        If e.RowIndex < 0 OrElse e.RowIndex >= _grid.Rows.Count Then Return
        Dim video = TryCast(_grid.Rows(e.RowIndex).Tag, VideoRecord)
        ' Shell execution opens the video in whatever application is registered for its extension.
        If video IsNot Nothing AndAlso File.Exists(video.FilePath) Then Process.Start(New ProcessStartInfo With {.FileName = video.FilePath, .UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' Returns folder\fileName if free. Otherwise it tries "name (2).ext", "name (3).ext" and so
    ''' on; with clip.mp4 and "clip (2).mp4" both present, the result is "clip (3).mp4".
    ''' </summary>
    Private Shared Function GetUniqueDestination(folder As String, fileName As String) As String
        Dim destination = Path.Combine(folder, fileName)
        If Not File.Exists(destination) Then Return destination
        Dim baseName = Path.GetFileNameWithoutExtension(fileName)
        Dim extension = Path.GetExtension(fileName)
        Dim index As Integer = 2
        Do
            destination = Path.Combine(folder, $"{baseName} ({index}){extension}")
            index += 1
        Loop While File.Exists(destination)
        Return destination
    End Function

    Private Sub CancelClicked(sender As Object, e As EventArgs)
        If _cancelSource IsNot Nothing Then _cancelSource.Cancel()
    End Sub

    ''' <summary>
    ''' Entering a scan disables every result action. Leaving one does not re-enable them, which is
    ''' why callers follow it with UpdateActionButtons.
    ''' </summary>
    Private Sub SetScanningState(scanning As Boolean)
        _btnScan.Enabled = Not scanning : _btnCancel.Enabled = scanning : _btnAddFolder.Enabled = Not scanning
        _btnRemoveFolder.Enabled = Not scanning : _includeSubfolders.Enabled = Not scanning : _batchSize.Enabled = Not scanning
        If scanning Then _btnSelectDuplicates.Enabled = False : _btnClearChecks.Enabled = False : _btnRecycle.Enabled = False : _btnDeletePermanent.Enabled = False : _btnMove.Enabled = False : _btnOpenLocation.Enabled = False
    End Sub

    Private Sub UpdateActionButtons()
        ' Any visible row enables all actions. The grid only ever holds rows from groups, so rows
        ' imply groups.
        Dim hasGroups As Boolean = _grid.Rows.Count > 0
        _btnSelectDuplicates.Enabled = hasGroups : _btnClearChecks.Enabled = hasGroups : _btnRecycle.Enabled = hasGroups : _btnDeletePermanent.Enabled = hasGroups : _btnMove.Enabled = hasGroups : _btnOpenLocation.Enabled = hasGroups
    End Sub

    ''' <summary>
    ''' Divides by 1024 until the value drops below 1024 or the unit reaches TB. Example: 1536 gives
    ''' "1.50 KB", while 500 stays "500 B" with no decimals.
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        Dim value = CDbl(bytes) : Dim units = New String() {"B", "KB", "MB", "GB", "TB"} : Dim unitIndex = 0
        Do While value >= 1024 AndAlso unitIndex < units.Length - 1
            value /= 1024 : unitIndex += 1
        Loop
        Return If(unitIndex = 0, $"{bytes:N0} {units(unitIndex)}", $"{value:N2} {units(unitIndex)}")
    End Function

    Private Sub VideoFinderFormClosing(sender As Object, e As FormClosingEventArgs)
        ' Signals a running scan to stop when the window closes; the form does not wait for the
        ' scan to finish.
        If _cancelSource IsNot Nothing Then _cancelSource.Cancel()
    End Sub

    ''' <summary>
    ''' Async Sub, so the UI stays responsive while ScanBatch runs on the thread pool. Any exception
    ''' must be caught here, since nothing awaits this handler.
    ''' </summary>
    Private Async Sub ScanClicked(sender As Object, e As EventArgs)
        Dim folders = _folders.Items.Cast(Of Object)().Select(Function(item) Convert.ToString(item)).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToList()
        If folders.Count = 0 Then MessageBox.Show(Me, "Add at least one folder.", "No folder selected", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return

        ' A finished round blocks further scans until the user agrees to forget every examined
        ' path. Declining leaves the state unchanged.
        If _roundReachedEnd Then
            If MessageBox.Show(Me, $"The complete video collection was reached.{Environment.NewLine}{Environment.NewLine}Start a new round from the beginning?", "Start new round", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            _examinedPaths.Clear()
            _roundReachedEnd = False
        End If

        Dim batchSize As Integer = 5000
        ' A failed parse sets batchSize to 0, which the next line turns back into 5000.
        Integer.TryParse(Convert.ToString(_batchSize.SelectedItem), batchSize)
        If batchSize <= 0 Then batchSize = 5000

        SetScanningState(True)
        ' Old results are cleared before scanning, so a failed or cancelled scan leaves an empty
        ' grid rather than stale groups.
        _grid.Rows.Clear()
        _currentGroups.Clear()
        _progress.Value = 0
        _cancelSource = New CancellationTokenSource()
        Dim token = _cancelSource.Token
        ' The worker gets its own copy, so the background thread never reads the set the UI thread
        ' updates.
        Dim alreadyExamined = New HashSet(Of String)(_examinedPaths, StringComparer.OrdinalIgnoreCase)
        Dim includeSubfolders = _includeSubfolders.Checked

        ' Progress is created on the UI thread, so this callback runs there and can touch
        ' controls. The percent is clamped because the bar rejects values outside 0 to 100.
        Dim progress As New Progress(Of ScanProgressInfo)(Sub(info)
                                                              _status.Text = info.Message
                                                              _progress.Value = Math.Max(0, Math.Min(100, info.Percent))
                                                          End Sub)

        Try
            Dim scanner As New VideoScanner()
            Dim result = Await Task.Run(Function() scanner.ScanBatch(folders, includeSubfolders, alreadyExamined, batchSize, progress, token))

            ' A scan that stops on cancellation without throwing still returns here. Its examined
            ' paths are not recorded, so those files come up again in the next batch.
            If token.IsCancellationRequested Then
                _status.Text = "Scan cancelled."
                _progress.Value = 0
                Return
            End If

            For Each path In result.ExaminedFilePaths
                _examinedPaths.Add(path)
            Next
            _roundReachedEnd = result.ReachedEnd
            _currentGroups = result.Groups

            PopulateGrid()

            Dim totalFiles = _currentGroups.Sum(Function(group) group.Count)
            ' Assumes every file in a group has the size of the first. Example: three copies of a
            ' 100 MB video count as 200 MB reclaimable, since one copy is kept.
            Dim reclaimable = _currentGroups.Sum(Function(group) If(group.Count <= 1, 0L, group(0).SizeBytes * (group.Count - 1)))
            _summary.Text = $"{_currentGroups.Count:N0} duplicate group(s), {totalFiles:N0} files, up to {FormatBytes(reclaimable)} reclaimable."
            ' Zero files loaded means the scanner found nothing unexamined; the next click then
            ' offers a new round if ReachedEnd was set.
            If result.FilesLoaded = 0 Then
                _status.Text = "No more unprocessed videos. This round is finished."
            ElseIf _currentGroups.Count > 0 Then
                _status.Text = $"Batch complete. {result.FilesLoaded:N0} videos checked. Review/recycle/delete duplicates, then click 'Scan next batch'."
            Else
                _status.Text = $"Batch complete. {result.FilesLoaded:N0} videos checked with no duplicates. Click 'Scan next batch'."
            End If
            If result.ReachedEnd Then _status.Text &= " This was the final video batch of this round."

        Catch ex As OperationCanceledException
            _status.Text = "Scan cancelled." : _progress.Value = 0
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Scan error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _status.Text = "Scan failed." : _progress.Value = 0
        Finally
            ' Both statements belong to the If, so the source is disposed and cleared only when
            ' one exists.
            If _cancelSource IsNot Nothing Then _cancelSource.Dispose() : _cancelSource = Nothing
            ' Runs on every outcome, including success, cancellation and error, so the scan
            ' buttons are always restored and the action buttons reflect whatever the grid now
            ' shows.
            SetScanningState(False) : UpdateActionButtons()
        End Try
    End Sub

End Class
