Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports System.Linq.Expressions
Imports Telerik.OpenAccess

Partial Public Class AutomatedTaskCatalogRepository
    Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto)

    ''' <summary>
    ''' Created on first use of Context and reused for every later call, so all staged changes share
    ''' one unit of work until SaveChanges or Dispose.
    ''' </summary>
    Private context_ As ContextManagerModel
    Private _ConnectionString As String 'OpenAccess Online connection 

    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            ' The connection string is only read here, so a context is never opened for an
            ' instance that is never queried.
            If (context_ Is Nothing) Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    ''' <summary>
    ''' Returns the first matching row as a DTO, or Nothing when no row matches, because GetDto
    ''' passes Nothing through.
    ''' </summary>
    Public Function FindSingle(expression As Expression(Of Func(Of DataAccess.AutomatedTaskCatalog, Boolean))) As AutomatedTaskCatalogDto Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).FindSingle
        If (expression Is Nothing) Then
            ' A missing filter matches every row rather than failing.
            expression = Function(x) True
        End If
        Dim entity As DataAccess.AutomatedTaskCatalog
        entity = Context.GetAll(Of DataAccess.AutomatedTaskCatalog)().Where(expression).FirstOrDefault
        Return GetDto(entity)
    End Function

    Public Function Find(expression As Expression(Of Func(Of DataAccess.AutomatedTaskCatalog, Boolean))) As IList(Of AutomatedTaskCatalogDto) Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).Find
        If (expression Is Nothing) Then
            expression = Function(x) True
        End If
        Dim entities As IQueryable(Of DataAccess.AutomatedTaskCatalog)
        entities = Context.GetAll(Of DataAccess.AutomatedTaskCatalog)().Where(expression)
        Return GetDtos(entities)
    End Function

    Public Sub SetReadOnly()
        Try
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Unlike Find, this returns the tracked entities rather than DTOs, capped at the given record
    ''' count by Take.
    ''' </summary>
    Public Function FindCustom(expression As Expression(Of Func(Of DataAccess.AutomatedTaskCatalog, Boolean)), records As Int64) As IList(Of DataAccess.AutomatedTaskCatalog) Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).FindCustom
        If (expression Is Nothing) Then
            expression = Function(x) True
        End If
        Dim oaObjects As IQueryable(Of DataAccess.AutomatedTaskCatalog)
        oaObjects = Context.GetAll(Of DataAccess.AutomatedTaskCatalog)().Where(expression).Take(records)
        Return oaObjects.ToList()
    End Function

    'Create
    ''' <summary>
    ''' Marked Friend, this method should only be called from within the Repository context,
    ''' and should never be exposed to the outside world via WCF or other services.
    ''' </summary>
    ''' <param name="dtObj">Use to create the persistent entity</param>
    ''' <param name="context">A reference to the callers open context</param>
    ''' <returns>The object creted in the database</returns>
    Friend Shared Function CreateInternal(dtObj As AutomatedTaskCatalogDto, context As SOLNEVAN.ContextManager.Services.DataAccess.ContextManagerModel) As DataAccess.AutomatedTaskCatalog
        ' A missing DTO adds nothing and returns Nothing rather than throwing.
        If dtObj Is Nothing Then
            Return Nothing
        End If
        Dim oaObj As DataAccess.AutomatedTaskCatalog = New DataAccess.AutomatedTaskCatalog()
        oaObj.PK_AutomatedTaskCatalog = dtObj.PK_AutomatedTaskCatalog 'Verify PrimaryKey(Identity) properties are not getting overwritten.
        oaObj.TaskName = dtObj.TaskName
        oaObj.ClassName = dtObj.ClassName
        oaObj.AssemblyName = dtObj.AssemblyName
        oaObj.SettingClassName = dtObj.SettingClassName
        oaObj.SettingAssemblyName = dtObj.SettingAssemblyName
        oaObj.CreatedDate = dtObj.CreatedDate
        oaObj.Active = dtObj.Active

        ' The entity is only staged in the caller's context; it reaches the database when that
        ' context saves.
        context.Add(oaObj)
        Return oaObj
    End Function
    Public Function Create(dtObj As AutomatedTaskCatalogDto) As DataAccess.AutomatedTaskCatalog Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).Create
        ' Create does not save; callers must call SaveChanges afterwards.
        Return CreateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' Each item is saved as soon as it is created, so items before a failing one stay committed.
    ''' ClearChanges then only discards the failing item's unsaved state before the exception is
    ''' rethrown.
    ''' </summary>
    Public Function CreateMany(entities As IList(Of AutomatedTaskCatalogDto)) As IList(Of AutomatedTaskCatalogDto) Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).CreateMany
        Dim oaEntities As IList(Of DataAccess.AutomatedTaskCatalog) = New List(Of DataAccess.AutomatedTaskCatalog)()
        Try
            ' push the objects into the database
            For Each dtObj As AutomatedTaskCatalogDto In entities
                ' Create returns Nothing for a Nothing item, and that Nothing is still added to
                ' the list.
                Dim oaEntity As DataAccess.AutomatedTaskCatalog = Create(dtObj)
                oaEntities.Add(oaEntity)            'Add it to the list
            Next
            'save this objects 
            Context.SaveChanges()
        Catch ex As Exception
            Context.ClearChanges()
            Throw ex
        End Try
        Return GetDtos(oaEntities.AsQueryable())
    End Function

    'Update
    ''' <summary>
    ''' Marked Friend, this method should only be called from within the Repository context,
    ''' and should never be exposed to the outside world via WCF or other services.
    ''' </summary>
    ''' <param name="dtObj">Use to update the persistent entity</param>
    ''' <param name="context">A reference to the callers open context</param>
    ''' <returns>The object updated in the database</returns>
    Friend Shared Function UpdateInternal(dtObj As AutomatedTaskCatalogDto, context As SOLNEVAN.ContextManager.Services.DataAccess.ContextManagerModel) As DataAccess.AutomatedTaskCatalog
        If dtObj Is Nothing Then
            Return Nothing
        End If
        ' The row is looked up by primary key; the key itself is never changed here.
        Dim oaObj As DataAccess.AutomatedTaskCatalog
        oaObj = context.GetAll(Of DataAccess.AutomatedTaskCatalog)().Where(Function(t) t.PK_AutomatedTaskCatalog = dtObj.PK_AutomatedTaskCatalog).Select(Function(t) t).FirstOrDefault()
        ' No row with that key gives Nothing, and nothing is staged.
        If oaObj Is Nothing Then
            Return Nothing
        End If
        oaObj.TaskName = dtObj.TaskName
        oaObj.ClassName = dtObj.ClassName
        oaObj.AssemblyName = dtObj.AssemblyName
        oaObj.SettingClassName = dtObj.SettingClassName
        oaObj.SettingAssemblyName = dtObj.SettingAssemblyName
        oaObj.CreatedDate = dtObj.CreatedDate
        oaObj.Active = dtObj.Active
        ' Every field is assigned even when unchanged; the caller's context must still save.
        Return oaObj

    End Function

    ''' <summary>
    ''' Marked Friend, this method should only be called from within the Repository context,
    ''' and should never be exposed to the outside world via WCF or other services.
    ''' </summary>
    ''' <param name="dtObj">Use to update the persistent entity</param>
    ''' <param name="context">A reference to the callers open context</param>
    ''' <returns>The object updated in the database</returns>
    Friend Shared Function UpdateInternalDiff(dtObj As AutomatedTaskCatalogDto, context As SOLNEVAN.ContextManager.Services.DataAccess.ContextManagerModel) As DataAccess.AutomatedTaskCatalog
        If dtObj Is Nothing Then
            Return Nothing
        End If
        Dim oaObj As DataAccess.AutomatedTaskCatalog
        oaObj = context.GetAll(Of DataAccess.AutomatedTaskCatalog)().Where(Function(t) t.PK_AutomatedTaskCatalog = dtObj.PK_AutomatedTaskCatalog).Select(Function(t) t).FirstOrDefault()
        If oaObj Is Nothing Then
            Return Nothing
        End If
        'Because this Update is coming from a Dto we can't tell what has changed or not
        'therefore we manually compare every field to see what is different before we decide to to set this fields
        'in the future if the .rlinq file is modified this code will need to be updated to match those changes
        If oaObj.TaskName <> dtObj.TaskName Then
            oaObj.TaskName = dtObj.TaskName
        End If
        If oaObj.ClassName <> dtObj.ClassName Then
            oaObj.ClassName = dtObj.ClassName
        End If
        If oaObj.AssemblyName <> dtObj.AssemblyName Then
            oaObj.AssemblyName = dtObj.AssemblyName
        End If
        If oaObj.SettingClassName <> dtObj.SettingClassName Then
            oaObj.SettingClassName = dtObj.SettingClassName
        End If
        If oaObj.SettingAssemblyName <> dtObj.SettingAssemblyName Then
            oaObj.SettingAssemblyName = dtObj.SettingAssemblyName
        End If
        If oaObj.CreatedDate <> dtObj.CreatedDate Then
            oaObj.CreatedDate = dtObj.CreatedDate
        End If
        If oaObj.Active <> dtObj.Active Then
            oaObj.Active = dtObj.Active
        End If
        Return oaObj

    End Function

    Public Function Update(dtObj As AutomatedTaskCatalogDto) As DataAccess.AutomatedTaskCatalog Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).Update
        ' Update assigns every field, while UpdateDiff leaves unchanged fields untouched.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(dtObj As AutomatedTaskCatalogDto) As DataAccess.AutomatedTaskCatalog Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    'Delete
    Public Sub Delete(dtObj As AutomatedTaskCatalogDto) Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).Delete
        ' A missing DTO, or a key with no matching row, deletes nothing and raises no error.
        If dtObj Is Nothing Then
            Return
        End If
        Dim oaObj As DataAccess.AutomatedTaskCatalog
        oaObj = Context.GetAll(Of DataAccess.AutomatedTaskCatalog)().Where(Function(t) t.PK_AutomatedTaskCatalog = dtObj.PK_AutomatedTaskCatalog).Select(Function(t) t).FirstOrDefault()
        If oaObj IsNot Nothing Then
            ' The delete is only staged; it reaches the database on SaveChanges.
            Context.Delete(oaObj)
        End If
    End Sub

    Public Sub SaveChanges() Implements IRepository(Of DataAccess.AutomatedTaskCatalog, AutomatedTaskCatalogDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' The primary key is copied too, so a DTO from here can be passed back to Update or Delete.
    ''' </summary>
    Public Shared Function GetDto(oaObj As DataAccess.AutomatedTaskCatalog) As AutomatedTaskCatalogDto
        If oaObj Is Nothing Then
            Return Nothing
        End If
        Dim dtObj As AutomatedTaskCatalogDto = New AutomatedTaskCatalogDto()
        dtObj.PK_AutomatedTaskCatalog = oaObj.PK_AutomatedTaskCatalog
        dtObj.TaskName = oaObj.TaskName
        dtObj.ClassName = oaObj.ClassName
        dtObj.AssemblyName = oaObj.AssemblyName
        dtObj.SettingClassName = oaObj.SettingClassName
        dtObj.SettingAssemblyName = oaObj.SettingAssemblyName
        dtObj.CreatedDate = oaObj.CreatedDate
        dtObj.Active = oaObj.Active

        Return dtObj
    End Function

    Public Shared Function GetDtos(oaObjects As IQueryable(Of DataAccess.AutomatedTaskCatalog)) As IList(Of AutomatedTaskCatalogDto)
        Dim dtObjects As IList(Of AutomatedTaskCatalogDto) = New List(Of AutomatedTaskCatalogDto)()
        ' Enumerating the queryable runs the query, so the database is read here and not when Find
        ' builds it.
        For Each oaObj As DataAccess.AutomatedTaskCatalog In oaObjects
            dtObjects.Add(GetDto(oaObj))
        Next
        Return dtObjects
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Try
            ' A repository that never touched Context has no context to dispose.
            If Not context_ Is Nothing Then
                context_.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
