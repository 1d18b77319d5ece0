''' <summary>
''' Describes an available release: its version string, installer address and changelog address.
''' </summary>
Friend NotInheritable Class UpdateManifest
    Public Property Version As String = String.Empty
    Public Property InstallerUrl As String = String.Empty
    Public Property ChangelogUrl As String = String.Empty
End Class
