''' <summary>
''' The stored row for a company's internet server, with provider key, active flag and pool
''' settings; it has no Company property and is reached from the company's InternetServers list.
''' </summary>
Public Class InternetServer

    Public Property PK_InternetServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property Active As Boolean
    Public Property FK_DataBaseProvider As Long
    Public Property ConnectionPoolReserved As Integer
    Public Property ConnectionPoolMinIdle As Integer
    Public Property ConnectionPoolMaxIdle As Integer
    Public Property ConnectionPoolMaxConnectionAge As Integer
    Public Property ConnectionPoolActiveConnectionTimeout As Integer

End Class
