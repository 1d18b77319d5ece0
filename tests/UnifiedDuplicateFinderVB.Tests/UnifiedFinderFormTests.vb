Imports System.Drawing.Imaging

Public Class UnifiedFinderFormTests
    Inherits TestBase

    Private Sub WriteOneGroupOfEachKind(Optional suffix As String = "")
        WriteFile($"report{suffix}-a.txt", "quarterly report" & suffix)
        WriteFile($"report{suffix}-b.txt", "quarterly report" & suffix)
        WriteImage($"photo{suffix}-a.png", 30, 20, 1 + suffix.Length, ImageFormat.Png)
        WriteImage($"photo{suffix}-b.bmp", 30, 20, 1 + suffix.Length, ImageFormat.Bmp)
        WriteFile($"movie{suffix}-a.mp4", "movie bytes" & suffix)
        WriteFile($"movie{suffix}-b.mp4", "movie bytes" & suffix)
    End Sub

    Private Function OpenForm() As UnifiedFinderForm
        Dim form As New UnifiedFinderForm(Root)
        form.Show()
        Return form
    End Function

    Private Shared Function Checked(row As DataGridViewRow, column As String) As Boolean
        Return Convert.ToBoolean(row.Cells(column).Value)
    End Function

    Private Shared Function GroupOf(row As DataGridViewRow) As String
        Return Convert.ToString(row.Cells("Group").Value)
    End Function

    <Fact>
    Public Sub ScanFillsTheGridWithOneKeepPerGroupAndRecordsHistory()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()

        Scan(form)

        Dim rows = GridRows(form)
        Assert.Equal({"Document", "Document", "Image", "Image", "Video", "Video"}, rows.Select(Function(r) Convert.ToString(r.Cells("Kind").Value)).ToArray())
        For Each group In rows.GroupBy(AddressOf GroupOf)
            Assert.Equal(1, group.Count(Function(r) Checked(r, "Keep")))
            Assert.Equal(1, group.Count(Function(r) Checked(r, "Remove")))
        Next
        Assert.Equal("6", GetField(Of Label)(form, "_lblScanned").Text)
        Assert.Equal("3", GetField(Of Label)(form, "_lblGroups").Text)
        Assert.Equal("3", GetField(Of Label)(form, "_lblCopies").Text)
        Dim entry = Assert.Single(ScanHistoryService.LoadHistory())
        Assert.Equal("Documents + Images + Videos", entry.Mode)
        Assert.Equal(6, entry.ImagesScanned)
        Assert.Equal(3, entry.DuplicateGroups)
    End Sub

    <Fact>
    Public Sub CheckingRemoveOnEveryRowOfAGroupLeavesOneKept()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim group = GridRows(form).Where(Function(r) GroupOf(r).StartsWith("VID")).ToList()

        For Each row In group
            row.Cells("Remove").Value = True
        Next

        Assert.Single(group, Function(r) Not Checked(r, "Remove") AndAlso Checked(r, "Keep"))
    End Sub

    <Fact>
    Public Sub ReviewButtonsSelectClearKeepAndIgnoreGroups()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim grid = GetField(Of DataGridView)(form, "_grid")

        GetField(Of Button)(form, "_btnClear").PerformClick()
        Assert.All(GridRows(form), Sub(r) Assert.False(Checked(r, "Remove") OrElse Checked(r, "Keep")))
        Assert.Equal("0 B", GetField(Of Label)(form, "_lblSpace").Text)

        GetField(Of Button)(form, "_btnAutoSelect").PerformClick()
        For Each group In GridRows(form).GroupBy(AddressOf GroupOf)
            Assert.Equal({True, False}, group.Select(Function(r) Checked(r, "Keep")).ToArray())
            Assert.Equal({False, True}, group.Select(Function(r) Checked(r, "Remove")).ToArray())
        Next

        Dim second = GridRows(form).First(Function(r) GroupOf(r).StartsWith("DOC") AndAlso r.Index = 1)
        grid.CurrentCell = second.Cells("File")
        GetField(Of Button)(form, "_btnKeep").PerformClick()
        Dim documents = GridRows(form).Where(Function(r) GroupOf(r).StartsWith("DOC")).ToList()
        Assert.Equal({False, True}, documents.Select(Function(r) Checked(r, "Keep")).ToArray())
        Assert.Equal({True, False}, documents.Select(Function(r) Checked(r, "Remove")).ToArray())

        GetField(Of Button)(form, "_btnIgnoreGroup").PerformClick()
        Assert.DoesNotContain(GridRows(form), Function(r) GroupOf(r).StartsWith("DOC"))
        Assert.Equal("2", GetField(Of Label)(form, "_lblGroups").Text)
    End Sub

    <Fact>
    Public Sub ConfirmSafeSelectionRefusesASelectionThatEmptiesAGroup()
        WriteOneGroupOfEachKind()
        Dim form = OpenForm()
        Scan(form)
        Dim tags = GridRows(form).Select(Function(r) r.Tag).ToList()
        Dim selection = TypedList({tags(1), tags(3)})

        Assert.True(CBool(CallPrivate(form, "ConfirmSafeSelection", selection)))

        selection.Add(tags(0))
        Dim refused As Boolean = True
        Dim boxes = CloseModalForms(Sub() refused = Not CBool(CallPrivate(form, "ConfirmSafeSelection", selection)))
        Assert.True(refused)
        Assert.Equal("Keep-one protection", Assert.Single(boxes).Text)
    End Sub

    <Fact>
    Public Sub NextBatchContinuesWithFilesNotYetExamined()
        WriteOneGroupOfEachKind("1")
        WriteOneGroupOfEachKind("2")
        Dim form = OpenForm()
        Dim batchSize = GetField(Of ComboBox)(form, "_batchSize")
        batchSize.Items.Add("2")
        batchSize.SelectedItem = "2"

        Scan(form)
        Assert.Equal(6, GridRows(form).Count)
        Scan(form)

        Dim paths = GridRows(form).Select(Function(r) Path.Combine(Convert.ToString(r.Cells("Folder").Value), Convert.ToString(r.Cells("File").Value))).ToList()
        Assert.Equal(12, paths.Distinct().Count())
        Assert.Equal(6, GridRows(form).Select(AddressOf GroupOf).Distinct().Count())
        Assert.Equal("Batch 2 complete", GetField(Of Label)(form, "_batchStatus").Text)
    End Sub
End Class
