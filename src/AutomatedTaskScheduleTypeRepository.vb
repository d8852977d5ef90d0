' Maps AutomatedTaskScheduleType entities to and from DTOs over one lazily created model context.
' Reads filter Context.GetAll with the caller's expression and turn the rows into detached DTOs
' through GetDto and GetDtos. Create, Update, UpdateDiff and Delete only stage changes on that
' shared context. Nothing reaches the database until SaveChanges runs, or until CreateMany saves
' its own batch. Because every member shares context_, one SaveChanges commits whatever earlier
' calls staged, and Dispose releases the context.
Imports System.Collections.Generic
Imports System.Linq
Imports Telerik.OpenAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess

Public Class AutomatedTaskScheduleTypeRepository
	Implements IRepository(Of SOLNEVAN.ContextManager.Services.DataAccess.AutomatedTaskScheduleType, SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTaskScheduleTypeDto)

	''' <summary>
	''' Created on first read of Context and shared by every member; Dispose reads this field
	''' directly.
	''' </summary>
	Private context_ As ContextManagerModel
	Private _ConnectionString As String

	''' <summary>
	''' Only stores the connection string; no model is built until Context is first read.
	''' </summary>
	Public Sub New(ConnectionString As String)
		Me._ConnectionString = ConnectionString
	End Sub

	''' <summary>
	''' The first read builds the model from the stored connection string, and each later read
	''' returns that same instance.
	''' </summary>
	Protected ReadOnly Property Context() As ContextManagerModel
		Get
			If context_ Is Nothing Then
				context_ = New ContextManagerModel(_ConnectionString)
			End If
			Return context_
		End Get
	End Property


	''' <summary>
	''' A Nothing expression matches every row, so the first row the query yields comes back; no
	''' match gives Nothing, since GetDto maps Nothing to Nothing.
	''' </summary>
	Public Function FindSingle(expression As System.Linq.Expressions.Expression(Of System.Func(Of SOLNEVAN.ContextManager.Services.DataAccess.AutomatedTaskScheduleType, Boolean))) As SOLNEVAN.ContextManager.Services.BusinessEntities.AutomatedTaskScheduleTypeDto Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).FindSingle
		If expression Is Nothing Then
			expression =	Function(x) True
		End If

		Dim entity As AutomatedTaskScheduleType = Context.GetAll(Of AutomatedTaskScheduleType)().Where(expression).FirstOrDefault()

		Return GetDto(entity)
	End Function

	''' <summary>
	''' Returns detached DTO copies, so editing them changes nothing tracked; send them back through
	''' Update or UpdateDiff.
	''' </summary>
	Public Function Find(expression As System.Linq.Expressions.Expression(Of System.Func(Of SOLNEVAN.ContextManager.Services.DataAccess.AutomatedTaskScheduleType, Boolean))) As IList(Of AutomatedTaskScheduleTypeDto) Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).Find
		If expression Is Nothing Then
			expression =	Function(x) True
		End If

		' The query is deferred and runs when GetDtos enumerates it.
		Dim results As IQueryable(Of AutomatedTaskScheduleType)  = Context.GetAll(Of AutomatedTaskScheduleType)().Where(expression)

		Return GetDtos(results)
	End Function

	Public Sub SetReadOnly()
		Try
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Unlike Find, this returns the context's own entities, so edits to them are tracked and
	''' written by SaveChanges. The CInt conversion throws OverflowException when records exceeds
	''' Int32.MaxValue; records = 5 yields at most five rows.
	''' </summary>
	Public Function FindCustom(expression As System.Linq.Expressions.Expression(Of System.Func(Of SOLNEVAN.ContextManager.Services.DataAccess.AutomatedTaskScheduleType, Boolean)), records As Long) As IList(Of SOLNEVAN.ContextManager.Services.DataAccess.AutomatedTaskScheduleType) Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).FindCustom
		If expression Is Nothing Then
				  expression = Function(x) True
		End If

		Dim results As IQueryable(Of AutomatedTaskScheduleType) = Context.GetAll(Of AutomatedTaskScheduleType)().Where(expression).Take(CInt(records))

		Return results.ToList()
	End Function


	''' <summary>
	''' Copies every DTO field, the primary key included, and registers the entity with the given
	''' context, where it stays pending until that context saves; a Nothing DTO adds nothing.
	''' </summary>
	Friend Shared Function CreateInternal(dtObj As AutomatedTaskScheduleTypeDto, dataContext As ContextManagerModel) As AutomatedTaskScheduleType
		If dtObj Is Nothing Then
			Return Nothing
		End If

		Dim entity As New AutomatedTaskScheduleType()
		entity.PK_AutomatedTaskScheduleType = dtObj.PK_AutomatedTaskScheduleType
		entity.ScheduleTypeName = dtObj.ScheduleTypeName
		entity.ClassName = dtObj.ClassName
		entity.AssemblyName = dtObj.AssemblyName
		dataContext.Add(entity)
		Return entity
	End Function

	Public Function Create(dtObj As AutomatedTaskScheduleTypeDto) As AutomatedTaskScheduleType Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).Create
		' Return instance that is attached to the current context
		Return CreateInternal(dtObj, Context)
	End Function

	''' <summary>
	''' A Nothing item makes Create return Nothing, so Result keeps a Nothing slot and the returned
	''' list stays aligned with the input. A Nothing list fails in For Each and goes through the
	''' same clear-and-rethrow path.
	''' </summary>
	Public Function CreateMany(entities As IList(Of AutomatedTaskScheduleTypeDto)) As IList(Of AutomatedTaskScheduleTypeDto) Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).CreateMany
		Dim Result As IList(Of AutomatedTaskScheduleType) = New List(Of AutomatedTaskScheduleType)()
		Try
			' SaveChanges runs once after all items, so a failing item leaves none committed.
			' ClearChanges discards the batch's unsaved work before rethrowing.
			For Each dtObj As AutomatedTaskScheduleTypeDto In entities
				Dim entity As AutomatedTaskScheduleType = Create(dtObj)
				Result.Add(entity)
			Next
			Context.SaveChanges()
		Catch ex As Exception
			Context.ClearChanges()
			Throw ex
		End Try

		' One DTO per input, in input order, built after the save.
		Return GetDtos(Result.AsQueryable())
	End Function

	''' <summary>
	''' Finds the row by primary key through the given context and overwrites the three non-key
	''' fields unconditionally; the key itself never changes. A missing row throws
	''' OpenAccessException with the id and type name. The changes stay pending until SaveChanges.
	''' </summary>
	Friend Shared Function UpdateInternal(dtObj As AutomatedTaskScheduleTypeDto, dataContext As ContextManagerModel) As AutomatedTaskScheduleType
		If dtObj Is Nothing Then
			Return Nothing
		End If

		' Important: Use GetAll in order to work with the Context, so the object will be attached to the current context.
		Dim entity As AutomatedTaskScheduleType = (From t In dataContext.GetAll(Of AutomatedTaskScheduleType)() Where t.PK_AutomatedTaskScheduleType = dtObj.PK_AutomatedTaskScheduleType Select t).FirstOrDefault()
		If entity Is Nothing Then
			Dim id As Object = dtObj.PK_AutomatedTaskScheduleType
			Dim typeName As String = GetType(AutomatedTaskScheduleType).FullName
			Throw New OpenAccessException(String.Format("An object with id = '{0}' and type = '{1}' was not found in the database.", id, typeName))
		End If

		entity.ScheduleTypeName = dtObj.ScheduleTypeName
		entity.ClassName = dtObj.ClassName
		entity.AssemblyName = dtObj.AssemblyName
		Return entity
	End Function

	''' <summary>
	''' Same lookup and same not-found error as UpdateInternal, but each field is assigned only when
	''' its value differs, so unchanged fields are left untouched on the tracked entity.
	''' </summary>
	Friend Shared Function UpdateInternalDiff(dtObj As AutomatedTaskScheduleTypeDto, dataContext As ContextManagerModel) As AutomatedTaskScheduleType
		If dtObj Is Nothing Then
			Return Nothing
		End If

		' Important: Use GetAll in order to work with the Context, so the object will be attached to the current context.
		Dim entity As AutomatedTaskScheduleType = (From t In dataContext.GetAll(Of AutomatedTaskScheduleType)() Where t.PK_AutomatedTaskScheduleType = dtObj.PK_AutomatedTaskScheduleType Select t).FirstOrDefault()
		If entity Is Nothing Then
			Dim id As Object = dtObj.PK_AutomatedTaskScheduleType
			Dim typeName As String = GetType(AutomatedTaskScheduleType).FullName
			Throw New OpenAccessException(String.Format("An object with id = '{0}' and type = '{1}' was not found in the database.", id, typeName))
		End If

		If entity.ScheduleTypeName <> dtObj.ScheduleTypeName Then
			entity.ScheduleTypeName = dtObj.ScheduleTypeName
		End If
		If entity.ClassName <> dtObj.ClassName Then
			entity.ClassName = dtObj.ClassName
		End If
		If entity.AssemblyName <> dtObj.AssemblyName Then
			entity.AssemblyName = dtObj.AssemblyName
		End If
		Return entity
	End Function

	''' <summary>
	''' Stages the change on the shared context; the caller must call SaveChanges to persist it.
	''' </summary>
	Public Function Update(dtObj As AutomatedTaskScheduleTypeDto) As AutomatedTaskScheduleType Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).Update
		Return UpdateInternal(dtObj, Context)
	End Function

	Public Function UpdateDiff(dtObj As AutomatedTaskScheduleTypeDto) As AutomatedTaskScheduleType Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).UpdateDiff
		Return UpdateInternalDiff(dtObj, Context)
	End Function

	''' <summary>
	''' A Nothing DTO or an unknown key is ignored without error; the row is removed only when
	''' SaveChanges runs.
	''' </summary>
	Public Sub Delete(dtObj As AutomatedTaskScheduleTypeDto) Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).Delete
		If dtObj Is Nothing Then
			Return
		End If

		' Important: Use GetAll in order to work with the Context, so the object will be attached to the current context.
		Dim entity As AutomatedTaskScheduleType = (From t In Context.GetAll(Of AutomatedTaskScheduleType)() Where t.PK_AutomatedTaskScheduleType = dtObj.PK_AutomatedTaskScheduleType Select t).FirstOrDefault()
		If entity IsNot Nothing Then
			Context.Delete(entity)
		End If
	End Sub


	''' <summary>
	''' Commits everything pending on the shared context, including staged creates, updates and
	''' deletes and any edits to entities returned by FindCustom.
	''' </summary>
	public Sub SaveChanges() Implements IRepository(Of AutomatedTaskScheduleType, AutomatedTaskScheduleTypeDto).SaveChanges

		Context.SaveChanges()

	End Sub


	''' <summary>
	''' Field-by-field copy; a field added to the entity must also be added here, in CreateInternal
	''' and in both update methods.
	''' </summary>
	Public Shared Function GetDto(oaObj As AutomatedTaskScheduleType) As AutomatedTaskScheduleTypeDto
		If oaObj Is Nothing Then
			Return Nothing
		End If

		Dim dto As New AutomatedTaskScheduleTypeDto()
		dto.PK_AutomatedTaskScheduleType = oaObj.PK_AutomatedTaskScheduleType
		dto.ScheduleTypeName = oaObj.ScheduleTypeName
		dto.ClassName = oaObj.ClassName
		dto.AssemblyName = oaObj.AssemblyName
		Return dto
	End Function
	''' <summary>
	''' Enumerating runs any deferred query; Nothing elements become Nothing entries.
	''' </summary>
	public Shared Function GetDtos(oaObjects As IQueryable(Of AutomatedTaskScheduleType)) As IList(Of AutomatedTaskScheduleTypeDto)
		Dim result As IList(Of AutomatedTaskScheduleTypeDto) = New List(Of AutomatedTaskScheduleTypeDto)()
		For Each oaObj As AutomatedTaskScheduleType In oaObjects
			result.Add(GetDto(oaObj))
		Next
		Return result
	End Function

	''' <summary>
	''' Checks the field rather than Context, so disposing a repository that was never used does not
	''' build a model just to close it.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose
		Try
			If context_ IsNot Nothing Then
				context_.Dispose()
			End If
		Catch ex As Exception
		End Try
	End Sub
End Class
