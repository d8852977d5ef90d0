''' <summary>
''' What a company needs to connect: its servers and the columns it keeps encrypted.
''' </summary>
Public Class ConnectionContext

    Public Property Company As CompanyDto
    Public Property DataServer As DataServerDto
    Public Property DefaultImageServer As ImageServerDto
    Public Property ImageServers As IList(Of ImageServerDto)
    Public Property InternetServer As InternetServerDto
    Public Property EncryptedTables As List(Of EncryptedTable)

End Class
