' Lets the user choose root folders, scan them one numbered batch at a time for duplicate groups
' returned by DocumentScanner, and then check, recycle, move or permanently delete the extra
' copies. ScanClicked runs the scan on a worker task and stores the groups in _currentGroups.
' PopulateGrid turns those groups into grid rows, and each row carries its DocumentRecord in Tag.
' Every file action reads checked rows through GetCheckedItems and refuses a selection that would
' empty a group (ValidateKeepOnePerGroup). It then calls RemoveMissingRows, which prunes vanished
' files, drops groups left with one member, renumbers and rebuilds the grid. _nextStartIndex and
' _lastBatchReachedEnd carry the batch position between scans, and only a completed, uncancelled
' scan that loaded files advances it.
Imports System.IO
Imports System.Threading

Partial Public NotInheritable Class DocumentFinderForm

    ''' <summary>
    ''' Non-Nothing only while a scan runs: ScanClicked creates it and its Finally disposes it and
    ''' clears it. That is why CancelClicked and the closing handler test it for Nothing before
    ''' calling Cancel.
    ''' </summary>
    Private _cancelSource As CancellationTokenSource
    ''' <summary>
    ''' Each inner list is one duplicate group, and the grid is always rebuilt from this list.
    ''' RemoveMissingRows replaces it with a pruned copy that keeps only groups of two or more files
    ''' still on disk.
    ''' </summary>
    Private _currentGroups As List(Of List(Of DocumentRecord)) = New List(Of List(Of DocumentRecord))()
    ''' <summary>
    ''' Zero-based index of the first file of the next batch. It is set from the result's
    ''' EndIndexExclusive after a successful scan and reset to 0 when the user starts a new round.
    ''' </summary>
    Private _nextStartIndex As Long = 0
    ''' <summary>
    ''' Set when a scan loads no files or reports ReachedEnd. The next Scan click then asks before
    ''' restarting at position 0.
    ''' </summary>
    Private _lastBatchReachedEnd As Boolean = False

    ''' <summary>
    ''' BuildUi runs first so every control has its layout and initial state before its handler is
    ''' attached. The FormClosing handler cancels a running scan.
    ''' </summary>
    Public Sub New()
        Text = "Duplicate Office Document Finder"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1000, 650)
        Size = New Size(1400, 850)

        BuildUi()

        AddHandler _btnAddFolder.Click, AddressOf AddFolderClicked
        AddHandler _btnRemoveFolder.Click, AddressOf RemoveFolderClicked
        AddHandler _btnScan.Click, AddressOf ScanClicked
        AddHandler _btnCancel.Click, AddressOf CancelClicked
        AddHandler _btnSelectDuplicates.Click, AddressOf SelectDuplicatesClicked
        AddHandler _btnClearChecks.Click, AddressOf ClearChecksClicked
        AddHandler _btnRecycle.Click, AddressOf RecycleClicked
        AddHandler _btnMove.Click, AddressOf MoveClicked
        AddHandler _btnOpenLocation.Click, AddressOf OpenLocationClicked
        AddHandler _btnDeletePermanent.Click, AddressOf DeletePermanentClicked
        AddHandler _grid.CellDoubleClick, AddressOf GridCellDoubleClick
        AddHandler FormClosing, AddressOf DocumentFinderFormClosing
    End Sub

    ''' <summary>
    ''' Builds a five-row table from top to bottom: folder list with options (175 px), action
    ''' buttons (52 px), the grid taking all remaining height, status text with progress bar (38 px)
    ''' and summary line (30 px).
    ''' </summary>
    Private Sub BuildUi()
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(10)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 175))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        Controls.Add(layout)

        Dim topPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220))

        _folders.Dock = DockStyle.Fill
        _folders.SelectionMode = SelectionMode.MultiExtended

        Dim buttonsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(6),
            .AutoScroll = True
        }
        With buttonsPanel
            _btnAddFolder.Text = "Add Folder..."
            _btnAddFolder.Width = 150
            _btnRemoveFolder.Text = "Remove Folder"
            _btnRemoveFolder.Width = 150
            _includeSubfolders.Text = "Include subfolders"
            _includeSubfolders.Checked = True
            _includeSubfolders.AutoSize = True

            _batchSize.DropDownStyle = ComboBoxStyle.DropDownList
            _batchSize.Width = 170
            ' Items are integers. ScanClicked reads the selection back by converting it to text
            ' and parsing it, and falls back to DefaultBatchSize when that fails or gives zero or
            ' less.
            _batchSize.Items.AddRange(New Object() {5000, 10000, 15000, 20000, 25000, 30000, 40000, 50000})
            _batchSize.SelectedItem = DocumentScanner.DefaultBatchSize

            .Controls.Add(_btnAddFolder)
            .Controls.Add(_btnRemoveFolder)
            .Controls.Add(_includeSubfolders)
            .Controls.Add(New Label() With {
                .Text = "Batch size",
                .AutoSize = True,
                .Margin = New Padding(3, 8, 3, 2),
                .Font = New Font(Font, FontStyle.Bold)
            })
            .Controls.Add(_batchSize)
        End With

        topPanel.Controls.Add(_folders, 0, 0)
        topPanel.Controls.Add(buttonsPanel, 1, 0)
        layout.Controls.Add(topPanel, 0, 0)

        Dim actionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }
        _btnScan.Text = "Scan next batch"
        _btnScan.Width = 145
        _btnCancel.Text = "Cancel"
        _btnCancel.Width = 100
        ' Every action button except Scan starts disabled. UpdateActionButtons enables them only
        ' once the grid holds rows.
        _btnCancel.Enabled = False
        _btnSelectDuplicates.Text = "Check duplicates (keep one)"
        _btnSelectDuplicates.Width = 175
        _btnSelectDuplicates.Enabled = False
        _btnClearChecks.Text = "Clear checks"
        _btnClearChecks.Width = 110
        _btnClearChecks.Enabled = False
        _btnRecycle.Text = "Recycle checked"
        _btnRecycle.Width = 120
        _btnRecycle.Enabled = False
        _btnMove.Text = "Move checked..."
        _btnMove.Width = 120
        _btnMove.Enabled = False
        _btnOpenLocation.Text = "Open location"
        _btnOpenLocation.Width = 110
        _btnOpenLocation.Enabled = False
        _btnDeletePermanent.Text = "Delete permanently"
        _btnDeletePermanent.Width = 135
        _btnDeletePermanent.Enabled = False
        actionsPanel.Controls.Add(_btnScan)
        actionsPanel.Controls.Add(_btnCancel)
        actionsPanel.Controls.Add(_btnSelectDuplicates)
        actionsPanel.Controls.Add(_btnClearChecks)
        actionsPanel.Controls.Add(_btnRecycle)
        actionsPanel.Controls.Add(_btnMove)
        actionsPanel.Controls.Add(_btnOpenLocation)
        actionsPanel.Controls.Add(_btnDeletePermanent)
        layout.Controls.Add(actionsPanel, 0, 1)

        ConfigureGrid()
        layout.Controls.Add(_grid, 0, 2)

        Dim statusPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        statusPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        statusPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 280))
        _status.Dock = DockStyle.Fill
        _status.TextAlign = ContentAlignment.MiddleLeft
        _status.Text = "Scan 5,000 files, review/recycle duplicates, then click Scan next batch."
        _progress.Dock = DockStyle.Fill
        _progress.Minimum = 0
        _progress.Maximum = 100
        statusPanel.Controls.Add(_status, 0, 0)
        statusPanel.Controls.Add(_progress, 1, 0)
        layout.Controls.Add(statusPanel, 0, 3)

        Dim bottomPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        bottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        bottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        _summary.Dock = DockStyle.Fill
        _summary.TextAlign = ContentAlignment.MiddleLeft
        _summary.Text = "No scan results."
        _extensions.Dock = DockStyle.Fill
        _extensions.TextAlign = ContentAlignment.MiddleRight
        _extensions.AutoEllipsis = True
        _extensions.Text = "Exact-content matching • Office/PDF/legacy extensions"
        bottomPanel.Controls.Add(_summary, 0, 0)
        bottomPanel.Controls.Add(_extensions, 1, 0)
        layout.Controls.Add(bottomPanel, 0, 4)
    End Sub

    ''' <summary>
    ''' Rows.Add in PopulateGrid passes values by column index, so the order of the AddRange array
    ''' must match that call. User reordering only changes display order, not index. Only the
    ''' Checked column is editable. Other handlers look columns up by these names.
    ''' </summary>
    Private Sub ConfigureGrid()
        _grid.Dock = DockStyle.Fill
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        _grid.AllowUserToOrderColumns = True
        _grid.MultiSelect = True
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.AutoGenerateColumns = False
        _grid.RowHeadersVisible = False

        Dim checkedColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "Checked",
            .HeaderText = "Delete/Move",
            .Width = 85
        }
        Dim groupColumn As New DataGridViewTextBoxColumn() With {
            .Name = "GroupId",
            .HeaderText = "Group",
            .Width = 65,
            .ReadOnly = True
        }
        Dim nameColumn As New DataGridViewTextBoxColumn() With {
            .Name = "FileName",
            .HeaderText = "File name",
            .Width = 260,
            .ReadOnly = True
        }
        Dim extensionColumn As New DataGridViewTextBoxColumn() With {
            .Name = "Extension",
            .HeaderText = "Type",
            .Width = 75,
            .ReadOnly = True
        }
        Dim sizeColumn As New DataGridViewTextBoxColumn() With {
            .Name = "Size",
            .HeaderText = "Size",
            .Width = 90,
            .ReadOnly = True
        }
        Dim modifiedColumn As New DataGridViewTextBoxColumn() With {
            .Name = "Modified",
            .HeaderText = "Modified",
            .Width = 145,
            .ReadOnly = True
        }
        Dim folderColumn As New DataGridViewTextBoxColumn() With {
            .Name = "Folder",
            .HeaderText = "Folder",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 250,
            .ReadOnly = True
        }
        ' The hidden full path keeps the whole location in the row, while the visible Folder
        ' column is the one that stretches to fill the width.
        Dim pathColumn As New DataGridViewTextBoxColumn() With {
            .Name = "FilePath",
            .HeaderText = "Full path",
            .Visible = False,
            .ReadOnly = True
        }
        _grid.Columns.AddRange(New DataGridViewColumn() {checkedColumn, groupColumn, nameColumn, extensionColumn, sizeColumn, modifiedColumn, folderColumn, pathColumn})
    End Sub

    ''' <summary>
    ''' Adds the chosen folder only if no listed entry equals it ignoring case, so a path picked
    ''' twice appears once. ScanClicked still deduplicates again before scanning.
    ''' </summary>
    Private Sub AddFolderClicked(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog() With {
            .Description = "Select a folder containing Office documents and PDFs",
            .ShowNewFolderButton = False
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim path = dialog.SelectedPath
            If Not _folders.Items.Cast(Of Object)().Any(Function(item) String.Equals(Convert.ToString(item), path, StringComparison.OrdinalIgnoreCase)) Then
                _folders.Items.Add(path)
            End If
        End Using
    End Sub

    Private Sub RemoveFolderClicked(sender As Object, e As EventArgs)
        ' The indices are snapshotted with ToList and removed from highest to lowest, because each
        ' RemoveAt shifts later items and changes SelectedIndices. With 1 and 3 selected, removing
        ' 1 first would move the old item 3 to index 2.
        For Each folderIndex In _folders.SelectedIndices.Cast(Of Integer)().OrderByDescending(Function(index) index).ToList()
            _folders.Items.RemoveAt(folderIndex)
        Next
    End Sub

    ''' <summary>
    ''' Every row starts unchecked. Tag holds the DocumentRecord so the action handlers work on the
    ''' record rather than on cell text.
    ''' </summary>
    Private Sub PopulateGrid()
        _grid.Rows.Clear()
        For Each group In _currentGroups
            For Each item In group
                Dim rowIndex = _grid.Rows.Add(False, item.GroupId, item.FileName, item.Extension, item.SizeDisplay,
                                              item.LastModified.ToString("yyyy-MM-dd HH:mm:ss"), item.Folder, item.FilePath)
                _grid.Rows(rowIndex).Tag = item
            Next
        Next
    End Sub

    ''' <summary>
    ''' Only signals the token. ScanClicked notices the cancellation after the worker returns or
    ''' throws, and then resets the status and progress.
    ''' </summary>
    Private Sub CancelClicked(sender As Object, e As EventArgs)
        If _cancelSource IsNot Nothing Then
            _cancelSource.Cancel()
            _status.Text = "Cancelling..."
        End If
    End Sub

    ''' <summary>
    ''' All checks are cleared first. Then, for each group, only files still on disk are considered.
    ''' The one with the earliest LastModified is kept (ties broken by path, ignoring case) and
    ''' every other row with that GroupId is checked. For example, an older a.docx and a newer
    ''' b.docx leave a unchecked and b checked. Groups with one or no existing file stay unchecked.
    ''' </summary>
    Private Sub SelectDuplicatesClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Checked").Value = False
        Next

        For Each group In _currentGroups
            Dim existing = group.Where(Function(item) File.Exists(item.FilePath)).ToList()
            If existing.Count <= 1 Then Continue For

            Dim keep = existing.OrderBy(Function(item) item.LastModified).ThenBy(Function(item) item.FilePath, StringComparer.OrdinalIgnoreCase).First()
            For Each row As DataGridViewRow In _grid.Rows
                Dim item = TryCast(row.Tag, DocumentRecord)
                ' Rows are matched to the group by GroupId, which RenumberAndRebuildGrid keeps
                ' unique per group.
                If item IsNot Nothing AndAlso item.GroupId = keep.GroupId Then
                    row.Cells("Checked").Value = Not String.Equals(item.FilePath, keep.FilePath, StringComparison.OrdinalIgnoreCase)
                End If
            Next
        Next
    End Sub

    Private Sub ClearChecksClicked(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            row.Cells("Checked").Value = False
        Next
    End Sub

    Private Function GetCheckedItems() As List(Of DocumentRecord)
        ' EndEdit commits a checkbox the user has just clicked but not yet left. Without it, that
        ' cell would still report its old value.
        _grid.EndEdit()
        Dim result As New List(Of DocumentRecord)()

        For Each row As DataGridViewRow In _grid.Rows
            Dim isChecked As Boolean = False
            ' The value is parsed as text, so Nothing or anything that is not "True" or "False"
            ' counts as unchecked.
            If row.Cells("Checked").Value IsNot Nothing Then Boolean.TryParse(Convert.ToString(row.Cells("Checked").Value), isChecked)
            If isChecked Then
                Dim item = TryCast(row.Tag, DocumentRecord)
                If item IsNot Nothing Then result.Add(item)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns False as soon as any group would lose every file that still exists. Missing files
    ''' are ignored on both sides. Example: in a group of three where one file is already gone and
    ''' both others are checked, existing is 2 and selected is 2, so the action is blocked. A group
    ''' with no existing files never blocks.
    ''' </summary>
    Private Function ValidateKeepOnePerGroup(selected As List(Of DocumentRecord)) As Boolean
        Dim selectedPaths = New HashSet(Of String)(selected.Select(Function(item) item.FilePath), StringComparer.OrdinalIgnoreCase)
        For Each group In _currentGroups
            Dim existingCount = Enumerable.Count(group, Function(item) File.Exists(item.FilePath))
            Dim selectedCount = Enumerable.Count(group, Function(item) selectedPaths.Contains(item.FilePath) AndAlso File.Exists(item.FilePath))
            If existingCount > 0 AndAlso selectedCount = existingCount Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Validation happens before the confirmation, and the default button is No. Each file has its
    ''' own Try, so one failure does not stop the rest. Files that disappeared after being checked
    ''' are skipped silently.
    ''' </summary>
    Private Sub RecycleClicked(sender As Object, e As EventArgs)
        Dim items = GetCheckedItems()
        If items.Count = 0 Then Return
        If Not ValidateKeepOnePerGroup(items) Then
            MessageBox.Show(Me, "At least one file must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If MessageBox.Show(Me, $"Send {items.Count:N0} checked file(s) to the Windows Recycle Bin?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim failed As New List(Of String)()
        For Each item In items
            Try
                ' With ThrowException, cancelling the shell's error dialog raises an exception.
                ' The Catch records that path as failed.
                If File.Exists(item.FilePath) Then FileIO.FileSystem.DeleteFile(item.FilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
            Catch
                failed.Add(item.FilePath)
            End Try
        Next
        ' Runs whether or not some files failed, so the grid and groups always reflect what is
        ' still on disk. Only the first eight failed paths are listed.
        RemoveMissingRows()

        If failed.Count > 0 Then
            MessageBox.Show(Me, $"Some files could not be recycled:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' The same checked-item and keep-one rules apply as for recycling, but the user picks the
    ''' target folder instead of confirming. Moved files no longer exist at their old paths, so
    ''' RemoveMissingRows drops them from the grid.
    ''' </summary>
    Private Sub MoveClicked(sender As Object, e As EventArgs)
        Dim items = GetCheckedItems()
        If items.Count = 0 Then Return
        If Not ValidateKeepOnePerGroup(items) Then
            MessageBox.Show(Me, "At least one file must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using dialog As New FolderBrowserDialog() With {
            .Description = "Move checked duplicate documents to this folder",
            .ShowNewFolderButton = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim failed As New List(Of String)()
            For Each item In items
                Try
                    If Not File.Exists(item.FilePath) Then Continue For
                    ' Name clashes in the target folder are resolved by GetUniqueDestination
                    ' rather than overwriting. A move that still fails lands in the Catch.
                    Dim target = GetUniqueDestination(dialog.SelectedPath, Path.GetFileName(item.FilePath))
                    File.Move(item.FilePath, target)
                Catch
                    failed.Add(item.FilePath)
                End Try
            Next

            RemoveMissingRows()

            If failed.Count > 0 Then
                MessageBox.Show(Me, $"Some files could not be moved:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' File.Delete bypasses the Recycle Bin. For that reason the confirmation warns that the action
    ''' cannot be undone and defaults to No.
    ''' </summary>
    Private Sub DeletePermanentClicked(sender As Object, e As EventArgs)
        Dim items = GetCheckedItems()
        If items.Count = 0 Then Return
        If Not ValidateKeepOnePerGroup(items) Then
            MessageBox.Show(Me, "At least one file must remain in every duplicate group.", "Selection blocked", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show(Me, $"Permanently delete {items.Count:N0} checked file(s)? This cannot be undone.", "Permanent delete", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim failed As New List(Of String)()
        For Each item In items
            Try
                If File.Exists(item.FilePath) Then File.Delete(item.FilePath)
            Catch
                failed.Add(item.FilePath)
            End Try
        Next

        RemoveMissingRows()
        If failed.Count > 0 Then
            MessageBox.Show(Me, $"Some files could not be permanently deleted:{Environment.NewLine}{String.Join(Environment.NewLine, failed.Take(8))}", "Completed with errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub RemoveMissingRows()
        ' Walks backwards so RemoveAt does not shift rows that have not been visited yet. A row is
        ' dropped if it has no record or its file no longer exists.
        For index = _grid.Rows.Count - 1 To 0 Step -1
            Dim item = TryCast(_grid.Rows(index).Tag, DocumentRecord)
            If item Is Nothing OrElse Not File.Exists(item.FilePath) Then _grid.Rows.RemoveAt(index)
        Next

        ' Rows without a record yield an empty string, which the Where filters out. The set
        ' therefore holds only real paths, compared ignoring case.
        Dim remainingPaths = New HashSet(Of String)(_grid.Rows.Cast(Of DataGridViewRow)().Select(Function(row)
                                                                                                    Dim item = TryCast(row.Tag, DocumentRecord)
                                                                                                    If item Is Nothing Then
                                                                                                        Return String.Empty
                                                                                                    Else
                                                                                                        Return item.FilePath
                                                                                                    End If
                                                                                                 End Function).Where(Function(value) value.Length > 0), StringComparer.OrdinalIgnoreCase)
        Dim updatedGroups As New List(Of List(Of DocumentRecord))()
        For Each group In _currentGroups
            ' A group survives only with more than one remaining existing file, since a lone file
            ' is no longer a duplicate.
            Dim remaining = group.Where(Function(item) remainingPaths.Contains(item.FilePath) AndAlso File.Exists(item.FilePath)).ToList()
            If remaining.Count > 1 Then updatedGroups.Add(remaining)
        Next
        _currentGroups = updatedGroups
        RenumberAndRebuildGrid()
    End Sub

    ''' <summary>
    ''' Numbers the groups 1, 2, 3… in list order, changing the records in place. After groups drop
    ''' out the ids stay consecutive and unique, which SelectDuplicatesClicked relies on. The
    ''' summary is then recomputed from the surviving groups.
    ''' </summary>
    Private Sub RenumberAndRebuildGrid()
        Dim groupId = 1
        For Each group In _currentGroups
            For Each item In group
                item.GroupId = groupId
            Next
            groupId += 1
        Next

        PopulateGrid()
        UpdateActionButtons()
        Dim duplicateFiles = _currentGroups.Sum(Function(group) group.Count)
        _summary.Text = $"{_currentGroups.Count:N0} duplicate group(s), {duplicateFiles:N0} duplicate files currently shown."
    End Sub

    ''' <summary>
    ''' Uses only the first selected row. If the file exists, Explorer opens with it highlighted. If
    ''' only its folder exists, that folder opens. Otherwise nothing happens.
    ''' </summary>
    Private Sub OpenLocationClicked(sender As Object, e As EventArgs)
        If _grid.SelectedRows.Count = 0 Then Return
        Dim item = TryCast(_grid.SelectedRows(0).Tag, DocumentRecord)
        If item Is Nothing Then Return
        Try
            If File.Exists(item.FilePath) Then
                Process.Start(New ProcessStartInfo() With {.FileName = "explorer.exe", .Arguments = $"/select,""{item.FilePath}""", .UseShellExecute = True})
            ElseIf Directory.Exists(item.Folder) Then
                Process.Start(New ProcessStartInfo() With {.FileName = item.Folder, .UseShellExecute = True})
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Unable to open location", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GridCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A header double-click reports RowIndex -1, which is ignored here. Otherwise the file
        ' opens in its associated application through the shell.
        If e.RowIndex < 0 OrElse e.RowIndex >= _grid.Rows.Count Then Return
        Dim item = TryCast(_grid.Rows(e.RowIndex).Tag, DocumentRecord)
        If item Is Nothing OrElse Not File.Exists(item.FilePath) Then Return
        Try
            Process.Start(New ProcessStartInfo() With {.FileName = item.FilePath, .UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Unable to open file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the plain name if nothing, file or directory, exists there. Otherwise it tries
    ''' numbered names from 2 upward. Example: if report.docx and report (2).docx both exist, the
    ''' result is report (3).docx.
    ''' </summary>
    Private Shared Function GetUniqueDestination(folder As String, fileName As String) As String
        Dim destination = Path.Combine(folder, fileName)
        If Not File.Exists(destination) AndAlso Not Directory.Exists(destination) Then Return destination
        Dim stem = Path.GetFileNameWithoutExtension(fileName)
        Dim extension = Path.GetExtension(fileName)
        Dim counter = 2
        Do
            destination = Path.Combine(folder, $"{stem} ({counter}){extension}")
            counter += 1
        Loop While File.Exists(destination) OrElse Directory.Exists(destination)
        Return destination
    End Function

    ''' <summary>
    ''' Locks folders, batch size and the subfolder option while scanning, so the inputs cannot
    ''' change mid-scan. Ending a scan does not re-enable the action buttons; UpdateActionButtons
    ''' decides that from the row count.
    ''' </summary>
    Private Sub SetScanningState(scanning As Boolean)
        _btnScan.Enabled = Not scanning
        _btnCancel.Enabled = scanning
        _btnAddFolder.Enabled = Not scanning
        _btnRemoveFolder.Enabled = Not scanning
        _includeSubfolders.Enabled = Not scanning
        _batchSize.Enabled = Not scanning
        If scanning Then
            _btnSelectDuplicates.Enabled = False
            _btnClearChecks.Enabled = False
            _btnRecycle.Enabled = False
            _btnMove.Enabled = False
            _btnOpenLocation.Enabled = False
            _btnDeletePermanent.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' All six actions share one rule: enabled exactly when the grid has at least one row.
    ''' </summary>
    Private Sub UpdateActionButtons()
        Dim hasRows = _grid.Rows.Count > 0
        _btnSelectDuplicates.Enabled = hasRows
        _btnClearChecks.Enabled = hasRows
        _btnRecycle.Enabled = hasRows
        _btnMove.Enabled = hasRows
        _btnOpenLocation.Enabled = hasRows
        _btnDeletePermanent.Enabled = hasRows
    End Sub
    ''' <summary>
    ''' Divides by 1024 until the value drops below 1024 or TB is reached. Example: 1,572,864 bytes
    ''' gives 1,536 KB, then "1.50 MB". Values under 1024 print as whole bytes, such as "512 B".
    ''' Values beyond the last unit stay in TB, such as "2,048.00 TB".
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        Dim value = CDbl(bytes)
        Dim units = New String() {"B", "KB", "MB", "GB", "TB"}
        Dim unit = 0
        While value >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        End While
        If unit = 0 Then Return $"{bytes:N0} {units(unit)}"
        Return $"{value:N2} {units(unit)}"
    End Function

    ''' <summary>
    ''' Only requests cancellation and does not wait, so closing is not blocked by a running scan.
    ''' </summary>
    Private Sub DocumentFinderFormClosing(sender As Object, e As FormClosingEventArgs)
        If _cancelSource IsNot Nothing Then _cancelSource.Cancel()
    End Sub

    Private Async Sub ScanClicked(sender As Object, e As EventArgs)
        ' Roots are deduplicated ignoring case and blank entries are skipped.
        Dim roots = _folders.Items.Cast(Of Object)().Select(Function(item) Convert.ToString(item)).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If roots.Count = 0 Then
            MessageBox.Show(Me, "Add at least one folder to scan.", "No folder selected", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Once the end has been reached, the next click restarts from position 0 only if the user
        ' agrees; the prompt defaults to No.
        If _lastBatchReachedEnd Then
            If MessageBox.Show(Me, "The complete document collection was reached." & Environment.NewLine & Environment.NewLine &
                               "Start a new round again from the first 5,000 files?", "Start new round",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
            _nextStartIndex = 0
            _lastBatchReachedEnd = False
        End If

        SetScanningState(True)
        ' Earlier results are cleared before scanning, so any unhandled duplicates from the
        ' previous batch leave the grid.
        _grid.Rows.Clear()
        _currentGroups.Clear()
        _progress.Value = 0
        ' Integer.TryParse sets batchCount to 0 when parsing fails, so the check below is what
        ' restores the default.
        Dim batchCount = DocumentScanner.DefaultBatchSize
        Integer.TryParse(Convert.ToString(_batchSize.SelectedItem), batchCount)
        If batchCount <= 0 Then batchCount = DocumentScanner.DefaultBatchSize
        ' Display numbers are one-based. Example: start index 10,000 with batch 5,000 shows
        ' "10,001-15,000". This is the requested range; the summary later uses the range actually
        ' loaded.
        Dim firstFileNumber = _nextStartIndex + 1
        Dim lastFileNumber = _nextStartIndex + batchCount
        _status.Text = $"Scanning only files {firstFileNumber:N0}-{lastFileNumber:N0}..."
        _summary.Text = "This scan stops after one selected batch."
        _cancelSource = New CancellationTokenSource()
        Dim token = _cancelSource.Token
        Dim includeSubfolders = _includeSubfolders.Checked
        ' Progress(Of T) is created on the UI thread, so this lambda runs there and may touch
        ' controls. The percent is clamped to 0–100, the bar's configured range.
        Dim progress As New Progress(Of ScanProgressInfo)(Sub(info)
                                                              _status.Text = info.Message
                                                              _progress.Value = Math.Max(0, Math.Min(100, info.Percent))
                                                          End Sub)

        Try
            Dim scanner As New DocumentScanner()
            ' Roots, the subfolder flag and the token were copied into locals first, so the worker
            ' never reads controls.
            Dim result = Await Task.Run(Function() scanner.ScanBatch(roots, includeSubfolders, _nextStartIndex, batchCount, progress, token))

            ' The scanner may return normally after cancellation. This check discards that partial
            ' result and leaves the position unchanged.
            If token.IsCancellationRequested Then
                _status.Text = "Scan cancelled. Batch position was not advanced."
                _summary.Text = "Scan cancelled."
                _progress.Value = 0
                Return
            End If

            _currentGroups = result.Groups
            PopulateGrid()
            ' Zero files loaded means the collection is exhausted. The position is not advanced,
            ' and the next click offers a new round.
            If result.FilesLoaded = 0 Then
                _lastBatchReachedEnd = True
                _status.Text = "No more supported documents. This round is finished."
                _summary.Text = "End of the collection reached."
            Else
                Dim duplicateFilesInCurrentBatch = _currentGroups.Sum(Function(group) group.Count)
                ' Counts every copy after the first as reclaimable, using the first item's size.
                ' Example: three 2 MB copies give 4 MB.
                Dim duplicateSize = _currentGroups.Sum(Function(group) If(group.Count <= 1, 0L, group(0).SizeBytes * (group.Count - 1)))
                Dim firstLoaded = result.StartIndex + 1
                Dim lastLoaded = result.EndIndexExclusive
                ' The next batch starts right after the last file this one loaded.
                _nextStartIndex = result.EndIndexExclusive
                _lastBatchReachedEnd = result.ReachedEnd
                _summary.Text = $"Files {firstLoaded:N0}-{lastLoaded:N0}: " &
                                $"{_currentGroups.Count:N0} duplicate group(s), " &
                                $"{duplicateFilesInCurrentBatch:N0} duplicate file(s), " &
                                $"up to {FormatBytes(duplicateSize)} reclaimable."
                If _currentGroups.Count > 0 Then
                    _status.Text = $"Batch {firstLoaded:N0}-{lastLoaded:N0} finished. " &
                                   "Review the duplicates and recycle/move them now. When finished, click 'Scan next batch'."
                Else
                    _status.Text = $"Batch {firstLoaded:N0}-{lastLoaded:N0} finished with no duplicates. " &
                                   "Click 'Scan next batch' when ready."
                End If
                If result.ReachedEnd Then _status.Text &= " This was the final batch of this round."
            End If
        Catch ex As OperationCanceledException
            _status.Text = "Scan cancelled. Batch position was not advanced."
            _summary.Text = "Scan cancelled."
            _progress.Value = 0
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Scan error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _status.Text = "Scan failed. Batch position was not advanced."
            _progress.Value = 0
        Finally
            ' Disposing and clearing the source makes later Cancel clicks or closing do nothing.
            ' The controls are unlocked first, then the actions are enabled if rows were loaded.
            If _cancelSource IsNot Nothing Then
                _cancelSource.Dispose()
                _cancelSource = Nothing
            End If
            SetScanningState(False)
            UpdateActionButtons()
        End Try
    End Sub
End Class
