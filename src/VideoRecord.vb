' Describes one scanned video file with its hash and duplicate group number, and derives its
' folder and a readable size.
Option Strict On
Option Explicit On
Option Infer Off

Public NotInheritable Class VideoRecord
    Public Property GroupId As Integer
    Public Property FilePath As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property Extension As String = String.Empty
    Public Property SizeBytes As Long
    Public Property Sha256 As String = String.Empty
    Public Property LastModified As Date

    Public ReadOnly Property Folder As String
        Get
            ' GetDirectoryName can return Nothing, for example for a root path, so an empty string
            ' is used instead.
            Return If(IO.Path.GetDirectoryName(FilePath), String.Empty)
        End Get
    End Property

    Public ReadOnly Property SizeDisplay As String
        Get
            Return FormatBytes(SizeBytes)
        End Get
    End Property

    Private Shared Function FormatBytes(bytes As Long) As String
        Dim size As Double = bytes
        Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim index As Integer = 0

        ' Divides by 1024 until under 1024 or at TB: 1,572,864 bytes gives 1536, then 1.5, shown
        ' as "1.50 MB".
        While size >= 1024 AndAlso index < units.Length - 1
            size = size / 1024.0
            index += 1
        End While

        ' Plain byte counts keep the exact integer, since no division happened.
        If index = 0 Then
            Return $"{bytes:N0} {units(index)}"
        End If

        Return $"{size:N2} {units(index)}"
    End Function
End Class
