''' <summary>
''' Names one table and the list of its columns kept encrypted.
''' </summary>
Public Class EncryptedTable

    Public Property Table As String
    Public Property Columns As List(Of String)

End Class
