' Builds a read-only window that loads the saved scan history once, when the form is constructed,
' and shows each record as a row of six columns.
Partial Friend NotInheritable Class ScanHistoryForm

    Public Sub New()
        Text = "ImageTwin - Scan History"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(760, 420)
        Size = New Size(900, 520)
        Font = New Font("Segoe UI", 9!)

        ' The grid only displays data: users cannot edit cells, add rows or delete rows, and
        ' clicking a cell selects the whole row.
        Dim grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False
        }

        ' Automatic column generation is off, so only these six columns appear, and each
        ' DataPropertyName must match a property name on the loaded records for its cells to show
        ' values.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Date", .DataPropertyName = "ScanDate", .Width = 160})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Mode", .DataPropertyName = "Mode", .Width = 120})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Scanned", .DataPropertyName = "ImagesScanned", .Width = 100})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Groups", .DataPropertyName = "DuplicateGroups", .Width = 90})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Duplicates", .DataPropertyName = "DuplicateFiles", .Width = 100})
        ' The last column fills whatever width the five fixed columns leave, so it grows and
        ' shrinks as the form is resized.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Recoverable bytes", .DataPropertyName = "RecoverableBytes", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})

        ' The history is bound once here and is not reloaded while the form stays open.
        grid.DataSource = ScanHistoryService.LoadHistory()
        Controls.Add(grid)
    End Sub
End Class
