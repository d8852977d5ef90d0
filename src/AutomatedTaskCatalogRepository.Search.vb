Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities

Partial Public Class AutomatedTaskCatalogRepository

    Public Function SearchAutomatedTaskCatalog(expression As FindExpression) As Object

        Try
            ' Starting from True lets each criterion narrow the filter with And; with no criteria
            ' every row matches, up to the record limit.
            Dim predicate = PredicateBuilder.True(Of DataAccess.AutomatedTaskCatalog)()
            'OpenAccess doesn't return a list of the base type, whereas a List(Of ) must be of the base type.
            Dim returnData As List(Of DataAccess.AutomatedTaskCatalog)

            'Build the Search Expression from the Search Parameters 
            For Each element As SearchCriteria In expression.SearchParameters

                Select Case element.MemberName
                    'These statements are for specific search names e.g. ID Name 
                    Case "PK_AutomatedTaskCatalog"
                        If element.SearchType = SearchCriteria.SearchTypeConstant.Equals Then
                            ' Convert.ToInt64 throws on a non-numeric value, and the exception is
                            ' rethrown to the caller.
                            predicate = predicate.And((Function(c) c.PK_AutomatedTaskCatalog = Convert.ToInt64(element.Value)))
                        End If
                    Case "TaskName"
                        If element.SearchType = SearchCriteria.SearchTypeConstant.Equals Then
                            predicate = predicate.And((Function(c) c.TaskName = element.Value))
                        Else
                            ' Any other search type on TaskName adds no condition.
                            If element.SearchType = SearchCriteria.SearchTypeConstant.StartWith Then
                                predicate = predicate.And((Function(c) c.TaskName.StartsWith(element.Value)))
                            End If
                        End If

                    ' Member names not listed here add no condition rather than raising an error.
                    Case Else
                End Select
            Next

            ' Records is passed to Take, so for example Records = 10 returns at most 10 rows, and
            ' 0 returns none.
            returnData = FindCustom(predicate, expression.Records)
            Return GetDtos(returnData.AsQueryable())
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
