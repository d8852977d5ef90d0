''' <summary>
''' Describes a company's data server: its connection info, a separate reporting connection string,
''' the provider it uses, an active flag, and five integer connection pool settings whose units are
''' not stated here.
''' </summary>
Public Class DataServerDto

    Public Property PK_DataServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property Active As Boolean
    Public Property FK_DataBaseProvider As Long
    Public Property ReportingConnectionInfo As String
    Public Property ConnectionPoolReserved As Integer
    Public Property ConnectionPoolMinIdle As Integer
    Public Property ConnectionPoolMaxIdle As Integer
    Public Property ConnectionPoolMaxConnectionAge As Integer
    Public Property ConnectionPoolActiveConnectionTimeout As Integer

End Class
