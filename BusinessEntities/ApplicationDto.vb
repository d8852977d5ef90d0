''' <summary>
''' Carries just an application's key between layers, copied from a stored application row.
''' </summary>
Public Class ApplicationDto

    Public Property PK_Application As Long

End Class
