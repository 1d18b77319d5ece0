Imports System.Drawing.Imaging
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points LocalApplicationData at a temporary folder before any service reads it, and gives each
''' test an empty ImageTwin folder there and a folder of its own for the files it makes.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Private Shared ReadOnly DataHome As String = Path.Combine(Path.GetTempPath(), "imagetwin-tests-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "imagetwin-files-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", DataHome)
        Dim appData = Path.Combine(DataHome, "ImageTwin")
        If Directory.Exists(appData) Then Directory.Delete(appData, True)
        Directory.CreateDirectory(Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
            openForm.Dispose()
        Next
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub

    Protected Function WriteFile(relativePath As String, content As String) As String
        Dim fullPath = Path.Combine(Root, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        File.WriteAllText(fullPath, content)
        Return fullPath
    End Function

    ''' <summary>
    ''' Writes 16 MB of zero bytes. Hashing two such files keeps a scan running long enough for a
    ''' test to click Pause or Cancel while it runs.
    ''' </summary>
    Protected Sub WriteLargeFile(relativePath As String)
        File.WriteAllBytes(Path.Combine(Root, relativePath), New Byte(16 * 1024 * 1024 - 1) {})
    End Sub

    ''' <summary>
    ''' Draws a picture that depends on the seed, as smooth waves that keep
    ''' their shape when the picture is resized, and saves it in the given format.
    ''' </summary>
    Protected Function WriteImage(relativePath As String, width As Integer, height As Integer, seed As Integer, format As ImageFormat) As String
        Dim fullPath = Path.Combine(Root, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        Using picture As New Bitmap(width, height, PixelFormat.Format24bppRgb)
            For y = 0 To height - 1
                For x = 0 To width - 1
                    Dim wave = Math.Sin((x / width * (seed + 1) + y / height * (seed Mod 3 + 1)) * Math.PI)
                    Dim level = CInt(127 + 127 * wave)
                    picture.SetPixel(x, y, Color.FromArgb(level, level, (level + seed * 50) Mod 256))
                Next
            Next
            picture.Save(fullPath, format)
        End Using
        Return fullPath
    End Function

    ''' <summary>
    ''' Reads a private field, declared on the object's own type or on one of its base types.
    ''' </summary>
    Protected Shared Function GetField(Of T)(target As Object, name As String) As T
        Dim type = target.GetType()
        Do While type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance) Is Nothing
            type = type.BaseType
        Loop
        Return DirectCast(type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target), T)
    End Function

    Protected Shared Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Protected Shared Function GridRows(form As Form) As List(Of DataGridViewRow)
        Return GetField(Of DataGridView)(form, "_grid").Rows.Cast(Of DataGridViewRow)().ToList()
    End Function

    ''' <summary>
    ''' Puts the given row records into a List of their own private type, as the form's selection
    ''' checks take it.
    ''' </summary>
    Protected Shared Function TypedList(items As IEnumerable(Of Object)) As Collections.IList
        Dim list = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(items.First().GetType())), Collections.IList)
        For Each item In items
            list.Add(item)
        Next
        Return list
    End Function

    Protected Shared Function MenuItem(form As Form, text As String) As ToolStripMenuItem
        Return form.MainMenuStrip.Items.Cast(Of ToolStripMenuItem)().
            SelectMany(Function(menu) menu.DropDownItems.OfType(Of ToolStripMenuItem)()).
            Single(Function(item) item.Text = text)
    End Function

    ''' <summary>
    ''' Pumps the form's messages until the condition holds, so an Async Sub on the form can finish.
    ''' </summary>
    Protected Shared Sub PumpUntil(condition As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        Do Until condition()
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("The form did not finish in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Clicks the form's Start / Next Batch button and waits until the batch has finished and the
    ''' button is enabled again.
    ''' </summary>
    Protected Shared Sub Scan(form As Form)
        GetField(Of Button)(form, "_btnScan").PerformClick()
        PumpUntil(Function() GetField(Of Button)(form, "_btnScan").Enabled)
    End Sub

    ''' <summary>
    ''' Runs an action that opens modal windows (a message box, a finder or a dialog), and closes each
    ''' of them from a timer on the same thread, or hands it to answer; returns the windows it saw.
    ''' </summary>
    Protected Shared Function CloseModalForms(action As Action, Optional answer As Action(Of Form) = Nothing) As List(Of Form)
        Dim seen As New List(Of Form)()
        Using closer As New Timer() With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso Not seen.Contains(f)).ToList()
                                            seen.Add(dialog)
                                            If answer Is Nothing Then dialog.Close() Else answer(dialog)
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return seen
    End Function

    ''' <summary>
    ''' Answers Mono's modal windows as a person would, for CloseModalForms: Yes or OK in a message
    ''' box, and in a folder or save dialog the given path, then OK or Save.
    ''' </summary>
    Protected Shared Function Accept(Optional choice As String = Nothing) As Action(Of Form)
        Return Sub(dialog)
                   Dim owner = dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(dialog)
                   If TypeOf owner Is FolderBrowserDialog Then
                       DirectCast(owner, FolderBrowserDialog).SelectedPath = choice
                       GetField(Of Button)(owner, "okButton").PerformClick()
                   ElseIf TypeOf owner Is FileDialog Then
                       GetField(Of ComboBox)(owner, "fileNameComboBox").Text = choice
                       GetField(Of Button)(owner, "openSaveButton").PerformClick()
                   Else
                       GetField(Of Button())(dialog, "buttons").First(Function(b) b IsNot Nothing AndAlso {"Yes", "OK"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                   End If
               End Sub
    End Function
End Class
