''' <summary>
''' Names one table and column of a company's data marked as PII.
''' </summary>
Public Class CompanyPIIDatumDto

    Public Property PK_CompanyPIIData As Long
    Public Property FK_Company As Long
    Public Property PIITable As String
    Public Property PIIColumn As String

End Class
