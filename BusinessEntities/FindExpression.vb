''' <summary>
''' A search: every criterion must hold, and at most Records rows come back.
''' </summary>
Public Class FindExpression

    Public Property SearchParameters As New List(Of SearchCriteria)
    Public Property Records As Long

End Class
