' Builds and combines Boolean expression trees over a single parameter, so query filters can be
' assembled step by step. [True] and [False] give constant starting predicates. [Or] and [And]
' join two predicates into a new lambda that keeps the first predicate's parameter. Starting from
' [False] and chaining [Or] leaves only the added conditions in effect, as does starting from
' [True] and chaining [And].
Imports System.Linq.Expressions

Public Module PredicateBuilder

    ' Expresiones que retornan siempre verdadero
    Public Function [True](Of T)() As Expression(Of Func(Of T, Boolean))
        Return Function(f) True
    End Function

    ' Expresiones que retornan siempre falso
    Public Function [False](Of T)() As Expression(Of Func(Of T, Boolean))
        Return Function(f) False
    End Function

    ' Funciones Or: si la expresión evalúa verdadero o falso
    <System.Runtime.CompilerServices.Extension()>
    Public Function [Or](Of T)(ByVal expr1 As Expression(Of Func(Of T, Boolean)), ByVal expr2 As Expression(Of Func(Of T, Boolean))) As Expression(Of Func(Of T, Boolean))

        Dim secondBody As InvocationExpression
        Try
            ' The second predicate is invoked with the first one's parameters rather than having
            ' its body merged in, so the two lambdas need not share a parameter object.
            secondBody = Expression.Invoke(expr2, expr1.Parameters.Cast(Of Expression)())
            ' Expression.Or on Boolean operands builds a logical Or that evaluates both sides when
            ' compiled, not a short-circuit OrElse.
            Return Expression.Lambda(Of Func(Of T, Boolean))(Expression.Or(expr1.Body, secondBody), expr1.Parameters)
        Catch ex As Exception
            Throw ex
        End Try


    End Function

    ' Funciones And: si la expresión evalúa verdadero o falso
    <System.Runtime.CompilerServices.Extension()>
    Public Function [And](Of T)(ByVal expr1 As Expression(Of Func(Of T, Boolean)), ByVal expr2 As Expression(Of Func(Of T, Boolean))) As Expression(Of Func(Of T, Boolean))
        Dim secondBody As InvocationExpression
        Try
            secondBody = Expression.Invoke(expr2, expr1.Parameters.Cast(Of Expression)())
            ' Expression.And likewise evaluates both operands and does not short-circuit like
            ' AndAlso.
            Return Expression.Lambda(Of Func(Of T, Boolean))(Expression.[And](expr1.Body, secondBody), expr1.Parameters)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Module
