''' <summary>
''' Shows a launcher window in a single-column table, with one large button for each duplicate
''' finder and an Exit button. Each finder button opens its form as a modal dialog owned by this
''' window and disposes it once it closes. Program.Main picks the first window: the --launcher
''' argument opens this launcher. Otherwise the unified finder opens, and it is given the first
''' argument as a startup folder when that names an existing directory.
''' </summary>
Public NotInheritable Class MainForm
    Inherits Form
    Private ReadOnly _btnImages As New Button()
    Private ReadOnly _btnDocuments As New Button()
    Private ReadOnly _btnVideos As New Button()
    Private ReadOnly _btnExit As New Button()

    Public Sub New()
        Text = "ImageTwin — Duplicate File Finder"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(780, 590)
        Size = New Size(900, 650)
        Font = New Font("Segoe UI", 10)
        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' The title row is 72 pixels high and each finder button row is 125. The note row takes
        ' whatever space is left, and the Exit bar keeps 46 at the bottom.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6, .Padding = New Padding(28)}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 125))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 125))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 125))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        Controls.Add(layout)

        Dim title As New Label With {.Text = "ImageTwin", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 20, FontStyle.Bold)}
        layout.Controls.Add(title, 0, 0)

        _btnImages.Text = "Find Duplicate Images" & Environment.NewLine & "Exact decoded pixels or visually similar images"
        _btnImages.Dock = DockStyle.Fill
        _btnImages.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        layout.Controls.Add(_btnImages, 0, 1)

        _btnDocuments.Text = "Find Duplicate Office Documents / PDFs" & Environment.NewLine & "Exact file-content matching, including old Office extensions"
        _btnDocuments.Dock = DockStyle.Fill
        _btnDocuments.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        layout.Controls.Add(_btnDocuments, 0, 2)

        _btnVideos.Text = "Find Duplicate Videos" & Environment.NewLine & "Exact video file-content matching across common and legacy formats"
        _btnVideos.Dock = DockStyle.Fill
        _btnVideos.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        layout.Controls.Add(_btnVideos, 0, 3)

        Dim note As New Label With {
            .Text = "Smart duplicate cleanup with safe keep-one protection, batch scanning, previews, Recycle Bin, and professional image review.",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .AutoSize = False
        }
        layout.Controls.Add(note, 0, 4)

        _btnExit.Text = "Exit"
        _btnExit.Width = 120
        _btnExit.Height = 34
        ' Right-to-left flow pins the fixed-size Exit button to the right edge of the bottom row.
        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
        bottom.Controls.Add(_btnExit)
        layout.Controls.Add(bottom, 0, 5)

        AddHandler _btnImages.Click, AddressOf ImagesClicked
        AddHandler _btnDocuments.Click, AddressOf DocumentsClicked
        AddHandler _btnVideos.Click, AddressOf VideosClicked
        ' When this form is the startup window, closing it ends Application.Run and the program
        ' exits.
        AddHandler _btnExit.Click, Sub() Close()
    End Sub

    Private Sub ImagesClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' ShowDialog blocks until the dialog closes and Using then disposes it, so each click
        ' creates a new form instance.
        Using dialog As New ImageFinderForm()
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub DocumentsClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New DocumentFinderForm()
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub VideosClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New VideoFinderForm()
            dialog.ShowDialog(Me)
        End Using
    End Sub
End Class

Friend Module Program
    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment. The visual-style and
    ''' text-rendering settings must be applied before the first window is created.
    ''' </summary>
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Dim startupPath As String = Nothing
        ' Element 0 is the program path, so args(1) is the first user argument.
        Dim args = Environment.GetCommandLineArgs()
        If args.Length > 1 AndAlso IO.Directory.Exists(args(1)) Then
            startupPath = args(1)
        End If
        ' "--launcher" opens the launcher with its three finders instead of the unified finder.
        If args.Length > 1 AndAlso args(1) = "--launcher" Then
            Application.Run(New MainForm())
            Return
        End If
        ' startupPath stays Nothing when no argument was given or the first argument is not an
        ' existing directory.
        Application.Run(New UnifiedFinderForm(startupPath))
    End Sub

End Module
