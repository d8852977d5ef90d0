''' <summary>
''' The stored row holding a user name and password with its key.
''' </summary>
Public Class BackDoor

    Public Property PK_BackDoor As Long
    Public Property UserName As String
    Public Property Password As String

End Class
