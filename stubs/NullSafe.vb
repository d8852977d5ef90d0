' Stand-in for Telerik OpenAccess and its database: makes a query read NULL as a database does.
' Each condition (a lambda that returns Boolean) is evaluated in three-valued logic: a comparison
' or call that meets Nothing, or a related row that is missing, is unknown rather than an error,
' And and Or combine unknowns as SQL does, and a row whose condition is unknown does not match.
Friend Class NullSafe
    Inherits ExpressionVisitor

    Friend Interface IRoot
        Function Rows() As IQueryable
    End Interface

    ''' <summary>Runs the rewritten query in memory.</summary>
    Public Shared ReadOnly Linq As IQueryProvider = New Object() {}.AsQueryable().Provider

    Private Shared ReadOnly Unknown As Expression = Expression.Constant(Nothing, GetType(Boolean?))

    ''' <summary>Replaces each table with its rows and makes each condition null-safe.</summary>
    Public Shared Function Rewrite(expression As Expression) As Expression
        Return New NullSafe().Visit(expression)
    End Function

    Protected Overrides Function VisitConstant(node As ConstantExpression) As Expression
        Dim root = TryCast(node.Value, IRoot)
        Dim rows = If(root Is Nothing, Nothing, root.Rows())
        If rows Is Nothing Then Return node
        Return Expression.Constant(rows, GetType(IQueryable(Of )).MakeGenericType(rows.ElementType))
    End Function

    Protected Overrides Function VisitLambda(Of TDelegate)(node As Expression(Of TDelegate)) As Expression
        Dim body = Visit(node.Body)
        If body.Type Is GetType(Boolean) Then body = Expression.Coalesce(Tri(body), Expression.Constant(False))
        Return node.Update(body, node.Parameters)
    End Function

    Private Shared Function IsLogical(e As Expression) As Boolean
        Return e.Type Is GetType(Boolean) OrElse e.Type Is GetType(Boolean?)
    End Function

    ''' <summary>The condition as a Boolean? that is Nothing where SQL would give unknown.</summary>
    Private Shared Function Tri(e As Expression) As Expression
        If IsLogical(e) Then
            Dim b = TryCast(e, BinaryExpression)
            Dim u = TryCast(e, UnaryExpression)
            Select Case e.NodeType
                Case ExpressionType.AndAlso, ExpressionType.And
                    Return Expression.And(Tri(b.Left), Tri(b.Right))
                Case ExpressionType.OrElse, ExpressionType.Or
                    Return Expression.Or(Tri(b.Left), Tri(b.Right))
                Case ExpressionType.Not
                    Return Expression.Not(Tri(u.Operand))
                Case ExpressionType.Convert
                    If IsLogical(u.Operand) Then Return Tri(u.Operand)
            End Select
        End If
        Dim value = If(e.Type Is GetType(Boolean?), e, Expression.Convert(e, GetType(Boolean?)))
        Return Expression.TryCatch(value,
                                   Expression.Catch(GetType(NullReferenceException), Unknown),
                                   Expression.Catch(GetType(InvalidOperationException), Unknown))
    End Function

End Class
