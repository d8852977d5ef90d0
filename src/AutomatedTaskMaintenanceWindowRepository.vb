' Maps maintenance-window rows between the data model and their DTOs and exposes lookup, insert,
' update and delete over one lazily created model context. Every method works on that same shared
' context, so inserts, updates and deletes stay pending in it until SaveChanges is called, except
' CreateMany, which saves its own batch. Lookups take a LINQ predicate and treat Nothing as "match
' everything". Results pass through GetDto/GetDtos, so callers get detached copies rather than the
' model objects, except FindCustom, which returns the model objects.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities


Public Class AutomatedTaskMaintenanceWindowRepository
    Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto)

    ''' <summary>
    ''' Stays Nothing until the Context property is first read; Dispose checks this field directly
    ''' so it never builds a context only to dispose it.
    ''' </summary>
    Private context_ As DataAccess.ContextManagerModel
    Private _ConnectionString As String

    Public Sub New(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Creates the model from the stored connection string on first use and then returns that same
    ''' instance, so all pending changes collect in one unit of work.
    ''' </summary>
    Protected ReadOnly Property Context() As DataAccess.ContextManagerModel
        Get
            If context_ Is Nothing Then
                context_ = New DataAccess.ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    ''' <summary>
    ''' Returns the first match as a DTO, or Nothing when no row matches, because FirstOrDefault
    ''' yields Nothing and GetDto passes it through.
    ''' </summary>
    Public Function FindSingle(ByVal expression As System.Linq.Expressions.Expression(Of Func(Of DataAccess.AutomatedTaskMaintenanceWindow, Boolean))) As AutomatedTaskMaintenanceWindowDto Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).FindSingle
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        Dim oaObj As DataAccess.AutomatedTaskMaintenanceWindow
        oaObj = Context.GetAll(Of DataAccess.AutomatedTaskMaintenanceWindow)().Where(expression).FirstOrDefault()
        Return GetDto(oaObj)
    End Function

    ''' <summary>
    ''' The query runs only when GetDtos enumerates it; an empty result gives an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Function Find(ByVal expression As System.Linq.Expressions.Expression(Of Func(Of DataAccess.AutomatedTaskMaintenanceWindow, Boolean))) As IList(Of AutomatedTaskMaintenanceWindowDto) Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).Find
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        Dim oaObjects As IQueryable(Of DataAccess.AutomatedTaskMaintenanceWindow)
        oaObjects = Context.GetAll(Of DataAccess.AutomatedTaskMaintenanceWindow)().Where(expression)
        Return GetDtos(oaObjects)
    End Function

    Public Sub SetReadOnly()
        Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hands back model objects instead of DTOs; records is narrowed with CInt, so a value above
    ''' Integer.MaxValue raises an OverflowException before the query is built.
    ''' </summary>
    Public Function FindCustom(ByVal expression As System.Linq.Expressions.Expression(Of Func(Of DataAccess.AutomatedTaskMaintenanceWindow, Boolean)), ByVal records As Long) As IList(Of DataAccess.AutomatedTaskMaintenanceWindow) Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).FindCustom
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        Dim oaObjects As IQueryable(Of DataAccess.AutomatedTaskMaintenanceWindow)
        oaObjects = Context.GetAll(Of DataAccess.AutomatedTaskMaintenanceWindow)().Where(expression).Take(CInt(records))
        Return oaObjects.ToList()
    End Function

    ''' <summary>
    ''' Shared and given its context as an argument, so it adds to whatever context the caller
    ''' supplies; it copies the key from the DTO as well as the data fields and only adds the
    ''' object, leaving saving to the caller.
    ''' </summary>
    Friend Shared Function CreateInternal(ByVal dtObj As AutomatedTaskMaintenanceWindowDto, ByVal context As DataAccess.ContextManagerModel) As DataAccess.AutomatedTaskMaintenanceWindow
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj As New DataAccess.AutomatedTaskMaintenanceWindow()
        oaObj.PK_AutomatedTaskMaintenanceWindow = dtObj.PK_AutomatedTaskMaintenanceWindow
        oaObj.CreatedDate = dtObj.CreatedDate
        oaObj.Reason = dtObj.Reason
        oaObj.CreatedBy = dtObj.CreatedBy
        oaObj.StartingDateTime = dtObj.StartingDateTime
        oaObj.EndingDateTime = dtObj.EndingDateTime

        context.Add(oaObj)

        Return oaObj
    End Function

    ''' <summary>
    ''' Adds to this repository's context without saving; the row reaches storage on the next
    ''' SaveChanges.
    ''' </summary>
    Public Function Create(ByVal dtObj As AutomatedTaskMaintenanceWindowDto) As DataAccess.AutomatedTaskMaintenanceWindow Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).Create
        Return CreateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' Because each Create adds to the shared context, all items are pending together until the
    ''' single save. A Nothing list throws inside the Try, so the catch still clears pending changes
    ''' before rethrowing.
    ''' </summary>
    Public Function CreateMany(ByVal entities As IList(Of AutomatedTaskMaintenanceWindowDto)) As IList(Of AutomatedTaskMaintenanceWindowDto) Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).CreateMany
        Dim list As IList(Of DataAccess.AutomatedTaskMaintenanceWindow) = New List(Of DataAccess.AutomatedTaskMaintenanceWindow)
        Try
            For Each dto In entities
                Dim obj As DataAccess.AutomatedTaskMaintenanceWindow = Create(dto)
                list.Add(obj)
            Next
            ' The items are saved together, so a failure stores none of them.
            Context.SaveChanges()
        Catch ex As Exception
            ' Drops the pending inserts of the batch before the exception is passed on to the
            ' caller.
            Context.ClearChanges()
            Throw ex
        End Try


        ' Converts the model objects that were just saved, so the returned DTOs reflect their
        ' state after SaveChanges.
        Return GetDtos(list.AsQueryable())
    End Function

    ''' <summary>
    ''' Finds the row by key and overwrites all five data fields; the key itself is never changed. A
    ''' Nothing DTO or an unknown key returns Nothing and touches nothing.
    ''' </summary>
    Friend Shared Function UpdateInternal(ByVal dtObj As AutomatedTaskMaintenanceWindowDto, ByVal context As DataAccess.ContextManagerModel) As DataAccess.AutomatedTaskMaintenanceWindow
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObjects = context.GetAll(Of DataAccess.AutomatedTaskMaintenanceWindow)()
        Dim result = (From t In oaObjects
                      Where t.PK_AutomatedTaskMaintenanceWindow = dtObj.PK_AutomatedTaskMaintenanceWindow
                      Select t).FirstOrDefault()

        If result Is Nothing Then
            Return Nothing
        End If

        result.CreatedDate = dtObj.CreatedDate
        result.Reason = dtObj.Reason
        result.CreatedBy = dtObj.CreatedBy
        result.StartingDateTime = dtObj.StartingDateTime
        result.EndingDateTime = dtObj.EndingDateTime

        Return result
    End Function

    ''' <summary>
    ''' Same lookup as UpdateInternal, but each property is assigned only when its current value
    ''' differs. For example, if only EndingDateTime changed, that is the only setter that runs.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(ByVal dtObj As AutomatedTaskMaintenanceWindowDto, ByVal context As DataAccess.ContextManagerModel) As DataAccess.AutomatedTaskMaintenanceWindow
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObjects = context.GetAll(Of DataAccess.AutomatedTaskMaintenanceWindow)()
        Dim result = (From t In oaObjects
                      Where t.PK_AutomatedTaskMaintenanceWindow = dtObj.PK_AutomatedTaskMaintenanceWindow
                      Select t).FirstOrDefault()

        If result Is Nothing Then
            Return Nothing
        End If

        If result.CreatedDate <> dtObj.CreatedDate Then
            result.CreatedDate = dtObj.CreatedDate
        End If

        If result.Reason <> dtObj.Reason Then
            result.Reason = dtObj.Reason
        End If

        If result.CreatedBy <> dtObj.CreatedBy Then
            result.CreatedBy = dtObj.CreatedBy
        End If

        If result.StartingDateTime <> dtObj.StartingDateTime Then
            result.StartingDateTime = dtObj.StartingDateTime
        End If

        If result.EndingDateTime <> dtObj.EndingDateTime Then
            result.EndingDateTime = dtObj.EndingDateTime
        End If

        Return result
    End Function

    Public Function Update(ByVal dtObj As AutomatedTaskMaintenanceWindowDto) As DataAccess.AutomatedTaskMaintenanceWindow Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).Update
        ' Update assigns every field and UpdateDiff compares first; neither one saves, so
        ' SaveChanges is still needed.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(ByVal dtObj As AutomatedTaskMaintenanceWindowDto) As DataAccess.AutomatedTaskMaintenanceWindow Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    ''' <summary>
    ''' Nothing or an unknown key is ignored silently; a found row is only marked for deletion and
    ''' is removed when SaveChanges runs.
    ''' </summary>
    Public Sub Delete(ByVal dtObj As AutomatedTaskMaintenanceWindowDto) Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).Delete
        If dtObj Is Nothing Then
            Return
        End If

        Dim oaObjects = Context.GetAll(Of DataAccess.AutomatedTaskMaintenanceWindow)()
        Dim result = (From t In oaObjects
                      Where t.PK_AutomatedTaskMaintenanceWindow = dtObj.PK_AutomatedTaskMaintenanceWindow
                      Select t).FirstOrDefault()

        If result IsNot Nothing Then
            Context.Delete(result)
        End If

    End Sub

    ''' <summary>
    ''' Commits every pending insert, update and delete made through this repository's context since
    ''' the last save.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of DataAccess.AutomatedTaskMaintenanceWindow, AutomatedTaskMaintenanceWindowDto).SaveChanges
        Context.SaveChanges()
    End Sub


    ''' <summary>
    ''' Copies the key and five data fields into a new DTO, so later edits to the DTO do not reach
    ''' the model object; Nothing maps to Nothing.
    ''' </summary>
    Public Shared Function GetDto(ByVal oaObj As DataAccess.AutomatedTaskMaintenanceWindow) As AutomatedTaskMaintenanceWindowDto
        If oaObj Is Nothing Then
            Return Nothing
        End If

        Dim dtObj = New AutomatedTaskMaintenanceWindowDto()

        dtObj.PK_AutomatedTaskMaintenanceWindow = oaObj.PK_AutomatedTaskMaintenanceWindow
        dtObj.CreatedDate = oaObj.CreatedDate
        dtObj.Reason = oaObj.Reason
        dtObj.CreatedBy = oaObj.CreatedBy
        dtObj.StartingDateTime = oaObj.StartingDateTime
        dtObj.EndingDateTime = oaObj.EndingDateTime


        Return dtObj
    End Function

    ''' <summary>
    ''' Enumerating the argument runs the query. Output order follows the source, and each row maps
    ''' through GetDto, so three rows give three DTOs in the same order.
    ''' </summary>
    Public Shared Function GetDtos(ByVal oaObjects As IQueryable(Of DataAccess.AutomatedTaskMaintenanceWindow)) As IList(Of AutomatedTaskMaintenanceWindowDto)
        Dim dtObjects As IList(Of AutomatedTaskMaintenanceWindowDto) = New List(Of AutomatedTaskMaintenanceWindowDto)

        For Each oaObj In oaObjects
            dtObjects.Add(GetDto(oaObj))
        Next


        Return dtObjects
    End Function

    ''' <summary>
    ''' Disposes the context only if the Context property ever created it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If context_ IsNot Nothing Then
                context_.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
