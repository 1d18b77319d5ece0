''' <summary>
''' Maximized window that shows one fixed-size tile per image record for side-by-side comparison.
''' Each tile has the picture scaled to fit and a caption with the file name, dimensions and
''' readable size. Each file is decoded into its own Bitmap copy, so no file stays open after
''' loading. The theme is applied last, once every tile exists.
''' </summary>
Friend NotInheritable Class ImageComparisonForm
    Inherits Form

    Public Sub New(items As IReadOnlyList(Of ImageRecord), darkMode As Boolean)
        Text = "ImageTwin - Compare Group"
        StartPosition = FormStartPosition.CenterParent
        WindowState = FormWindowState.Maximized
        Font = New Font("Segoe UI", 9)

        Dim flow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = True,
            .Padding = New Padding(12)
        }

        Controls.Add(flow)

        If items IsNot Nothing Then
            For Each item In items
                Dim tile As New Panel() With {
                    .Width = 360,
                    .Height = 360,
                    .Margin = New Padding(8)
                }

                Dim pic As New PictureBox() With {
                    .Dock = DockStyle.Fill,
                    .SizeMode = PictureBoxSizeMode.Zoom,
                    .BackColor = Color.FromArgb(25, 25, 25)
                }

                Dim caption As New Label() With {
                    .Dock = DockStyle.Bottom,
                    .Height = 52,
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .AutoEllipsis = True,
                    .Text = $"{item.FileName}{Environment.NewLine}{item.Dimensions}  |  {FormatBytes(item.FileSize)}"
                }

                ' Any failure to open or decode a file is swallowed, and the tile then shows its
                ' caption over an empty picture.
                Try
                    ' The sharing flags let other processes keep writing or deleting the file
                    ' while it is read.
                    Using stream As New IO.FileStream(item.FilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                        Using source As Image = Image.FromStream(stream, useEmbeddedColorManagement:=False, validateImageData:=False)
                            ' An image made from a stream needs that stream for its whole life, so
                            ' it is copied into a new Bitmap before both Using blocks close.
                            pic.Image = New Bitmap(source)
                        End Using
                    End Using
                Catch
                End Try
                ' A PictureBox does not dispose its image, so the bitmap goes with the box.
                AddHandler pic.Disposed, Sub(box, args) DirectCast(box, PictureBox).Image?.Dispose()

                tile.Controls.Add(pic)
                tile.Controls.Add(caption)

                flow.Controls.Add(tile)
            Next
        End If

        ThemeService.ApplyTheme(Me, darkMode)
    End Sub

    ''' <summary>
    ''' Divides by 1024 until the amount is below 1024 or the unit is TB. For example, 1536 gives
    ''' "1.5 KB" and 1023 gives "1023 B".
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        Dim amount As Double = bytes
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim unit As Integer = 0
        ' Larger sizes stay in TB, so 2048 TB is not turned into a larger unit.
        While amount >= 1024 AndAlso unit < units.Length - 1
            amount /= 1024
            unit += 1
        End While
        Return $"{amount:0.##} {units(unit)}"
    End Function
End Class
