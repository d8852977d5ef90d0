''' <summary>
''' The stored company row. When read, DataServers, ImageServers and InternetServers are filled with
''' every server row whose FK_Company equals this company's key, inactive ones included, since
''' nothing here filters on Active.
''' </summary>
Public Class Company

    Public Property PK_Company As Long
    Public Property FK_ApplicationVersion As Long?
    Public Property Name As String
    Public Property BillingIdentifier As String
    Public Property Active As Boolean?
    Public Property AesHash As String
    Public Property MasterKey As String
    Public Property DataServers As IList(Of DataServer)
    Public Property ImageServers As IList(Of ImageServer)
    Public Property InternetServers As IList(Of InternetServer)

End Class
