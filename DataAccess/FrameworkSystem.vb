''' <summary>
''' The stored row holding the database version string.
''' </summary>
Public Class FrameworkSystem

    Public Property PK_FrameworkSystem As Long
    Public Property DBVersion As String

End Class
