''' <summary>
''' The stored application row, which has only its key, PK_Application.
''' </summary>
Public Class Application

    Public Property PK_Application As Long

End Class
