''' <summary>
''' The stored row naming a database provider with its description.
''' </summary>
Public Class DataBaseProvider

    Public Property PK_DataBaseProvider As Long
    Public Property Name As String
    Public Property Description As String

End Class
