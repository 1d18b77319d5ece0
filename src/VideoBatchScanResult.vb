' Carries one batch's outcome: duplicate groups, every path examined, their count, and whether
' enumeration ran out.
Option Strict On
Option Explicit On
Option Infer Off

Public NotInheritable Class VideoBatchScanResult
    Public Property Groups As New List(Of List(Of VideoRecord))
    Public Property FilesLoaded As Integer
    Public Property ExaminedFilePaths As New List(Of String)
    Public Property ReachedEnd As Boolean
End Class
