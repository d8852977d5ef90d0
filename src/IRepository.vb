' Declares a generic repository contract that pairs a stored entity type with its DTO. Reads
' filter by an expression tree, and writes are staged until SaveChanges runs.
Imports System.Linq.Expressions

Public Interface IRepository(Of TEntity, TDto) : Inherits IDisposable

    Function FindSingle(ByVal exp As Expression(Of Func(Of TEntity, Boolean))) As TDto
    Function Find(ByVal exp As Expression(Of Func(Of TEntity, Boolean))) As IList(Of TDto)
    Function FindCustom(ByVal exp As Expression(Of Func(Of TEntity, Boolean)), ByVal record As Long) As IList(Of TEntity)

    Function Create(ByVal entity As TDto) As TEntity
    Function CreateMany(ByVal entities As IList(Of TDto)) As IList(Of TDto)
    Function Update(ByVal entity As TDto) As TEntity
    Function UpdateDiff(ByVal entity As TDto) As TEntity
    Sub Delete(ByVal entity As TDto)

    Sub SaveChanges()

End Interface
