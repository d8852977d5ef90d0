Imports System.Linq.Expressions
Imports Telerik.OpenAccess
Imports SOLNEVAN.ContextManager.Services.DataAccess

Imports SOLNEVAN.ContextManager.Services.BusinessEntities

''' <summary>
''' Repository for FrameworkSystem records, mapping them to and from FrameworkSystemDto over one
''' lazily created context.
''' </summary>
Public Class FrameworkSystemRepository
	Implements IRepository(Of FrameworkSystem, FrameworkSystemDto)

	' OpenAccess ObjectContext only can handle one transaction at time.
	Private context_ As ContextManagerModel

	Private _ConnectionString As String

	Sub New(ConnectionString As String)
		Me._ConnectionString = ConnectionString
	End Sub

	Protected ReadOnly Property Context() As ContextManagerModel
		Get
			' Created on first use; the same context serves every call on this repository
			' until Dispose.
			If (context_ Is Nothing) Then
				context_ = New ContextManagerModel(_ConnectionString)
			End If
			Return context_
		End Get
	End Property


#Region "Members"
	' FindSingle       Returns the single FrameworkSystem object based on the expression.
	' Find      Returns FrameworkSystem objects based on the expression.
	' Create Returns new FrameworkSystem object.
	' CreateMany      Create multiple FrameworkSystem objects.
	' Update      Updates existing FrameworkSystem object.
	' Delete      Deletes existing FrameworkSystem object.
