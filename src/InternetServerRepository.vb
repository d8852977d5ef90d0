' Maps stored records of server connection settings and pool limits between InternetServer
' entities and InternetServerDto objects, and runs reads and changes on them through one lazily
' built ContextManagerModel. Reads take an expression filter, query the context and copy each
' entity into a DTO with GetDto. Create, Update, UpdateDiff and Delete only stage changes on that
' shared context, and nothing is written until SaveChanges runs. CreateMany is the exception,
' because it saves its own batch. The Friend Shared Internal methods take the context as a
' parameter, so the same mapping can be applied to a context the caller supplies.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess

Public Class InternetServerRepository : Implements IRepository(Of InternetServer, InternetServerDto)
    ''' <summary>
    ''' Holds the context built on the first read of the Context property. It stays Nothing until
    ''' then, and Dispose checks for that.
    ''' </summary>
    Private context_ As ContextManagerModel
    Private _ConnectionString As String

    ''' <summary>
    ''' Only stores the string; no context is built until Context is first read.
    ''' </summary>
    Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Every public member goes through this property, so all queries and staged changes share one
    ''' context instance for the repository's lifetime.
    ''' </summary>
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            If Me.context_ Is Nothing Then
                Me.context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return Me.context_
        End Get
    End Property

    Public Function FindSingle(
        ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of InternetServer, Boolean))
    ) As InternetServerDto Implements IRepository(Of InternetServer, InternetServerDto).FindSingle

        ' A missing filter becomes an always-true lambda, so FindSingle(Nothing) returns the first
        ' row the query yields, or Nothing when there are no rows.
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' FirstOrDefault yields Nothing when no row matches, and GetDto passes that Nothing
        ' straight back to the caller.
        Dim oaObj As InternetServer = Context.GetAll(Of InternetServer)().Where(expression).FirstOrDefault()

        Return GetDto(oaObj)

    End Function

    Public Function Find(
        ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of InternetServer, Boolean))
    ) As System.Collections.Generic.IList(Of InternetServerDto) Implements IRepository(Of InternetServer, InternetServerDto).Find

        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' The query is only composed here; it runs when GetDtos enumerates it.
        Dim q As IQueryable(Of InternetServer) = Context.GetAll(Of InternetServer)().Where(expression)

        Return GetDtos(q)

    End Function

    Public Sub SetReadOnly()

        Try
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other reads, this returns the context's own entity objects rather than DTO
    ''' copies, capped at the given count.
    ''' </summary>
    Public Function FindCustom(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of InternetServer, Boolean)), ByVal records As Long) As System.Collections.Generic.IList(Of InternetServer) Implements IRepository(Of InternetServer, InternetServerDto).FindCustom

        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' CInt throws an OverflowException for a records value above Int32.MaxValue, such as
        ' 3000000000, and a value of 0 yields an empty list.
        Dim q As IQueryable(Of InternetServer) = Context.GetAll(Of InternetServer)().Where(expression).Take(CInt(records))

        Return q.ToList()

    End Function

    ''' <summary>
    ''' Builds a new entity by copying every DTO field, including the primary key, and adds it to
    ''' the given context. A Nothing DTO adds nothing and returns Nothing.
    ''' </summary>
    Friend Shared Function CreateInternal(ByVal dtObj As InternetServerDto, ByVal context As ContextManagerModel) As InternetServer

        If dtObj Is Nothing Then Return Nothing

        Dim oaObj As New InternetServer()
        oaObj.PK_InternetServer = dtObj.PK_InternetServer
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.ConnectionInfo = dtObj.ConnectionInfo
        oaObj.Active = dtObj.Active
        oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout

        ' Add only stages the entity; it is written when that context saves.
        context.Add(oaObj)

        Return oaObj

    End Function

    Public Function Create(ByVal dtObj As InternetServerDto) As InternetServer Implements IRepository(Of InternetServer, InternetServerDto).Create

        Return CreateInternal(dtObj, Context)

    End Function

    Public Function CreateMany(ByVal entities As IList(Of InternetServerDto)) As IList(Of InternetServerDto) Implements IRepository(Of InternetServer, InternetServerDto).CreateMany

        Dim oaObjs As IList(Of InternetServer) = New List(Of InternetServer)()

        Try
            ' A Nothing list makes this loop throw, and the Catch handles that like any other
            ' failure. A Nothing item makes Create return Nothing, so a Nothing entry is kept at
            ' that position and comes back as Nothing in the result.
            For Each dto In entities
                Dim oaObj = Create(dto)
                oaObjs.Add(oaObj)
            Next
            ' The items are saved together, so a failure leaves no row stored.
            Context.SaveChanges()
        Catch ex As System.Exception
            ' ClearChanges runs before the rethrow so the shared context does not keep the failed
            ' batch for later calls on this repository.
            Context.ClearChanges()
            Throw ex
        End Try

        ' The DTOs are copied from the entity objects after the save, in input order. An empty
        ' input list still calls SaveChanges and returns an empty list.
        Return GetDtos(oaObjs.AsQueryable())

    End Function

    ''' <summary>
    ''' Loads the row whose key matches the DTO and overwrites every other field with the DTO's
    ''' values; the key itself is never changed. Returns Nothing when the DTO is Nothing or no row
    ''' has that key, so callers must check the result to know whether anything was staged.
    ''' </summary>
    Friend Shared Function UpdateInternal(ByVal dtObj As InternetServerDto, ByVal context As ContextManagerModel) As InternetServer

        If dtObj Is Nothing Then Return Nothing

        Dim oaObj As InternetServer = (From t In context.GetAll(Of InternetServer)() Where t.PK_InternetServer = dtObj.PK_InternetServer Select t).FirstOrDefault()

        If oaObj Is Nothing Then Return Nothing

        oaObj.FK_Company = dtObj.FK_Company
        oaObj.ConnectionInfo = dtObj.ConnectionInfo
        oaObj.Active = dtObj.Active
        oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout

        Return oaObj

    End Function

    ''' <summary>
    ''' Uses the same lookup as UpdateInternal, but assigns each field only when its value differs,
    ''' so properties whose stored value already equals the DTO's are left untouched.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(ByVal dtObj As InternetServerDto, ByVal context As ContextManagerModel) As InternetServer

        If dtObj Is Nothing Then Return Nothing

        Dim oaObj As InternetServer = (From t In context.GetAll(Of InternetServer)() Where t.PK_InternetServer = dtObj.PK_InternetServer Select t).FirstOrDefault()

        If oaObj Is Nothing Then Return Nothing

        If oaObj.FK_Company <> dtObj.FK_Company Then oaObj.FK_Company = dtObj.FK_Company
        ' VB string <> treats Nothing and an empty string as equal, so changing ConnectionInfo
        ' between those two values is not applied.
        If oaObj.ConnectionInfo <> dtObj.ConnectionInfo Then oaObj.ConnectionInfo = dtObj.ConnectionInfo
        ' Nullable.Equals counts two empty values as equal and an empty value against a set one as
        ' different, so clearing a field is still applied.
        If Not Nullable.Equals(oaObj.Active, dtObj.Active) Then oaObj.Active = dtObj.Active
        If Not Nullable.Equals(oaObj.FK_DataBaseProvider, dtObj.FK_DataBaseProvider) Then oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        If Not Nullable.Equals(oaObj.ConnectionPoolReserved, dtObj.ConnectionPoolReserved) Then oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        If Not Nullable.Equals(oaObj.ConnectionPoolMinIdle, dtObj.ConnectionPoolMinIdle) Then oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        If Not Nullable.Equals(oaObj.ConnectionPoolMaxIdle, dtObj.ConnectionPoolMaxIdle) Then oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        If Not Nullable.Equals(oaObj.ConnectionPoolMaxConnectionAge, dtObj.ConnectionPoolMaxConnectionAge) Then oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        If Not Nullable.Equals(oaObj.ConnectionPoolActiveConnectionTimeout, dtObj.ConnectionPoolActiveConnectionTimeout) Then oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout

        Return oaObj

    End Function

    ''' <summary>
    ''' Update applies every field, and UpdateDiff only the changed ones. Neither saves;
    ''' SaveChanges must follow.
    ''' </summary>
    Public Function Update(ByVal dtObj As InternetServerDto) As InternetServer Implements IRepository(Of InternetServer, InternetServerDto).Update
        'DEBUG: toma como base el objeto obtenido
        Return UpdateInternal(dtObj, Context)

    End Function

    Public Function UpdateDiff(ByVal dtObj As InternetServerDto) As InternetServer Implements IRepository(Of InternetServer, InternetServerDto).UpdateDiff
        'DEBUG: toma como base el objeto obtenido
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    Public Sub Delete(ByVal dtObj As InternetServerDto) Implements IRepository(Of InternetServer, InternetServerDto).Delete

        ' A Nothing DTO, or a key with no stored row, is ignored without any error, so the caller
        ' is not told that nothing was removed.
        If dtObj Is Nothing Then Return

        Dim oaObj As InternetServer = (From t In Context.GetAll(Of InternetServer)() Where t.PK_InternetServer = dtObj.PK_InternetServer Select t).FirstOrDefault()

        If oaObj IsNot Nothing Then
            ' The removal is only staged and needs SaveChanges before it reaches the store.
            Context.Delete(oaObj)
        End If


    End Sub

    ''' <summary>
    ''' Commits in one call every change that Create, Update, UpdateDiff and Delete staged on the
    ''' shared context.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of InternetServer, InternetServerDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies every field, including the key, into a new DTO and mirrors CreateInternal field for
    ''' field. A Nothing entity gives Nothing.
    ''' </summary>
    Public Shared Function GetDto(ByVal oaObj As InternetServer) As InternetServerDto

        If oaObj Is Nothing Then Return Nothing

        Dim dtObj As New InternetServerDto
        dtObj.PK_InternetServer = oaObj.PK_InternetServer
        dtObj.FK_Company = oaObj.FK_Company
        dtObj.ConnectionInfo = oaObj.ConnectionInfo
        dtObj.Active = oaObj.Active
        dtObj.FK_DataBaseProvider = oaObj.FK_DataBaseProvider
        dtObj.ConnectionPoolReserved = oaObj.ConnectionPoolReserved
        dtObj.ConnectionPoolMinIdle = oaObj.ConnectionPoolMinIdle
        dtObj.ConnectionPoolMaxIdle = oaObj.ConnectionPoolMaxIdle
        dtObj.ConnectionPoolMaxConnectionAge = oaObj.ConnectionPoolMaxConnectionAge
        dtObj.ConnectionPoolActiveConnectionTimeout = oaObj.ConnectionPoolActiveConnectionTimeout

        Return dtObj

    End Function

    Public Shared Function GetDtos(ByVal oaObjects As IQueryable(Of InternetServer)) As IList(Of InternetServerDto)

        Dim dtObjs As New List(Of InternetServerDto)

        ' Enumerating here is what runs a query passed in from Find, and a Nothing element yields
        ' a Nothing entry.
        For Each t In oaObjects
            dtObjs.Add(GetDto(t))
        Next

        Return dtObjs

    End Function

    Public Sub Dispose() Implements IRepository(Of InternetServer, InternetServerDto).Dispose
        Try
            ' Only a context that the Context property actually built is disposed; a repository
            ' that was never used has nothing to release.
            If Me.context_ IsNot Nothing Then Me.context_.Dispose()
        Catch ex As Exception

        End Try
    End Sub

End Class
