''' <summary>
''' Carries one version of an application, linked by FK_Application, with its publish date and
''' current and active flags.
''' </summary>
Public Class ApplicationVersionDto

    Public Property PK_ApplicationVersion As Long
    Public Property FK_Application As Long
    Public Property Version As String
    Public Property IsCurrent As Boolean
    Public Property PublishDate As Date
    Public Property Active As Boolean

End Class
