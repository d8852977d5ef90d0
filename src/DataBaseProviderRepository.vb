' Moves DataBaseProvider rows between a lazily created ContextManagerModel and DataBaseProviderDto
' objects. The queries filter GetAll with a caller's expression, where Nothing matches every row,
' and then copy the results through GetDto or GetDtos. Create, Update, UpdateDiff and Delete only
' stage changes on the shared context, and those changes last until SaveChanges runs; CreateMany
' is the one method that saves by itself. The Friend Shared helpers take the context as a
' parameter instead of reading the Context property.
Imports System.Collections.Generic
Imports System.Linq
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities

Public Class DataBaseProviderRepository
	Implements IRepository(Of DataBaseProvider, DataBaseProviderDto)

	''' <summary>
	''' Shared by every call on this instance, so changes staged by Create, Update and Delete build
	''' up here until SaveChanges. It stays Nothing until Context is first read.
	''' </summary>
	Private context_ As ContextManagerModel
	Private _ConnectionString As String

    ''' <summary>
    ''' Only stores the string. No model is built until Context is first read.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If

            Return context_
        End Get
    End Property

	Public Function FindSingle(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of DataBaseProvider, Boolean))) As DataBaseProviderDto Implements SOLNEVAN.ContextManager.Services.Repositories.IRepository(Of DataAccess.DataBaseProvider, BusinessEntities.DataBaseProviderDto).FindSingle
		If expression Is Nothing Then
			' A null filter becomes a match-all lambda, so FindSingle(Nothing) returns the first
			' provider that GetAll yields, or Nothing when the table is empty.
			expression = Function(x) True
		End If

		Dim oaObject As DataBaseProvider = Context.GetAll(Of DataBaseProvider)().Where(expression).FirstOrDefault()

		Return GetDto(oaObject)
	End Function

	Public Function Find(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of DataBaseProvider, Boolean))) As IList(Of DataBaseProviderDto) Implements SOLNEVAN.ContextManager.Services.Repositories.IRepository(Of DataAccess.DataBaseProvider, BusinessEntities.DataBaseProviderDto).Find
		If expression Is Nothing Then
			expression = Function(x) True
		End If

		' The query is still deferred and runs only when GetDtos enumerates it.
		Dim oaObjects As IQueryable(Of DataBaseProvider) = Context.GetAll(Of DataBaseProvider)().Where(expression)

		Return GetDtos(oaObjects)
	End Function

	Public Sub SetReadOnly()
		Try

		Catch ex As Exception

		End Try
	End Sub

	Public Function FindCustom(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of DataBaseProvider, Boolean)), ByVal records As Long) As System.Collections.Generic.IList(Of DataBaseProvider) Implements SOLNEVAN.ContextManager.Services.Repositories.IRepository(Of DataAccess.DataBaseProvider, BusinessEntities.DataBaseProviderDto).FindCustom
		If expression Is Nothing Then
			expression = Function(x) True
		End If

		' CInt throws OverflowException when records is above Integer.MaxValue. Take(0) gives an
		' empty list. Unlike Find, this returns the entities themselves rather than DTOs.
		Dim result As IQueryable(Of DataBaseProvider) = Context.GetAll(Of DataBaseProvider)().Where(expression).Take(CInt(records))
		Return result.ToList()
	End Function

	Friend Shared Function CreateInternal(ByVal dtObj As DataBaseProviderDto, ByVal context As ContextManagerModel) As DataBaseProvider
		If dtObj Is Nothing Then
			Return Nothing
		End If

		' Copies the key along with Name and Description, so the caller supplies
		' PK_DataBaseProvider.
		Dim oaObj = New DataBaseProvider() With {
			.PK_DataBaseProvider = dtObj.PK_DataBaseProvider,
			.Name = dtObj.Name,
			.Description = dtObj.Description
		}

		' Only stages the insert. A null DTO returns Nothing before this step and adds nothing.
		context.Add(oaObj)

		Return oaObj
	End Function

    Public Function Create(ByVal dtObj As DataBaseProviderDto) As DataBaseProvider Implements IRepository(Of DataBaseProvider, DataBaseProviderDto).Create
        Return DataBaseProviderRepository.CreateInternal(dtObj, Context)
    End Function

	Public Function CreateMany(ByVal entities As IList(Of DataBaseProviderDto)) As IList(Of DataBaseProviderDto) Implements SOLNEVAN.ContextManager.Services.Repositories.IRepository(Of DataAccess.DataBaseProvider, BusinessEntities.DataBaseProviderDto).CreateMany
		Dim listOaObjs As IList(Of DataBaseProvider) = New List(Of DataBaseProvider)()

		Try
			' A Nothing entry gives Nothing from Create, which is added as it is. A Nothing list
			' throws inside the Try, so ClearChanges runs.
			For Each dto As DataBaseProviderDto In entities
				Dim oaObj As DataBaseProvider = Create(dto)
				listOaObjs.Add(oaObj)
			Next

			' Saving once after all items means a failing one leaves none stored.
			' ClearChanges below drops the unsaved items.
			Context.SaveChanges()
		Catch ex As Exception
			Context.ClearChanges()

			Throw ex
		End Try

		' Converts the in-memory list rather than re-querying. A Nothing entry in entities
		' therefore comes back as Nothing at the same index.
		Return GetDtos(listOaObjs.AsQueryable())
	End Function

	Friend Shared Function UpdateInternal(ByVal dtObj As DataBaseProviderDto, ByVal context As ContextManagerModel) As DataBaseProvider
		If dtObj Is Nothing Then
			Return Nothing
		End If

		' Looks the row up by key. A missing row and a null DTO both return Nothing, and the key
		' itself is never changed.
		Dim oaObj As DataBaseProvider = context.GetAll(Of DataBaseProvider)().Where(Function(t) t.PK_DataBaseProvider = dtObj.PK_DataBaseProvider).Select(Function(t) t).FirstOrDefault()

		If oaObj Is Nothing Then
			Return Nothing
		End If

		oaObj.Name = dtObj.Name
		oaObj.Description = dtObj.Description


		Return oaObj
	End Function

	Friend Shared Function UpdateInternalDiff(ByVal dtObj As DataBaseProviderDto, ByVal context As ContextManagerModel) As DataBaseProvider
		If dtObj Is Nothing Then
			Return Nothing
		End If

		Dim oaObj As DataBaseProvider = context.GetAll(Of DataBaseProvider)().Where(Function(t) t.PK_DataBaseProvider = dtObj.PK_DataBaseProvider).Select(Function(t) t).FirstOrDefault()

		If oaObj Is Nothing Then
			Return Nothing
		End If

		' VB string comparison treats Nothing as equal to "". For example, Name Nothing against ""
		' is not assigned, while Description "a" against "b" is.
		If oaObj.Name <> dtObj.Name Then
			oaObj.Name = dtObj.Name
		End If
		If oaObj.Description <> dtObj.Description Then
			oaObj.Description = dtObj.Description
		End If

		Return oaObj
	End Function

    ''' <summary>
    ''' Update writes every field, and UpdateDiff only the changed ones. Neither saves; call
    ''' SaveChanges.
    ''' </summary>
    Public Function Update(ByVal dtObj As DataBaseProviderDto) As DataBaseProvider Implements IRepository(Of DataBaseProvider, DataBaseProviderDto).Update
        ' Changes the entity that the shared context tracks, so a later SaveChanges on this
        ' repository persists it.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(ByVal dtObj As DataBaseProviderDto) As DataBaseProvider Implements IRepository(Of DataBaseProvider, DataBaseProviderDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function


    Public Sub Delete(ByVal dtObj As DataBaseProviderDto) Implements IRepository(Of DataBaseProvider, DataBaseProviderDto).Delete
		If dtObj Is Nothing Then
			Return
		End If

		' A key with no match is silently ignored. A deletion that is found stays staged until
		' SaveChanges.
		Dim oaObj As DataBaseProvider = Context.GetAll(Of DataBaseProvider)().Where(Function(t) t.PK_DataBaseProvider = dtObj.PK_DataBaseProvider).Select(Function(t) t).FirstOrDefault()

		If Not oaObj Is Nothing Then
			Context.Delete(oaObj)
		End If
	End Sub

    Public Sub SaveChanges() Implements IRepository(Of DataBaseProvider, DataBaseProviderDto).SaveChanges
        Context.SaveChanges()
    End Sub

	''' <summary>
	''' Copies all three fields into a new DTO. Nothing passes through as Nothing, which GetDtos
	''' relies on for null list entries.
	''' </summary>
	Public Shared Function GetDto(ByVal oaObj As DataBaseProvider) As DataBaseProviderDto
		If oaObj Is Nothing Then
			Return Nothing
		End If

		Dim dtObj As New DataBaseProviderDto()

		dtObj.PK_DataBaseProvider = oaObj.PK_DataBaseProvider
		dtObj.Name = oaObj.Name
		dtObj.Description = oaObj.Description

		Return dtObj
	End Function

	Public Shared Function GetDtos(ByVal oaObjects As IQueryable(Of DataBaseProvider)) As IList(Of DataBaseProviderDto)
		Dim list As IList(Of DataBaseProviderDto) = New List(Of DataBaseProviderDto)()

		' Enumerating runs any deferred query. The result is a new list in source order.
		For Each oaObj As DataBaseProvider In oaObjects
			list.Add(GetDto(oaObj))
		Next

		Return list
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Try
			' Touches only a context that was actually created, so disposing an unused repository
			' builds no model.
			If Not context_ Is Nothing Then
				context_.Dispose()
			End If
		Catch ex As Exception

		End Try
	End Sub

End Class
