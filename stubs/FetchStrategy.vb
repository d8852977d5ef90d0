' Stand-in for Telerik OpenAccess and its database: the fetch plan a context is given.
Namespace FetchOptimization

    Public Class FetchStrategy

        Public Property MaxFetchDepth As Integer
        Public Property MaxResultsLimit As Integer

        ''' <summary>
        ''' The stand-in fills every related row on each read, so the path needs no other effect.
        ''' </summary>
        Public Sub LoadWith(Of T)(path As Expression(Of Func(Of T, Object)))
        End Sub

    End Class

End Namespace
