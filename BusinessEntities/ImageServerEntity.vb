''' <summary>
''' Pairs an image server with the company that owns it, as one object.
''' </summary>
Public Class ImageServerEntity

    Public Property Company As CompanyDto
    Public Property ImageServer As ImageServerDto

End Class
