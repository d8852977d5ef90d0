''' <summary>
''' Pairs a version with the application it belongs to, so both travel as one object.
''' </summary>
Public Class ApplicationVersionEntity

    Public Property ApplicationVersion As ApplicationVersionDto
    Public Property Application As ApplicationDto

End Class
