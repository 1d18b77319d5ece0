Imports System.Drawing.Imaging

Public Class PersistenceTests
    Inherits TestBase

    <Fact>
    Public Sub SettingsAreRestoredByTheNextStart()
        ' Starting with no saved folders or types means the values the second form shows can only
        ' come from what the first form saved.
        SettingsService.SaveSettings(New AppSettings With {.ImageFolders = Nothing, .SelectedTypes = Nothing})
        Dim first As New UnifiedFinderForm(Root)
        first.Show()
        GetField(Of CheckBox)(first, "_chkSubfolders").Checked = False
        GetField(Of RadioButton)(first, "_rbSimilar").Checked = True
        GetField(Of NumericUpDown)(first, "_similarity").Value = 92
        ' This form's batch size list holds strings, so "10000" is selected as text.
        GetField(Of ComboBox)(first, "_batchSize").SelectedItem = "10000"
        GetField(Of CheckedListBox)(first, "_types").SetItemChecked(0, False)
        ' Closing the first form is the only step between the changes and the second form's
        ' construction, so that is where the settings must be persisted.
        first.Close()

        ' The second form is built without a folder and never shown; its folder list, options and
        ' checked types come from the saved settings alone.
        Dim second As New UnifiedFinderForm()
        Assert.Equal({Root}, GetField(Of ListBox)(second, "_folders").Items.Cast(Of String)().ToArray())
        Assert.False(GetField(Of CheckBox)(second, "_chkSubfolders").Checked)
        Assert.True(GetField(Of RadioButton)(second, "_rbSimilar").Checked)
        Assert.Equal(92D, GetField(Of NumericUpDown)(second, "_similarity").Value)
        Assert.Equal("10000", GetField(Of ComboBox)(second, "_batchSize").SelectedItem)
        Assert.Equal({"Images", "Videos"}, GetField(Of CheckedListBox)(second, "_types").CheckedItems.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub HistoryAndImageCacheOutliveTheFormAndAChangedFileMissesTheCache()
        Dim photo = WriteImage("a.png", 24, 24, 2, ImageFormat.Png)
        WriteImage("b.png", 24, 24, 2, ImageFormat.Png)
        Dim form As New UnifiedFinderForm(Root)
        form.Show()
        Scan(form)
        form.Close()

        Using history As New ScanHistoryForm()
            history.Show()
            ' The scan of the identical pair wrote one entry to the scan history, which a new
            ' history window still lists.
            Assert.Equal(1, history.Controls.OfType(Of DataGridView)().Single().Rows.Count)
        End Using
        Dim info As New FileInfo(photo)
        Dim cached As CachedImageInfo = Nothing
        Assert.True(New ImageCacheService().TryGet(photo, info.Length, info.LastWriteTimeUtc.Ticks, cached))
        Assert.Equal(24, cached.Width)

        ' Appending text changes both the size and the write time, so the cache key no longer
        ' matches and the lookup misses.
        File.AppendAllText(photo, "changed")
        info.Refresh()
        Assert.False(New ImageCacheService().TryGet(photo, info.Length, info.LastWriteTimeUtc.Ticks, cached))
    End Sub
End Class
