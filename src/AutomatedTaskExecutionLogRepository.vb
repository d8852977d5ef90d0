' Maps automated task execution log rows between the persistent entity and its DTO, and offers
' query, create, update and delete operations over them. Every operation goes through one lazily
' created ContextManagerModel built from the connection string. Create, Update, UpdateDiff and
' Delete only stage changes in that context until SaveChanges is called; CreateMany is the
' exception and saves on its own. Query methods turn a null filter into one that matches every
' row, and GetDto and GetDtos convert results to DTOs. The shared Internal functions take the
' context as a parameter, so callers that hold their own context can reuse the same mapping.
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports Telerik.OpenAccess
Imports System.Linq.Expressions

Public Class AutomatedTaskExecutionLogRepository
    Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto)

    ''' <summary>
    ''' Created on first use by Context and disposed by Dispose; it stays Nothing if no operation
    ''' ever reached the database.
    ''' </summary>
    Private context_ As ContextManagerModel
    Private _ConnectionString As String

    ''' <summary>
    ''' Only stores the connection string; no connection or context is opened here.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        Me._ConnectionString = ConnectionString
    End Sub

    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            ' Because the context is created lazily, every later call on this instance shares it,
            ' so changes staged by Create, Update and Delete accumulate until SaveChanges.
            If context_ Is Nothing Then

                context_ = New ContextManagerModel(Me._ConnectionString)
            End If

            Return Me.context_
        End Get
    End Property

    Public Function FindSingle(expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskExecutionLog, Boolean))) As BusinessEntities.AutomatedTaskExecutionLogDto Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).FindSingle
        ' A null filter becomes one that is true for every row, so FindSingle(Nothing) returns the
        ' first row the query yields, or Nothing on an empty table.
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        Dim oaObject = Context.GetAll(Of AutomatedTaskExecutionLog)().Where(expression).FirstOrDefault()

        ' GetDto returns Nothing when no row matched, so callers must check the result for
        ' Nothing.
        Return AutomatedTaskExecutionLogRepository.GetDto(oaObject)
    End Function

    Public Function Find(expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskExecutionLog, Boolean))) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskExecutionLogDto) Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).Find
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' The query is deferred here and runs when GetDtos enumerates it; a null filter returns
        ' every row.
        Dim oaObjects = Context.GetAll(Of AutomatedTaskExecutionLog)().Where(expression)

        Return AutomatedTaskExecutionLogRepository.GetDtos(oaObjects)
    End Function

    Public Sub SetReadOnly()
        Try
        Catch ex As Exception

        End Try
    End Sub

    Public Function FindCustom(expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskExecutionLog, Boolean)), records As Long) As System.Collections.Generic.IList(Of AutomatedTaskExecutionLog) Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).FindCustom
        If expression Is Nothing Then
            expression = Function(x) True
        End If
        ' CInt throws OverflowException when records exceeds Integer.MaxValue, and a count of zero
        ' or less yields an empty list. For example, records = 5 with a null filter returns at
        ' most the first five rows.
        Dim oaObjects = Context.GetAll(Of AutomatedTaskExecutionLog)().Where(expression).Take(CInt(records))

        ' Unlike Find, this returns the entity objects taken from the shared context rather than
        ' DTO copies.
        Return oaObjects.ToList()
    End Function

    ''' <summary>
    ''' Copies every DTO field, including the primary key, onto a new entity and registers it with
    ''' the given context; nothing is written until that context saves. A null DTO returns Nothing
    ''' without touching the context.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As AutomatedTaskExecutionLogDto, context As ContextManagerModel) As AutomatedTaskExecutionLog
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj As AutomatedTaskExecutionLog = New AutomatedTaskExecutionLog()
        oaObj.PK_AutomatedTaskExecutionLog = dtObj.PK_AutomatedTaskExecutionLog
        oaObj.FK_AutomatedTaskPerCompany = dtObj.FK_AutomatedTaskPerCompany
        oaObj.EntryDate = dtObj.EntryDate
        oaObj.TaskName = dtObj.TaskName
        oaObj.CompanyName = dtObj.CompanyName
        oaObj.EntryType = dtObj.EntryType
        oaObj.Title = dtObj.Title
        oaObj.Message = dtObj.Message
        oaObj.WinServiceName = dtObj.WinServiceName
        oaObj.ComputerName = dtObj.ComputerName
        context.Add(oaObj)

        Return oaObj
    End Function

    Public Function Create(dtObj As BusinessEntities.AutomatedTaskExecutionLogDto) As AutomatedTaskExecutionLog Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).Create
        ' Stages the insert in the shared context; call SaveChanges to persist it.
        Return CreateInternal(dtObj, Me.Context)
    End Function

    Public Function CreateMany(entities As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskExecutionLogDto)) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskExecutionLogDto) Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).CreateMany
        Dim lst As IList(Of AutomatedTaskExecutionLog) = New List(Of AutomatedTaskExecutionLog)()
        Try
            For Each dtObj In entities
                ' Create uses the shared context, so each entity joins the same pending batch.
                Dim oa = Create(dtObj)
                lst.Add(oa)
            Next
            ' Saving after the loop commits the entries together. If the third of five fails,
            ' none of them reaches the database.
            Context.SaveChanges()

        Catch ex As Exception
            ' This discards the changes still pending, meaning every entry of the batch, and
            ' then rethrows.
            Context.ClearChanges()
            Throw ex
        End Try

        ' The created entities are mapped back to DTOs only after the save has succeeded.
        Return GetDtos(lst.AsQueryable())
    End Function

    ''' <summary>
    ''' Finds the row by primary key and overwrites every other field from the DTO; the key itself
    ''' is never changed. It returns Nothing for a null DTO or when no row has that key, and the
    ''' changes stay pending in the context until it saves.
    ''' </summary>
    Friend Shared Function UpdateInternal(dtObj As AutomatedTaskExecutionLogDto, context As ContextManagerModel) As AutomatedTaskExecutionLog
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj = (From ent In context.GetAll(Of AutomatedTaskExecutionLog)() Where ent.PK_AutomatedTaskExecutionLog = dtObj.PK_AutomatedTaskExecutionLog Select ent).FirstOrDefault()

        If oaObj Is Nothing Then
            Return Nothing
        End If

        oaObj.FK_AutomatedTaskPerCompany = dtObj.FK_AutomatedTaskPerCompany
        oaObj.EntryDate = dtObj.EntryDate
        oaObj.TaskName = dtObj.TaskName
        oaObj.CompanyName = dtObj.CompanyName
        oaObj.EntryType = dtObj.EntryType
        oaObj.Title = dtObj.Title
        oaObj.Message = dtObj.Message
        oaObj.WinServiceName = dtObj.WinServiceName
        oaObj.ComputerName = dtObj.ComputerName
        Return oaObj
    End Function

    ''' <summary>
    ''' Uses the same lookup, null handling and return value as UpdateInternal.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(dtObj As AutomatedTaskExecutionLogDto, context As ContextManagerModel) As AutomatedTaskExecutionLog
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj = (From ent In context.GetAll(Of AutomatedTaskExecutionLog)() Where ent.PK_AutomatedTaskExecutionLog = dtObj.PK_AutomatedTaskExecutionLog Select ent).FirstOrDefault()

        If oaObj Is Nothing Then
            Return Nothing
        End If

        ' Each field is assigned only when its value differs, so a DTO that differs only in Title
        ' changes only Title on the entity.
        If oaObj.FK_AutomatedTaskPerCompany <> dtObj.FK_AutomatedTaskPerCompany Then oaObj.FK_AutomatedTaskPerCompany = dtObj.FK_AutomatedTaskPerCompany
        If oaObj.EntryDate <> dtObj.EntryDate Then oaObj.EntryDate = dtObj.EntryDate
        If oaObj.TaskName <> dtObj.TaskName Then oaObj.TaskName = dtObj.TaskName
        If oaObj.CompanyName <> dtObj.CompanyName Then oaObj.CompanyName = dtObj.CompanyName
        If oaObj.EntryType <> dtObj.EntryType Then oaObj.EntryType = dtObj.EntryType
        If oaObj.Title <> dtObj.Title Then oaObj.Title = dtObj.Title
        If oaObj.Message <> dtObj.Message Then oaObj.Message = dtObj.Message
        If oaObj.WinServiceName <> dtObj.WinServiceName Then oaObj.WinServiceName = dtObj.WinServiceName
        If oaObj.ComputerName <> dtObj.ComputerName Then oaObj.ComputerName = dtObj.ComputerName
        Return oaObj
    End Function

    ''' <summary>
    ''' Assigns every field, without the field-by-field comparison of UpdateDiff.
    ''' </summary>
    Public Function Update(dtObj As BusinessEntities.AutomatedTaskExecutionLogDto) As AutomatedTaskExecutionLog Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).Update
        Return UpdateInternal(dtObj, Me.Context)
    End Function

    Public Function UpdateDiff(dtObj As BusinessEntities.AutomatedTaskExecutionLogDto) As AutomatedTaskExecutionLog Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).UpdateDiff
        ' Unlike Update, this assigns only the fields whose values differ; both leave the changes
        ' pending until SaveChanges.
        Return UpdateInternalDiff(dtObj, Me.Context)
    End Function

    ''' <summary>
    ''' Stages removal of the row with the DTO's primary key. A null DTO, or a key with no matching
    ''' row, does nothing, and the row stays in the database until SaveChanges.
    ''' </summary>
    Public Sub Delete(dtObj As BusinessEntities.AutomatedTaskExecutionLogDto) Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).Delete
        If dtObj Is Nothing Then
            Return
        End If

        Dim oaObj = (From ent In Context.GetAll(Of AutomatedTaskExecutionLog)() Where ent.PK_AutomatedTaskExecutionLog = dtObj.PK_AutomatedTaskExecutionLog Select ent).FirstOrDefault()

        If oaObj IsNot Nothing Then
            Context.Delete(oaObj)
        End If
    End Sub

    Public Sub SaveChanges() Implements IRepository(Of AutomatedTaskExecutionLog, AutomatedTaskExecutionLogDto).SaveChanges
        ' Commits in one call every pending create, update and delete staged through this
        ' repository's context.
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies every entity field, including the key, into a new DTO; a null entity gives Nothing.
    ''' </summary>
    Public Shared Function GetDto(oaObj As AutomatedTaskExecutionLog) As BusinessEntities.AutomatedTaskExecutionLogDto
        If oaObj Is Nothing Then
            Return Nothing
        End If

        Dim dtObj As AutomatedTaskExecutionLogDto = New AutomatedTaskExecutionLogDto()
        dtObj.PK_AutomatedTaskExecutionLog = oaObj.PK_AutomatedTaskExecutionLog
        dtObj.FK_AutomatedTaskPerCompany = oaObj.FK_AutomatedTaskPerCompany
        dtObj.EntryDate = oaObj.EntryDate
        dtObj.TaskName = oaObj.TaskName
        dtObj.CompanyName = oaObj.CompanyName
        dtObj.EntryType = oaObj.EntryType
        dtObj.Title = oaObj.Title
        dtObj.Message = oaObj.Message
        dtObj.WinServiceName = oaObj.WinServiceName
        dtObj.ComputerName = oaObj.ComputerName
        Return dtObj
    End Function

    Public Shared Function GetDtos(oaObjects As System.Linq.IQueryable(Of AutomatedTaskExecutionLog)) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskExecutionLogDto)

        Dim dtObjects As IList(Of AutomatedTaskExecutionLogDto) = New List(Of AutomatedTaskExecutionLogDto)()

        ' Enumerating runs a deferred query such as the one built in Find, and each entity becomes
        ' one DTO in the same order.
        For Each oaObj As AutomatedTaskExecutionLog In oaObjects
            dtObjects.Add(GetDto(oaObj))
        Next

        Return dtObjects
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Checking the field rather than the Context property avoids building a new context
            ' just to dispose it.
            If context_ IsNot Nothing Then
                context_.Dispose()
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
