''' <summary>
''' The stored settings row of a company, holding only the EnforceVersion flag.
''' </summary>
Public Class CompanySetting

    Public Property PK_CompanySetting As Long
    Public Property FK_Company As Long
    Public Property EnforceVersion As Boolean

End Class
