' Maps Company records between the Telerik OpenAccess model and CompanyDto objects, and offers
' query, create, update, delete and save operations over one context that is created lazily. Every
' method reaches the database through the Context property, so work done by Create, Update,
' UpdateDiff and Delete builds up in that one context until SaveChanges or CreateMany stores it.
' Queries take a LINQ predicate, use a match-all predicate when given Nothing, and convert their
' results through GetDto or GetDtos. SearchCompany builds such a predicate from search criteria
' and passes it to FindCustom.
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports Telerik.OpenAccess
Imports Telerik.OpenAccess.Extensions
Imports System.Collections.Generic
Imports System.Linq
Imports System.Linq.Expressions


Public Class CompanyRepository
Implements IRepository(Of Company, CompanyDto)

    ''' <summary>
    ''' Built on first use of Context and reused for the life of the repository; Dispose releases
    ''' it.
    ''' </summary>
    Private context_ As ContextManagerModel
    Private _ConnectionString As String

    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Constructing the repository opens nothing. The first read builds the model from the stored
    ''' connection string, and later reads return that same instance, so pending changes from
    ''' several calls are stored by one SaveChanges.
    ''' </summary>
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If

            Return context_
        End Get
    End Property

    Public Function FindSingle(expression As Expression(Of Func(Of Company, Boolean))) As CompanyDto Implements IRepository(Of Company, CompanyDto).FindSingle
        ' A Nothing predicate becomes match-all, so FindSingle(Nothing) returns the first company
        ' the query yields.
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' FirstOrDefault gives Nothing when no row matches, and GetDto passes Nothing through
        ' unchanged.
        Dim res = Context.GetAll(Of Company).Where(expression).FirstOrDefault()

		Return GetDto(res)
	End Function

	Public Function Find(expression As Expression(Of Func(Of Company, Boolean))) As IList(Of CompanyDto) Implements IRepository(Of Company, CompanyDto).Find
        If expression Is Nothing Then
            expression = Function(x) True
        End If
        ' The query is deferred; it runs when GetDtos enumerates it.
        Dim res As IQueryable(Of Company) = Context.GetAll(Of Company).Where(expression)

		Return GetDtos(res)
	End Function

	Public Sub SetReadOnly()

        Try
        Catch ex As Exception

        End Try
    End Sub
	' This method is used by the advanced search
	' keep in mind when changing this method
	Public Function FindCustom(expression As Expression(Of Func(Of Company, Boolean)), records As Long) As IList(Of Company) Implements IRepository(Of Company, CompanyDto).FindCustom
		If expression Is Nothing Then
			expression = Function(x) True
		End If
		' Returns entities rather than DTOs. CInt throws OverflowException for a records value
		' outside the Int32 range, and 0 yields an empty list.
		Dim res As IQueryable(Of Company) = Context.GetAll(Of Company).Where(expression).Take(CInt(records))

		Return res.ToList()
	End Function

	''' <summary>
	''' Copies every DTO field, including the primary key, onto a new entity and adds it to the
	''' given context; nothing is stored until that context saves.
	''' </summary>
	Friend Shared Function CreateInternal(dtObj As CompanyDto, context As ContextManagerModel) As Company

        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim ret As New Company()

                ret.PK_Company = dtObj.PK_Company
                ret.FK_ApplicationVersion = dtObj.FK_ApplicationVersion
                ret.Name = dtObj.Name
                ret.BillingIdentifier = dtObj.BillingIdentifier
                ret.Active = dtObj.Active
                ret.AesHash = dtObj.AesHash
                ret.MasterKey = dtObj.MasterKey

        context.Add(ret)

        Return ret

    End Function

    Public Function Create(dtObj As CompanyDto) As Company Implements IRepository(Of Company, CompanyDto).Create
        Return CreateInternal(dtObj, Context)
    End Function

	Public Function CreateMany(entities As IList(Of CompanyDto)) As IList(Of CompanyDto) Implements IRepository(Of Company, CompanyDto).CreateMany
		Dim entlst As IList(Of Company) = New List(Of Company)()

		Try
			' A Nothing DTO makes Create return Nothing, which is kept in the list and maps back
			' to Nothing in the result.
			For Each dto As CompanyDto In entities
				Dim e = Create(dto)
				entlst.Add(e)
			Next

			' The companies are saved together, so if an item fails, none is stored and
			' ClearChanges discards them all.
			Context.SaveChanges()
		Catch ex As Exception
			Context.ClearChanges()
			Throw ex
		End Try
		' The result has one DTO per input item, in input order.
		Return GetDtos(entlst.AsQueryable())
	End Function

	Friend Shared Function UpdateInternal(dtObj As CompanyDto, context As ContextManagerModel) As Company
		If dtObj Is Nothing Then
			Return Nothing
		End If
        ' Finds the tracked entity by primary key. The method returns Nothing when the DTO is
        ' Nothing or no row has that key. The changed values are stored only by a later
        ' SaveChanges.
        Dim res = context.GetAll(Of Company)().Where(Function(t) t.PK_Company = dtObj.PK_Company).Select(Function(t) t).FirstOrDefault()
		If res Is Nothing Then
			Return Nothing
		End If

        res.FK_ApplicationVersion = dtObj.FK_ApplicationVersion
        res.Name = dtObj.Name
        res.BillingIdentifier = dtObj.BillingIdentifier
        res.Active = dtObj.Active
        res.AesHash = dtObj.AesHash
        res.MasterKey = dtObj.MasterKey

        Return res
	End Function

	Friend Shared Function UpdateInternalDiff(dtObj As CompanyDto, context As ContextManagerModel) As Company
		If dtObj Is Nothing Then
			Return Nothing
		End If
		Dim res = context.GetAll(Of Company)().Where(Function(t) t.PK_Company = dtObj.PK_Company).Select(Function(t) t).FirstOrDefault()
		If res Is Nothing Then
			Return Nothing
		End If

        ' Assigns only the fields that differ. Nullable.Equals treats two Nothing values as equal.
        ' The string comparisons use VB's = operator, which treats Nothing and "" as equal, so a
        ' DTO Name of "" leaves a stored Nothing name unchanged.
        If (Not Nullable.Equals(res.FK_ApplicationVersion, dtObj.FK_ApplicationVersion)) Then
            res.FK_ApplicationVersion = dtObj.FK_ApplicationVersion
        End If
        If (Not res.Name = dtObj.Name) Then
            res.Name = dtObj.Name
        End If
        If (Not res.BillingIdentifier = dtObj.BillingIdentifier) Then
            res.BillingIdentifier = dtObj.BillingIdentifier
        End If
        If (Not Nullable.Equals(res.Active, dtObj.Active)) Then
            res.Active = dtObj.Active
        End If
        If (Not res.AesHash = dtObj.AesHash) Then
            res.AesHash = dtObj.AesHash
        End If
        If (Not res.MasterKey = dtObj.MasterKey) Then
            res.MasterKey = dtObj.MasterKey
        End If

		Return res
	End Function

	Public Function Update(dtObj As CompanyDto) As Company Implements IRepository(Of Company, CompanyDto).Update
		' Unlike UpdateDiff, this assigns every field, whether or not it differs from the
		' stored record.
		Return UpdateInternal(dtObj, Context)
	End Function ' Company Update

	Public Function UpdateDiff(dtObj As CompanyDto) As Company Implements IRepository(Of Company, CompanyDto).UpdateDiff
		Return UpdateInternalDiff(dtObj, Context)
	End Function ' Company Update

    Public Sub Delete(dtObj As CompanyDto) Implements IRepository(Of Company, CompanyDto).Delete

        If dtObj Is Nothing Then
            Return
        End If

        ' This does nothing when there is no matching row. The removal is stored only when
        ' SaveChanges runs.
        Dim res = Context.GetAll(Of Company)().Where(Function(t) t.PK_Company = dtObj.PK_Company).Select(Function(t) t).FirstOrDefault()

		If res IsNot Nothing Then
			Context.Delete(res)
		End If
	End Sub ' Company Delete

	Public Sub SaveChanges() Implements IRepository(Of Company, CompanyDto).SaveChanges
		Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies all seven fields, including AesHash and MasterKey, into a new DTO.
    ''' </summary>
    Public Shared Function GetDto(oaObj As Company) As CompanyDto
        If oaObj Is Nothing Then
            Return Nothing
        End If

        Dim ret As New CompanyDto()
        ret.PK_Company = oaObj.PK_Company
        ret.FK_ApplicationVersion = oaObj.FK_ApplicationVersion
        ret.Name = oaObj.Name
        ret.BillingIdentifier = oaObj.BillingIdentifier
        ret.Active = oaObj.Active
        ret.AesHash = oaObj.AesHash
        ret.MasterKey = oaObj.MasterKey
        Return ret
    End Function

	Public Shared Function GetDtos(oaObjects As IQueryable(Of Company)) As IList(Of CompanyDto)
		Dim result As IList(Of CompanyDto) = New List(Of CompanyDto)()
		' Enumerating the query runs it, and each entity is mapped in order.
		For Each item As Company In oaObjects
            result.Add(GetDto(item))
		Next item
		Return result
	End Function

	Public Sub Dispose() Implements IRepository(Of Company, CompanyDto).Dispose
		Try
			' context_ is still Nothing if Context was never read, so there is nothing to release.
			If context_ IsNot Nothing Then
				context_.Dispose()
			End If
		Catch ex As Exception
		End Try
	End Sub

	Public Function SearchCompany(ByVal expression As FindExpression) As List(Of CompanyDto)
		Try
			' Starts from a true predicate and ANDs on each recognised criterion. Unknown member
			' names or search types are skipped, so an empty criteria list returns all companies
			' up to Records. For example, Name Contains "son" plus Active Equal "true" becomes
			' c.Name.Contains("son") And c.Active = True.
			Dim predicate As Expression(Of Func(Of Company, Boolean)) = PredicateBuilder.[True](Of Company)()
			For Each criteria In expression.SearchParameters
				Select Case criteria.MemberName
					Case "Name"
						If criteria.SearchType = SearchCriteria.SearchTypeConstant.Equal Then
							predicate = predicate.[And](Function(c) c.Name = criteria.Value)
						ElseIf criteria.SearchType = SearchCriteria.SearchTypeConstant.Contains Then
							predicate = predicate.[And](Function(c) c.Name.Contains(criteria.Value))
						End If
					Case "BillingIdentifier"
						If criteria.SearchType = SearchCriteria.SearchTypeConstant.Equal Then
							predicate = predicate.[And](Function(c) c.BillingIdentifier = criteria.Value)
						ElseIf criteria.SearchType = SearchCriteria.SearchTypeConstant.Contains Then
							predicate = predicate.[And](Function(c) c.BillingIdentifier.Contains(criteria.Value))
						End If
					Case "Active"
						If criteria.SearchType = SearchCriteria.SearchTypeConstant.Equal Then
                            ' Convert.ToBoolean accepts only "True" or "False", in any letter
                            ' case. Any other text throws FormatException, which the Catch below
                            ' rethrows.
                            predicate = predicate.[And](Function(c) c.Active = Convert.ToBoolean(criteria.Value))
                        End If
				End Select
			Next
            ' FindCustom applies the expression.Records limit to the query.
            Dim data As List(Of Company) = FindCustom(predicate, expression.Records)
            Return GetDtos(data.AsQueryable())
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
