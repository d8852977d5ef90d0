''' <summary>
''' The stored row for one file of a version; FileContent holds the bytes, and ApplicationVersion is
''' the version row that FK_ApplicationVersion points at.
''' </summary>
Public Class ApplicationVersionFile

    Public Property PK_ApplicationVersionFile As Long
    Public Property FK_ApplicationVersion As Long
    Public Property FileName As String
    Public Property FileContent As Byte()
    Public Property IsZipped As Boolean?
    Public Property Active As Boolean
    Public Property ApplicationVersion As ApplicationVersion

End Class
