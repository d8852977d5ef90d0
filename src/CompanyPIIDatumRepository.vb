' Converts CompanyPIIDatum entities held in a lazily built ContextManagerModel to
' CompanyPIIDatumDto objects and back, under the IRepository contract. Queries take a LINQ
' predicate, apply it to the context's entity set and turn the results into DTOs through GetDto
' and GetDtos. Create, Update, UpdateDiff and Delete only stage changes in the context, and they
' reach the store when SaveChanges runs; CreateMany calls the save itself. The Shared Friend
' helpers take the context as an argument, so other code can stage changes in a context it owns.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports Telerik.OpenAccess
Imports Telerik.OpenAccess.FetchOptimization
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports System.Linq.Expressions

Public Class CompanyPIIDatumRepository
    Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto)

    ''' <summary>
    ''' Stays Nothing until the Context property is first read, so Dispose has nothing to release if
    ''' no query or change ever ran.
    ''' </summary>
    Private context_ As ContextManagerModel
    Private _ConnectionString as String

    Public Sub New(ConnectionString as String )
        _ConnectionString = connectionString
    End Sub

    'the context is the datacontext for this model. It should not be instantiated more than once
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            ' Every later call reuses this instance, so changes staged by different methods all
            ' wait for the same SaveChanges.
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    Public Function FindSingle(ByVal expression As Expression(Of Func(Of CompanyPIIDatum, Boolean))) As CompanyPIIDatumDto Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).FindSingle
        ' A Nothing predicate becomes always-true, so this returns the first row in store order,
        ' or Nothing when the table is empty.
        If expression Is Nothing Then expression = Function(x) True

        ' var
        Dim oaObject = Context.GetAll(Of CompanyPIIDatum)().Where(expression).FirstOrDefault

        ' return
        Return GetDto(oaObject)
    End Function

    ''' <summary>
    ''' The query stays deferred here and runs only when GetDtos enumerates it.
    ''' </summary>
    Public Function Find(ByVal expression As Expression(Of Func(Of CompanyPIIDatum, Boolean))) As System.Collections.Generic.IList(Of CompanyPIIDatumDto) Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).Find
        If expression Is Nothing Then expression = Function(x) True

        ' var
        Dim oaObjects = Context.GetAll(Of CompanyPIIDatum)().Where(expression)

        ' return
        Return GetDtos(oaObjects)

    End Function

    Public Sub SetReadOnly()
        Try
        Catch ex As Exception
            'graceful
        End Try
    End Sub

    ''' <summary>
    ''' Returns entities rather than DTOs. CInt throws OverflowException for counts above
    ''' Int32.MaxValue; for example, records = 10 yields at most ten rows.
    ''' </summary>
    Public Function FindCustom(ByVal expression As Expression(Of Func(Of CompanyPIIDatum, Boolean)), ByVal records As Long) As System.Collections.Generic.IList(Of CompanyPIIDatum) Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).FindCustom
        If expression Is Nothing Then expression = Function(x) True

        Dim oaObjects = Context.GetAll(Of CompanyPIIDatum)().Where(expression).Take(CInt(records))

        Return oaObjects.ToList
    End Function

    ''' <summary>
    ''' Copies all four fields, the primary key included, and stages the new entity in the given
    ''' context without saving it.
    ''' </summary>
    Friend Shared Function CreateInternal(ByVal dtObj As CompanyPIIDatumDto, ByVal context As ContextManagerModel) As CompanyPIIDatum
        If dtObj Is Nothing Then Return Nothing

        Dim oaObj As New CompanyPIIDatum

        oaObj.PK_CompanyPIIData = dtObj.PK_CompanyPIIData
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.PIITable = dtObj.PIITable
        oaObj.PIIColumn = dtObj.PIIColumn

        context.Add(oaObj)

        Return oaObj
    End Function

    Public Function Create(ByVal dtObj As CompanyPIIDatumDto) As CompanyPIIDatum Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).Create
        Return CreateInternal(dtObj, Context)
    End Function

    Public Function CreateMany(ByVal entities As IList(Of CompanyPIIDatumDto)) As IList(Of CompanyPIIDatumDto) Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).CreateMany
        Dim oaObjects As IList(Of CompanyPIIDatum) = New List(Of CompanyPIIDatum)
        Dim oaObject As CompanyPIIDatum

        Try
            ' A Nothing DTO makes Create return Nothing, and that Nothing is added to the list and
            ' comes back as Nothing in the same slot of the result.
            For Each dtObj As CompanyPIIDatumDto In entities
                oaObject = Create(dtObj)
                oaObjects.Add(oaObject)
            Next
            ' Saving once after all items means a failure leaves none of them stored.
            ' ClearChanges discards what has not yet been saved.
            Context.SaveChanges()
        Catch ex As Exception
            Context.ClearChanges()
            Throw ex
        End Try

        ' The DTOs are built from the in-memory entities after the save, not by querying the store
        ' again.
        Return GetDtos(oaObjects.AsQueryable)
    End Function

    Friend Shared Function UpdateInternal(ByVal dtObj As CompanyPIIDatumDto, ByVal context As ContextManagerModel) As CompanyPIIDatum

        If dtObj Is Nothing Then Return Nothing

        ' Looks the row up by primary key; when no row matches, the method returns Nothing and
        ' changes nothing.
        Dim oaObj = context.GetAll(Of CompanyPIIDatum)().FirstOrDefault(Function(t) t.PK_CompanyPIIData = dtObj.PK_CompanyPIIData)

        If oaObj Is Nothing Then Return Nothing

        oaObj.FK_Company = dtObj.FK_Company
        oaObj.PIITable = dtObj.PIITable
        oaObj.PIIColumn = dtObj.PIIColumn


        Return oaObj
    End Function

    Friend Shared Function UpdateInternalDiff(ByVal dtObj As CompanyPIIDatumDto, ByVal context As ContextManagerModel) As CompanyPIIDatum

        If dtObj Is Nothing Then Return Nothing

        Dim oaObj = context.GetAll(Of CompanyPIIDatum)().FirstOrDefault(Function(t) t.PK_CompanyPIIData = dtObj.PK_CompanyPIIData)

        If oaObj Is Nothing Then Return Nothing

        ' Each property is assigned only when its value differs, so unchanged properties are never
        ' written.
        If Not oaObj.FK_Company = dtObj.FK_Company Then oaObj.FK_Company = dtObj.FK_Company
        If Not oaObj.PIITable = dtObj.PIITable Then oaObj.PIITable = dtObj.PIITable
        If Not oaObj.PIIColumn = dtObj.PIIColumn Then oaObj.PIIColumn = dtObj.PIIColumn

        Return oaObj
    End Function

    Public Function Update(ByVal dtObj As CompanyPIIDatumDto) As CompanyPIIDatum Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).Update
        ' Update overwrites every field, while UpdateDiff takes the diff path and leaves
        ' unchanged fields alone.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(ByVal dtObj As CompanyPIIDatumDto) As CompanyPIIDatum Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    Public Sub Delete(ByVal dtObj As CompanyPIIDatumDto) Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).Delete
        If dtObj Is Nothing Then Return

        ' A key with no matching row is ignored silently, and the removal is only staged until
        ' SaveChanges.
        Dim oaObj = (From t In Context.GetAll(Of CompanyPIIDatum)() Where t.PK_CompanyPIIData = dtObj.PK_CompanyPIIData).FirstOrDefault

        ' delete
        If Not oaObj Is Nothing Then
            Context.Delete(oaObj)
        End If

    End Sub

    ''' <summary>
    ''' Commits everything staged through Create, Update, UpdateDiff and Delete on the shared
    ''' context.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies the same four fields that CreateInternal copies the other way, so a round trip keeps
    ''' the key.
    ''' </summary>
    Public Shared Function GetDto(ByVal oaObj As CompanyPIIDatum) As CompanyPIIDatumDto
        If oaObj Is Nothing Then Return Nothing

        Dim dtObj As New CompanyPIIDatumDto

        dtObj.PK_CompanyPIIData = oaObj.PK_CompanyPIIData
        dtObj.FK_Company = oaObj.FK_Company
        dtObj.PIITable = oaObj.PIITable
        dtObj.PIIColumn = oaObj.PIIColumn

        Return dtObj
    End Function

    Public Shared Function GetDtos(ByVal oaObjects As IQueryable(Of CompanyPIIDatum)) As IList(Of CompanyPIIDatumDto)
        Dim CompanyPIIDatumDtos As IList(Of CompanyPIIDatumDto) = New List(Of CompanyPIIDatumDto)

        ' Enumerating the queryable is what runs the underlying query, once per call.
        For Each oaObj As CompanyPIIDatum In oaObjects
            CompanyPIIDatumDtos.Add(GetDto(oaObj))
        Next

        Return CompanyPIIDatumDtos
    End Function

    Public Sub Dispose() Implements IRepository(Of CompanyPIIDatum, CompanyPIIDatumDto).Dispose
        Try
            ' dispose objects
            If Not context_ Is Nothing Then
                context_.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
