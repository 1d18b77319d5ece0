''' <summary>
''' Carries one progress snapshot: a status message, file counts and a percentage.
''' </summary>
Public NotInheritable Class ScanProgressInfo
    Public Property Message As String = String.Empty
    Public Property FilesDiscovered As Integer
    Public Property FilesHashed As Integer
    Public Property Percent As Integer
End Class
