''' <summary>
''' Opens the launcher and clicks each of its three finder buttons, checking that each opens exactly
''' one modal window of the matching finder type, then that Exit disposes the launcher.
''' </summary>
Public Class LauncherTests
    Inherits TestBase

    <Fact>
    Public Sub EachButtonOpensItsFinderAndExitClosesTheLauncher()
        Dim launcher As New MainForm()
        launcher.Show()

        For Each button In {("_btnImages", GetType(ImageFinderForm)), ("_btnDocuments", GetType(DocumentFinderForm)), ("_btnVideos", GetType(VideoFinderForm))}
            Dim opened = CloseModalForms(Sub() GetField(Of Button)(launcher, button.Item1).PerformClick())
            Assert.IsType(button.Item2, Assert.Single(opened))
        Next

        GetField(Of Button)(launcher, "_btnExit").PerformClick()
        Assert.True(launcher.IsDisposed)
    End Sub
End Class