#End Region

	Public Function FindSingle(expression As Expression(Of Func(Of FrameworkSystem, Boolean))) As FrameworkSystemDto Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).FindSingle

		If (expression Is Nothing) Then
			' With no filter, the first record in unspecified order is returned, or Nothing
			' when the table is empty.
			expression = Function(x) True
		End If

		Dim oaObj As FrameworkSystem = Context.GetAll(Of FrameworkSystem)().Where(expression).FirstOrDefault()

		Return GetDto(oaObj)

	End Function

	Public Function Find(expression As Expression(Of Func(Of FrameworkSystem, Boolean))) As IList(Of FrameworkSystemDto) Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).Find
		Dim oaObjects As IQueryable(Of FrameworkSystem) = Nothing

		If (expression Is Nothing) Then
			expression = Function(x) True
		End If

		oaObjects = Context.GetAll(Of FrameworkSystem)().Where(expression)

		Return GetDtos(oaObjects)

	End Function

	Public Sub SetReadOnly()


		Try
		Catch ex As Exception

		End Try
	End Sub

	Public Function FindCustom(expression As Expression(Of Func(Of FrameworkSystem, Boolean)), records As Long) As IList(Of FrameworkSystem) Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).FindCustom

		If (expression Is Nothing) Then
			expression = Function(x) True
		End If

		' CInt throws OverflowException when records exceeds Int32.MaxValue.
		Dim oaObjects As IQueryable(Of FrameworkSystem) = Context.GetAll(Of FrameworkSystem)().Where(expression).Take(CInt(records))

		' Returns entities still attached to the context, not DTOs.
		Return oaObjects.ToList()

	End Function


	'Receives FrameworkSystemDto and returns a new entity of type FrameworkSystem
	Friend Shared Function CreateInternal(dtObj As FrameworkSystemDto, context As ContextManagerModel) As FrameworkSystem
		If (dtObj Is Nothing) Then
			Return Nothing
		End If
		Dim oaObj As New FrameworkSystem()
		oaObj.PK_FrameworkSystem = dtObj.PK_FrameworkSystem
		oaObj.DBVersion = dtObj.DBVersion

		' Only registers the new entity; nothing is written until SaveChanges. The key is
		' taken from the DTO as given.
		context.Add(oaObj)

		Return oaObj
	End Function

	'Receives FrameworkSystemDto and returns a new entity of type FrameworkSystem
	Public Function Create(dtObj As FrameworkSystemDto) As FrameworkSystem Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).Create
		Return CreateInternal(dtObj, Context)
	End Function

	Public Function CreateMany(entities As IList(Of FrameworkSystemDto)) As IList(Of FrameworkSystemDto) Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).CreateMany

		Dim oaEntities As IList(Of FrameworkSystem) = New List(Of FrameworkSystem)

		Try
			For Each dtObj As FrameworkSystemDto In entities
				' A Nothing item gives a Nothing entity, which ends up as a Nothing entry in
				' the returned list.
				Dim oaObj As FrameworkSystem = Create(dtObj)
				oaEntities.Add(oaObj)
			Next
			' The records are saved together, so if an item fails, none is stored and
			' ClearChanges drops the unsaved changes of them all.
			Context.SaveChanges()

		Catch ex As Exception
			Context.ClearChanges()
			Throw ex
		End Try

		Return GetDtos(oaEntities.AsQueryable())

	End Function

	' Receives FrameworkSystemDto and returns existing or updated entity of type FrameworkSystem
	Friend Shared Function UpdateInternal(dtObj As FrameworkSystemDto, context As ContextManagerModel) As FrameworkSystem
		If (dtObj Is Nothing) Then
			Return Nothing
		End If

		' Matches by key; no match returns Nothing and nothing changes. The new value is
		' stored only on SaveChanges.
		Dim oaObj As FrameworkSystem = context.GetAll(Of FrameworkSystem)().Where(Function(t) t.PK_FrameworkSystem = dtObj.PK_FrameworkSystem).Select(Function(t) t).FirstOrDefault()

		If oaObj Is Nothing Then
			Return Nothing
		End If

		oaObj.DBVersion = dtObj.DBVersion

		Return oaObj
	End Function

	' Receives FrameworkSystemDto and returns updated entity of type FrameworkSystem
	Friend Shared Function UpdateInternalDiff(dtObj As FrameworkSystemDto, context As ContextManagerModel) As FrameworkSystem
		If dtObj Is Nothing Then
			Return Nothing
		End If

		Dim oaObj As FrameworkSystem = context.GetAll(Of FrameworkSystem)().Where(Function(t) t.PK_FrameworkSystem = dtObj.PK_FrameworkSystem).Select(Function(t) t).FirstOrDefault()

		If oaObj Is Nothing Then
			Return Nothing
		End If

		If (Not (oaObj.DBVersion = dtObj.DBVersion)) Then
			oaObj.DBVersion = dtObj.DBVersion
		End If
		Return oaObj
	End Function

	Public Function Update(dtObj As FrameworkSystemDto) As FrameworkSystem Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).Update

		' Update always writes DBVersion; UpdateDiff writes it only when it differs.
		Return UpdateInternal(dtObj, Context)
	End Function

	Public Function UpdateDiff(dtObj As FrameworkSystemDto) As FrameworkSystem Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).UpdateDiff
		Return UpdateInternalDiff(dtObj, Context)
	End Function

	Public Sub Delete(dtObj As FrameworkSystemDto) Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).Delete
		If (dtObj Is Nothing) Then
			Return
		End If

		Dim oaObj As FrameworkSystem = Context.GetAll(Of FrameworkSystem)().Where(Function(t) t.PK_FrameworkSystem = dtObj.PK_FrameworkSystem).Select(Function(t) t).FirstOrDefault()
		If oaObj IsNot Nothing Then
			' A missing record is ignored; the delete takes effect only on SaveChanges.
			Context.Delete(oaObj)
		End If

	End Sub


	Public Sub SaveChanges() Implements IRepository(Of FrameworkSystem, FrameworkSystemDto).SaveChanges
		Context.SaveChanges()

	End Sub


	'Receives FrameworkSystem entity and returns new FrameworkSystemDto
	Public Shared Function GetDto(oaObj As FrameworkSystem) As FrameworkSystemDto
		If oaObj Is Nothing Then
			Return Nothing
		End If

		Dim dtObj As New FrameworkSystemDto()

		dtObj.PK_FrameworkSystem = oaObj.PK_FrameworkSystem
		dtObj.DBVersion = oaObj.DBVersion

		Return dtObj

	End Function

	' Receives list of FrameworkSystem entities and returns a list of FrameworkSystemDto
	Public Shared Function GetDtos(oaObjects As IQueryable(Of FrameworkSystem)) As IList(Of FrameworkSystemDto)
		Dim listDto As IList(Of FrameworkSystemDto) = New List(Of FrameworkSystemDto)()

		' Enumerating a query here runs it against the database.
		For Each oaObj As FrameworkSystem In oaObjects
			listDto.Add(GetDto(oaObj))
		Next
		Return listDto
	End Function


	Public Sub Dispose() Implements IDisposable.Dispose


		Try
			' Only a context that was created is disposed; errors while disposing are
			' swallowed.
			If context_ IsNot Nothing Then
				context_.Dispose()
			End If
		Catch ex As Exception

		End Try
	End Sub

End Class
