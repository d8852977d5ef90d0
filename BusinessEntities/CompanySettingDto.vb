''' <summary>
''' Holds a company's settings row, which has only the EnforceVersion flag.
''' </summary>
Public Class CompanySettingDto

    Public Property PK_CompanySetting As Long
    Public Property FK_Company As Long
    Public Property EnforceVersion As Boolean

End Class
