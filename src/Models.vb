' Plain data holders for an image scan: progress counts, per-file records with size, hashes and
' group number, and a result holding duplicate groups plus scan totals.
Option Strict On
Option Explicit On

Imports System.IO

Friend NotInheritable Class ScanProgress

    Public Property Message As String = String.Empty
    Public Property Current As Integer
    Public Property Total As Integer

End Class

Friend NotInheritable Class ImageRecord

    Public Property FilePath As String = String.Empty
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property FileSize As Long
    Public Property ExactHash As String = String.Empty
    Public Property PerceptualHash As ULong
    Public Property GroupNumber As Integer
    Public Property LastWriteUtcTicks As Long

    Public ReadOnly Property FileName As String
        Get
            Return Path.GetFileName(FilePath)
        End Get
    End Property

    Public ReadOnly Property FolderName As String
        Get
            ' Concatenating with an empty string turns a Nothing directory, such as the one
            ' returned for a root path, into an empty string.
            Return Path.GetDirectoryName(FilePath) & ""
        End Get
    End Property

    Public ReadOnly Property Dimensions As String
        Get
            ' For Width 640 and Height 480 this gives "640 × 480".
            Return $"{Width} × {Height}"
        End Get
    End Property

End Class

Friend NotInheritable Class ScanResult

    Public Property DuplicateGroups As New List(Of List(Of ImageRecord))
    Public Property ImageFilesScanned As Integer
    Public Property InvalidOrNonImageFiles As Integer
    Public Property ExaminedFilePaths As New List(Of String)
    Public Property ReachedEnd As Boolean

End Class
