' Stand-in for Telerik OpenAccess and its database: a query over a context's rows. It is built
' as an expression and read from the database only when enumerated or executed; LINQ to Objects
' then runs it over this context's objects, with NULL read as a database reads it (NullSafe).
Friend Class TableQuery(Of T)
    Implements IOrderedQueryable(Of T), IQueryProvider, NullSafe.IRoot

    ' Only the query that GetAll returns has a context: it stands for the whole table.
    Private ReadOnly context As OpenAccessContext
    Private ReadOnly queryExpression As Expression

    Public Sub New(context As OpenAccessContext)
        Me.context = context
        queryExpression = Expression.Constant(Me)
    End Sub

    Private Sub New(expression As Expression)
        queryExpression = expression
    End Sub

    Public ReadOnly Property ElementType As Type Implements IQueryable.ElementType
        Get
            Return GetType(T)
        End Get
    End Property

    Public ReadOnly Property Expression As Expression Implements IQueryable.Expression
        Get
            Return queryExpression
        End Get
    End Property

    Public ReadOnly Property Provider As IQueryProvider Implements IQueryable.Provider
        Get
            Return Me
        End Get
    End Property

    Private Function Rows() As IQueryable Implements NullSafe.IRoot.Rows
        Return If(context Is Nothing, Nothing, context.Load(Of T)().AsQueryable())
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return NullSafe.Linq.CreateQuery(Of T)(NullSafe.Rewrite(queryExpression)).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function CreateQuery(Of TElement)(expression As Expression) As IQueryable(Of TElement) Implements IQueryProvider.CreateQuery
        Return New TableQuery(Of TElement)(expression)
    End Function

    Public Function CreateQuery(expression As Expression) As IQueryable Implements IQueryProvider.CreateQuery
        Throw New NotSupportedException()
    End Function

    Public Function Execute(Of TResult)(expression As Expression) As TResult Implements IQueryProvider.Execute
        Return NullSafe.Linq.Execute(Of TResult)(NullSafe.Rewrite(expression))
    End Function

    Public Function Execute(expression As Expression) As Object Implements IQueryProvider.Execute
        Throw New NotSupportedException()
    End Function

End Class
