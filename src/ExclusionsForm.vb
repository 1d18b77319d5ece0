''' <summary>
''' Modal dialog for editing a list of folder paths to exclude. The constructor seeds the list box
''' from the given paths, skipping blank ones. "Add folder..." appends a folder picked in a folder
''' browser unless it is already listed, and "Remove" deletes the selected entry. OK and Cancel only
''' set DialogResult and close the form, so the caller must check that result before reading
''' ExcludedFolders.
''' </summary>
Friend NotInheritable Class ExclusionsForm
    Inherits Form

    Private ReadOnly _list As New ListBox()

    Public ReadOnly Property ExcludedFolders As List(Of String)
        Get
            ' Each call builds a new list of strings from the list box items, so changing the
            ' returned list does not change the dialog.
            Return _list.Items.Cast(Of Object)().Select(Function(item) Convert.ToString(item)).ToList()
        End Get
    End Property

    Public Sub New(existing As IEnumerable(Of String))
        Text = "ImageTwin - Excluded Folders"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(620, 420)
        Size = New Size(720, 500)
        Font = New Font("Segoe UI", 9)

        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1,
            .Padding = New Padding(12)
        }
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' The top row takes all space left after the fixed 48-pixel button row.
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

        _list.Dock = DockStyle.Fill
        _list.HorizontalScrollbar = True

        ' A null argument gives an empty list. Duplicates in the input are not removed here.
        If existing IsNot Nothing Then
            For Each item In existing
                If Not String.IsNullOrWhiteSpace(item) Then
                    _list.Items.Add(item)
                End If
            Next
        End If

        main.Controls.Add(_list, 0, 0)

        ' With right-to-left flow, the first button added sits at the right edge, so the buttons
        ' read "Add folder...", Remove, Cancel, OK from left to right.
        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False
        }

        Dim okButton As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 90}
        Dim cancelBtn As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Width = 90}
        Dim removeButton As New Button() With {.Text = "Remove", .Width = 90}
        Dim addButton As New Button() With {.Text = "Add folder...", .Width = 110}

        buttons.Controls.Add(okButton)
        buttons.Controls.Add(cancelBtn)
        buttons.Controls.Add(removeButton)
        buttons.Controls.Add(addButton)

        main.Controls.Add(buttons, 0, 1)
        Controls.Add(main)

        AddHandler addButton.Click, Sub()
                                        Using dialog As New FolderBrowserDialog()
                                            dialog.Description = "Select a folder to exclude"
                                            dialog.ShowNewFolderButton = False
                                            ' Contains uses string equality, which is exact and
                                            ' case-sensitive, so the same folder typed in
                                            ' different casing is added again.
                                            If dialog.ShowDialog(Me) = DialogResult.OK AndAlso Not _list.Items.Contains(dialog.SelectedPath) Then
                                                _list.Items.Add(dialog.SelectedPath)
                                            End If
                                        End Using
                                    End Sub

        AddHandler removeButton.Click, Sub()
                                          ' SelectedIndex is -1 when nothing is selected, so the
                                          ' click does nothing.
                                          If _list.SelectedIndex >= 0 Then
                                              _list.Items.RemoveAt(_list.SelectedIndex)
                                          End If
                                      End Sub

        ' Enter presses OK and Esc presses Cancel.
        AcceptButton = okButton
        CancelButton = cancelBtn
    End Sub
End Class
