''' <summary>
''' DocumentFinderForm and VideoFinderForm share their field names, so each test runs on both.
''' </summary>
Public Class FileFinderFormTests
    Inherits TestBase

    ''' <summary>
    ''' Builds the finder through its parameterless constructor and puts Root in the folder list, so
    ''' a scan covers only this test's files. The form is shown because Button.PerformClick fires
    ''' only when the button can be selected, which needs a visible form.
    ''' </summary>
    Private Function OpenForm(formType As Type) As Form
        Dim form = DirectCast(Activator.CreateInstance(formType), Form)
        GetField(Of ListBox)(form, "_folders").Items.Add(Root)
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Adds 2 as a batch size and selects it, so each click of Scan examines at most two files. The
    ''' batch and cancel tests rely on this to split four files into two batches.
    ''' </summary>
    Private Function OpenFormWithBatchOfTwo(formType As Type) As Form
        Dim form = OpenForm(formType)
        Dim batchSize = GetField(Of ComboBox)(form, "_batchSize")
        batchSize.Items.Add(2)
        batchSize.SelectedItem = 2
        Return form
    End Function

    ''' <summary>
    ''' Returns the file names of the rows whose Checked cell converts to True, in grid order, so
    ''' the result can be compared with an expected array.
    ''' </summary>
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
            ' All three files have the same content, but b is dated 2020 and the other two 2024.
            ' That makes b the oldest member of the group and the one Select Duplicates should
            ' leave unchecked.
            File.SetLastWriteTime(WriteFile(name & extension, "same content"), If(name = "b", New DateTime(2020, 1, 1), New DateTime(2024, 1, 1)))
        Next
        ' The text of d is one character longer, so its size matches no other file and it never
        ' reaches the grid.
        WriteFile("d" & extension, "other content")
        Dim form = OpenForm(formType)

        Scan(form)
        ' Only the group of three identical files is listed; the lone file d adds no row.
        Assert.Equal(3, GetField(Of DataGridView)(form, "_grid").Rows.Count)

        GetField(Of Button)(form, "_btnSelectDuplicates").PerformClick()
        Assert.Equal({"a" & extension, "c" & extension}, CheckedNames(form))

        GetField(Of Button)(form, "_btnClearChecks").PerformClick()
        Assert.Empty(CheckedNames(form))

        ' The row Tags hold the form's own record objects. TypedList wraps them in a List of that
        ' exact type because the private check is called by reflection and takes such a list.
        Dim records = GridRows(form).Select(Function(r) r.Tag).ToList()
        Dim selection = TypedList({records(0), records(1)})
        ' Removing two of the three members still leaves one file in the group, so the check
        ' passes. Adding the third member would empty the group, so the check then fails.
        Assert.True(CBool(CallPrivate(form, "ValidateKeepOnePerGroup", selection)))
        selection.Add(records(2))
        Assert.False(CBool(CallPrivate(form, "ValidateKeepOnePerGroup", selection)))
    End Sub

    <Theory>
    <InlineData(GetType(DocumentFinderForm), ".docx")>
    <InlineData(GetType(VideoFinderForm), ".mkv")>
    Public Sub NextBatchStartsWhereTheLastEnded(formType As Type, extension As String)
        ' The a files share one content and the b files another, giving two pairs of equal size
        ' that each form a group.
        For Each name In {"a1", "a2"}
            WriteFile(name & extension, "first")
        Next
        For Each name In {"b1", "b2"}
            WriteFile(name & extension, "second")
        Next
        Dim form = OpenFormWithBatchOfTwo(formType)
        ' The lambda reads the grid again on every call, so the same expression shows each batch's
        ' rows after its own scan.
        Dim names = Function() GridRows(form).Select(Function(r) Convert.ToString(r.Cells("FileName").Value)).ToArray()

        Scan(form)
        ' With a batch size of two, the first scan examines only a1 and a2. The second scan starts
        ' after them.
        Assert.Equal({"a1" & extension, "a2" & extension}, names())
        Scan(form)
        Assert.Equal({"b1" & extension, "b2" & extension}, names())
    End Sub

    <Theory>
    <InlineData(GetType(DocumentFinderForm), ".txt")>
    <InlineData(GetType(VideoFinderForm), ".avi")>
    Public Sub RecycleMoveAndDeleteActOnTheCheckedFilesAndRebuildTheGrid(formType As Type, extension As String)
        For Each name In {"a", "b", "c", "d"}
            WriteFile(name & extension, "same content")
        Next
        ' The move destination is a subfolder of Root. Directory.GetFiles(Root) lists only
        ' top-level files, so the moved file does not count in the final check.
        Dim target = Directory.CreateDirectory(Path.Combine(Root, "moved")).FullName
        Dim form = OpenForm(formType)
        Scan(form)
        ' The lambda ticks the named file's row, clicks the given action button and answers the
        ' confirmation or folder dialog that the click opens modally.
        Dim act = Sub(name As String, button As String, answer As Action(Of Form))
                      GridRows(form).Single(Function(r) Convert.ToString(r.Cells("FileName").Value) = name & extension).Cells("Checked").Value = True
                      CloseModalForms(Sub() GetField(Of Button)(form, button).PerformClick(), answer)
                  End Sub

        act("b", "_btnRecycle", Accept())
        ' After the recycle, the grid is rebuilt without b and keeps the remaining three rows in
        ' their order.
        Assert.Equal({"a", "c", "d"}.Select(Function(n) n & extension).ToArray(), GridRows(form).Select(Function(r) Convert.ToString(r.Cells("FileName").Value)).ToArray())
        act("c", "_btnMove", Accept(target))
        ' After the move, the group holds a and d, so two rows remain.
        Assert.Equal(2, GridRows(form).Count)
        act("d", "_btnDeletePermanent", Accept())

        ' Deleting d leaves a alone in its group. A group of one is not listed, so the grid ends
        ' up empty.
        Assert.Empty(GridRows(form))
        Assert.Equal({"a" & extension}, Directory.GetFiles(Root).Select(AddressOf Path.GetFileName).ToArray())
        Assert.True(File.Exists(Path.Combine(target, "c" & extension)))
    End Sub

    <Theory>
    <InlineData(GetType(DocumentFinderForm), ".rtf")>
    <InlineData(GetType(VideoFinderForm), ".mov")>
    Public Sub CancelLeavesTheNextBatchWhereItWas(formType As Type, extension As String)
        ' The first batch's two large files keep the scan running while Cancel is clicked.
        For Each name In {"a1", "a2"}
            ' The two large identical files make the first batch slow to hash, so the Cancel click
            ' lands while the scan is still running.
            WriteLargeFile(name & extension)
        Next
        For Each name In {"b1", "b2"}
            WriteFile(name & extension, "second")
        Next
        Dim form = OpenFormWithBatchOfTwo(formType)
        Dim scanButton = GetField(Of Button)(form, "_btnScan")

        scanButton.PerformClick()
        GetField(Of Button)(form, "_btnCancel").PerformClick()
        ' The scan runs as an asynchronous handler. Messages are pumped until it re-enables the
        ' Scan button, and the status text and grid are only checked after that point.
        PumpUntil(Function() scanButton.Enabled)
        Assert.StartsWith("Scan cancelled.", GetField(Of Label)(form, "_status").Text)
        Assert.Empty(GridRows(form))

        ' The cancelled batch did not advance the batch position, so the next scan begins again
        ' with a1 and a2 rather than b1 and b2.
        Scan(form)
        Assert.Equal({"a1" & extension, "a2" & extension}, GridRows(form).Select(Function(r) Convert.ToString(r.Cells("FileName").Value)).ToArray())
    End Sub
End Class
