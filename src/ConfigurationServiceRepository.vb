' Maps ConfigurationService rows to and from ConfigurationServiceDto objects and offers query,
' create, update and delete operations over them. Every operation goes through one
' ContextManagerModel, which the Context property builds on first use from the connection string
' given to the constructor, and which Dispose releases. Create, Update, UpdateDiff and Delete only
' change the entities that context tracks, and nothing reaches the store until SaveChanges runs,
' except in CreateMany, which saves by itself. Queries return DTOs built by GetDto and GetDtos,
' while FindCustom returns the entities themselves. SearchConfigurationService turns search
' parameters into a predicate and passes it through FindCustom.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports Telerik.OpenAccess

Public Class ConfigurationServiceRepository
    Implements IRepository(Of ConfigurationService, ConfigurationServiceDto)
    
    ''' <summary>
    ''' Created lazily by Context and shared by every instance method, so entities added, changed or
    ''' deleted by one call stay pending until the next SaveChanges.
    ''' </summary>
    Private context_ As ContextManagerModel
    Private _ConnectionString As String

    ''' <summary>
    ''' Only stores the connection string; no context is opened until Context is first read.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        Me._ConnectionString = ConnectionString
    End Sub

    Protected ReadOnly Property Context As ContextManagerModel
        Get
            ' The model is built only on first access, so a repository that is never used opens no
            ' context, and Dispose then has nothing to release.
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    Public Function FindSingle(expression As System.Linq.Expressions.Expression(Of System.Func(Of ConfigurationService, Boolean))) As BusinessEntities.ConfigurationServiceDto Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).FindSingle
        ' A missing filter becomes a match-all predicate, so FindSingle(Nothing) returns the first
        ' row, or Nothing on an empty table because GetDto passes Nothing through.
        If expression Is Nothing Then expression = Function(x) True
        Dim oaObj = Context.GetAll(Of ConfigurationService)().Where(expression).FirstOrDefault()
        Return GetDto(oaObj)
    End Function

    Public Function Find(expression As System.Linq.Expressions.Expression(Of System.Func(Of ConfigurationService, Boolean))) As System.Collections.Generic.IList(Of ConfigurationServiceDto) Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).Find
        ' Same match-all default as FindSingle; GetDtos enumerates the query, so the rows are read
        ' before this method returns.
        If expression Is Nothing Then expression = Function(x) True
        Dim oaObjs = Context.GetAll(Of ConfigurationService)().Where(expression)
        Return GetDtos(oaObjs)
    End Function

    Public Sub SetReadOnly()
        Try

        Catch ex As System.Exception
        
        End Try
    End Sub

    Public Function FindCustom(expression As System.Linq.Expressions.Expression(Of System.Func(Of ConfigurationService, Boolean)), records As Long) As System.Collections.Generic.IList(Of ConfigurationService) Implements IRepository(Of DataAccess.ConfigurationService, ConfigurationServiceDto).FindCustom
        If expression Is Nothing Then expression = Function(x) True
        ' Take limits the row count: with records of 10 and 25 matching rows, only 10 entities
        ' come back, and they are still tracked by Context.
        Dim findResult = Context.GetAll(Of ConfigurationService)().Where(expression).Take(records)
        Return findResult.ToList
    End Function

    
    
    ''' <summary>
    ''' Takes the context as a parameter, so it adds to whichever context the caller passes. The key
    ''' is copied from the DTO rather than generated, and the entity is only added, not saved.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As BusinessEntities.ConfigurationServiceDto, context As ContextManagerModel) As ConfigurationService
        If dtObj Is Nothing Then Return Nothing

        Dim oaObj = New ConfigurationService
        oaObj.PK_ConfigurationService = dtObj.PK_ConfigurationService
        oaObj.Name = dtObj.Name
        oaObj.Value = dtObj.Value
        oaObj.Description = dtObj.Description

        context.Add(oaObj)
        
        Return oaObj
    End Function

    Public Function Create(dtObj As BusinessEntities.ConfigurationServiceDto) As ConfigurationService Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).Create
        Return CreateInternal(dtObj, Me.Context)
    End Function

    Public Function CreateMany(entities As System.Collections.Generic.IList(Of ConfigurationServiceDto)) As System.Collections.Generic.IList(Of ConfigurationServiceDto) Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).CreateMany
        Dim oaList As IList(Of ConfigurationService) = New List(Of ConfigurationService)()
        Try
            For Each obj As ConfigurationServiceDto In entities
                Dim oaObj As ConfigurationService = Me.Create(obj)
                oaList.Add(oaObj)
            Next
            ' Saving after the loop stores the items together. If an item fails, none is stored
            ' and ClearChanges discards them all.
            Me.Context.SaveChanges()
        Catch ex As Exception
            Me.Context.ClearChanges()
            Throw ex
        End Try
        ' The DTOs are rebuilt from the added entities after saving, so they show the values as
        ' they stand once stored.
        Return GetDtos(oaList.AsQueryable())
    End Function
        
    Friend Shared Function UpdateInternal(dtObj As BusinessEntities.ConfigurationServiceDto, context As ContextManagerModel) As ConfigurationService
        If dtObj Is Nothing Then Return Nothing
        ' Looks the row up by key; Select(Function(t) t) leaves the result unchanged.
        Dim oaObj As ConfigurationService = context.GetAll(Of ConfigurationService)().Where(Function(t) t.PK_ConfigurationService = dtObj.PK_ConfigurationService).Select(Function(t) t).FirstOrDefault()
        ' An unknown key returns Nothing and leaves the context unchanged.
        If oaObj Is Nothing Then Return Nothing

        oaObj.Name = dtObj.Name
        oaObj.Value = dtObj.Value
        oaObj.Description = dtObj.Description

        Return oaObj
    End Function

    Friend Shared Function UpdateInternalDiff(dtObj As BusinessEntities.ConfigurationServiceDto, context As ContextManagerModel) As ConfigurationService
        If dtObj Is Nothing Then Return Nothing

        Dim oaObj As ConfigurationService = context.GetAll(Of ConfigurationService)().Where(Function(t) t.PK_ConfigurationService = dtObj.PK_ConfigurationService).Select(Function(t) t).FirstOrDefault()
        If oaObj Is Nothing Then Return Nothing

        ' Each field is assigned only when it differs, so equal fields are left untouched on the
        ' tracked entity; as with Update, nothing is saved here.
        If oaObj.Name <> dtObj.Name Then
            oaObj.Name = dtObj.Name
        End If
        If oaObj.Value <> dtObj.Value Then
            oaObj.Value = dtObj.Value
        End If
        If oaObj.Description <> dtObj.Description Then
            oaObj.Description = dtObj.Description
        End If

        Return oaObj
    End Function

    ''' <summary>
    ''' Copies every field. Changes go to the tracked entity only and are stored by SaveChanges.
    ''' Returns Nothing when the DTO is Nothing or no row has its key.
    ''' </summary>
    Public Function Update(dtObj As BusinessEntities.ConfigurationServiceDto) As ConfigurationService Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).Update
        Return UpdateInternal(dtObj, Me.Context)
    End Function

    Public Function UpdateDiff(dtObj As BusinessEntities.ConfigurationServiceDto) As ConfigurationService Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Me.Context)
    End Function

    Public Sub Delete(dtObj As BusinessEntities.ConfigurationServiceDto) Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).Delete
        If dtObj Is Nothing Then Return
        ' Delete does nothing when no row has the key; a removal is stored only by a later
        ' SaveChanges.
        Dim oaObj As ConfigurationService = Context.GetAll(Of ConfigurationService)().Where(Function(t) t.PK_ConfigurationService = dtObj.PK_ConfigurationService).Select(Function(t) t).FirstOrDefault()
        If oaObj IsNot Nothing Then
            Context.Delete(oaObj)
        End If
    End Sub

    Public Sub SaveChanges() Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).SaveChanges
        ' Stores every pending add, change and delete held by the shared context in one call.
        Me.Context.SaveChanges()
    End Sub

    Public Shared Function GetDto(oaObj As ConfigurationService) As ConfigurationServiceDto
        If oaObj Is Nothing Then Return Nothing
            
        Dim dtObj = New ConfigurationServiceDto
        dtObj.PK_ConfigurationService = oaObj.PK_ConfigurationService
        dtObj.Name = oaObj.Name
        dtObj.Value = oaObj.Value
        dtObj.Description = oaObj.Description
        Return dtObj
    End Function

    Public Shared Function GetDtos(oaObjects As System.Linq.IQueryable(Of ConfigurationService)) As System.Collections.Generic.IList(Of ConfigurationServiceDto)
        Dim dtObjs As IList(Of ConfigurationServiceDto) = New List(Of ConfigurationServiceDto)
        ' Enumerating runs the query, and each entity becomes a new DTO in the same order.
        For Each oaObj In oaObjects
            dtObjs.Add(GetDto(oaObj))
        Next
        Return dtObjs
    End Function          

    Public Sub Dispose() Implements IRepository(Of ConfigurationService, ConfigurationServiceDto).Dispose
        Try
            ' Only a context that Context actually created is disposed.
            If context_ IsNot Nothing Then
                context_.Dispose()
            End If
        Catch ex As System.Exception
        
        End Try
    End Sub

    Public Function SearchConfigurationService(expression As SOLNEVAN.ContextManager.Services.BusinessEntities.FindExpression) As List(Of BusinessEntities.ConfigurationServiceDto)
        Try
        
            ' Starts from an always-true predicate and ANDs one condition per recognized
            ' parameter, so with no parameters it matches every row, limited to Records.
            Dim predicate As System.Linq.Expressions.Expression(Of System.Func(Of ConfigurationService, Boolean)) = PredicateBuilder.[True](Of ConfigurationService)()
            For Each param In expression.SearchParameters
                ' Member names other than these three, and search types other than Equal and
                ' Contains, add no condition. For example, Name Contains "cfg" plus Value Equal
                ' "1" yields rows whose Name contains cfg and whose Value is 1.
                Select Case param.MemberName
                    Case "Name"
                        Select Case param.SearchType
                            Case BusinessEntities.SearchCriteria.SearchTypeConstant.Equal
                                predicate = predicate.[And](Function(c) c.Name = param.Value)
                            Case BusinessEntities.SearchCriteria.SearchTypeConstant.Contains
                                predicate = predicate.[And](Function(c) c.Name.Contains(param.Value))
                        End Select

                    Case "Value"
                        Select Case param.SearchType
                            Case BusinessEntities.SearchCriteria.SearchTypeConstant.Equal
                                predicate = predicate.[And](Function(c) c.Value = param.Value)
                            Case BusinessEntities.SearchCriteria.SearchTypeConstant.Contains
                                predicate = predicate.[And](Function(c) c.Value.Contains(param.Value))
                        End Select

                    Case "Description"
                        Select Case param.SearchType
                            Case BusinessEntities.SearchCriteria.SearchTypeConstant.Equal
                                predicate = predicate.[And](Function(c) c.Description = param.Value)
                            Case BusinessEntities.SearchCriteria.SearchTypeConstant.Contains
                                predicate = predicate.[And](Function(c) c.Description.Contains(param.Value))
                        End Select


                End Select
            Next
            ' FindCustom applies the row limit, and its list is wrapped with AsQueryable only to
            ' fit the parameter type of GetDtos.
            Dim oaObjs = FindCustom(predicate, expression.Records)
            Return GetDtos(oaObjs.AsQueryable())
        Catch ex As System.Exception
            Throw ex
        End Try
    End Function
    
    
End Class
