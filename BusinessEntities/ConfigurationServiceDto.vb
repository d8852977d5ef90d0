''' <summary>
''' Holds one named configuration value with its description, keyed by PK_ConfigurationService.
''' </summary>
Public Class ConfigurationServiceDto

    Public Property PK_ConfigurationService As Long
    Public Property Name As String
    Public Property Value As String
    Public Property Description As String

End Class
