''' <summary>
''' DocumentFinderForm and VideoFinderForm share their field names, so each test runs on both.
''' </summary>
Public Class FileFinderFormTests
    Inherits TestBase

    Private Function OpenForm(formType As Type) As Form
        Dim form = DirectCast(Activator.CreateInstance(formType), Form)
        GetField(Of ListBox)(form, "_folders").Items.Add(Root)
        form.Show()
        Return form
    End Function

    Private Shared Function CheckedNames(form As Form) As String()
        Return GridRows(form).
            Where(Function(r) Convert.ToBoolean(r.Cells("Checked").Value)).
            Select(Function(r) Convert.ToString(r.Cells("FileName").Value)).ToArray()
    End Function

    <Theory>
    <InlineData(GetType(DocumentFinderForm), ".pdf")>
    <InlineData(GetType(VideoFinderForm), ".mp4")>
    Public Sub ScanListsGroupsChecksAllButTheOldestAndKeepsOnePerGroup(formType As Type, extension As String)
        For Each name In {"a", "b", "c"}
            File.SetLastWriteTime(WriteFile(name & extension, "same content"), If(name = "b", New DateTime(2020, 1, 1), New DateTime(2024, 1, 1)))
        Next
        WriteFile("d" & extension, "other content")
        Dim form = OpenForm(formType)

        Scan(form)
        Assert.Equal(3, GetField(Of DataGridView)(form, "_grid").Rows.Count)

        GetField(Of Button)(form, "_btnSelectDuplicates").PerformClick()
        Assert.Equal({"a" & extension, "c" & extension}, CheckedNames(form))

        GetField(Of Button)(form, "_btnClearChecks").PerformClick()
        Assert.Empty(CheckedNames(form))

        Dim records = GridRows(form).Select(Function(r) r.Tag).ToList()
        Dim selection = TypedList({records(0), records(1)})
        Assert.True(CBool(CallPrivate(form, "ValidateKeepOnePerGroup", selection)))
        selection.Add(records(2))
        Assert.False(CBool(CallPrivate(form, "ValidateKeepOnePerGroup", selection)))
    End Sub

    <Theory>
    <InlineData(GetType(DocumentFinderForm), ".docx")>
    <InlineData(GetType(VideoFinderForm), ".mkv")>
    Public Sub NextBatchStartsWhereTheLastEnded(formType As Type, extension As String)
        For Each name In {"a1", "a2"}
            WriteFile(name & extension, "first")
        Next
        For Each name In {"b1", "b2"}
            WriteFile(name & extension, "second")
        Next
        Dim form = OpenForm(formType)
        Dim batchSize = GetField(Of ComboBox)(form, "_batchSize")
        batchSize.Items.Add(2)
        batchSize.SelectedItem = 2
        Dim names = Function() GridRows(form).Select(Function(r) Convert.ToString(r.Cells("FileName").Value)).ToArray()

        Scan(form)
        Assert.Equal({"a1" & extension, "a2" & extension}, names())
        Scan(form)
        Assert.Equal({"b1" & extension, "b2" & extension}, names())
    End Sub
End Class
