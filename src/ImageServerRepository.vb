' Maps ImageServer rows between the persistence model and ImageServerDto objects, and offers
' lookup, insert, update and delete over them. All instance methods share one ContextManagerModel,
' created lazily from the connection string given to the constructor. Inserts, updates and deletes
' therefore only pile up in that context until SaveChanges commits them, or until CreateMany saves
' them itself. Queries take a LINQ predicate, treat Nothing as match-all, and return either DTOs
' from GetDto and GetDtos or tracked entities. The shared Internal helpers receive the context as
' a parameter instead of reading the instance one.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports Telerik.OpenAccess
Imports Telerik.OpenAccess.FetchOptimization

Public Class ImageServerRepository
    Implements IRepository(Of ImageServer, ImageServerDto)

    Private context_ As ContextManagerModel
    Private _ConnectionString As String

    Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            ' The context is created on first access and then reused, so every operation of one
            ' repository instance works in the same change-tracking scope.
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property
    Public Function FindSingle(expression As System.Linq.Expressions.Expression(Of System.Func(Of ImageServer, Boolean))) As ImageServerDto Implements IRepository(Of ImageServer, ImageServerDto).FindSingle
        ' A missing predicate becomes one that accepts every row. FindSingle(Nothing) then returns
        ' whichever row the query yields first, or Nothing on an empty table, because GetDto maps
        ' Nothing to Nothing.
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' The predicate is an expression tree, so Where hands it to the query provider instead of
        ' running it row by row in memory. FirstOrDefault applies no ordering, so when several
        ' rows match, the database decides which one comes back.
        Dim result = (From p In Context.GetAll(Of ImageServer)()).Where(expression).FirstOrDefault()

        Return GetDto(result)
    End Function

    Public Function Find(expression As System.Linq.Expressions.Expression(Of System.Func(Of ImageServer, Boolean))) As IList(Of ImageServerDto) Implements IRepository(Of ImageServer, ImageServerDto).Find
        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' The query is not run here; GetDtos enumerates it, which executes it and copies each row
        ' into a new DTO.
        Dim result = (From p In Context.GetAll(Of ImageServer)()).Where(expression)

        Return GetDtos(result)

    End Function
    Public Sub SetReadOnly()
        Try
        Catch ex As Exception

        End Try
    End Sub
    Public Function FindCustom(expression As System.Linq.Expressions.Expression(Of System.Func(Of ImageServer, Boolean)), records As Long) As IList(Of ImageServer) Implements IRepository(Of ImageServer, ImageServerDto).FindCustom

        If expression Is Nothing Then
            expression = Function(x) True
        End If

        ' CInt throws OverflowException when records exceeds Integer.MaxValue, and a records value
        ' of 0 gives an empty list. The results are tracked entities, not DTOs, so edits to them
        ' are written by a later SaveChanges on this context.
        Dim result = (From p In Context.GetAll(Of ImageServer)()).Where(expression).Take(CInt(records))

        Return result.ToList()

    End Function
    ''' <summary>
    ''' Copies every field, including the primary key, into a new entity and registers it with the
    ''' given context for insertion; nothing is written until that context saves. A Nothing DTO
    ''' returns Nothing and leaves the context untouched.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As ImageServerDto, context As ContextManagerModel) As ImageServer
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj = New ImageServer()
        oaObj.PK_ImageServer = dtObj.PK_ImageServer
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.ConnectionInfo = dtObj.ConnectionInfo
        oaObj.Active = dtObj.Active
        oaObj._Default = dtObj._Default
        oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        oaObj.ReportingConnectionInfo = dtObj.ReportingConnectionInfo
        oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout

        context.Add(oaObj)
        Return oaObj
    End Function
    Public Function Create(dtObj As ImageServerDto) As ImageServer Implements IRepository(Of ImageServer, ImageServerDto).Create
        Return CreateInternal(dtObj, Context)
    End Function

    Public Function CreateMany(entities As IList(Of ImageServerDto)) As IList(Of ImageServerDto) Implements IRepository(Of ImageServer, ImageServerDto).CreateMany

        Dim list As IList(Of ImageServer) = New List(Of ImageServer)()

        Try
            ' The records are saved together once all are created. If one fails, ClearChanges
            ' discards the unsaved work, and none of them reaches the database.
            For Each entity As ImageServerDto In entities
                Dim newImageServer = Create(entity)
                list.Add(newImageServer)
            Next
            Context.SaveChanges()
        Catch ex As Exception
            Context.ClearChanges()
            Throw ex
        End Try

        ' A Nothing entry in entities puts Nothing into list and comes back as a Nothing DTO. The
        ' in-memory AsQueryable lets GetDtos reuse its mapping without sending another query to
        ' the database.
        Return GetDtos(list.AsQueryable())
    End Function

    Friend Shared Function UpdateInternal(dtObj As ImageServerDto, context As ContextManagerModel) As ImageServer
        If dtObj Is Nothing Then
            Return Nothing
        End If

        ' Looks the row up by primary key in the given context. An unknown key returns Nothing and
        ' changes nothing, so callers must check the result to know whether an update happened.
        Dim oaObj = (From t In context.GetAll(Of ImageServer)() _
                     Where t.PK_ImageServer = dtObj.PK_ImageServer _
                     Select t).FirstOrDefault()

        If oaObj Is Nothing Then
            Return Nothing
        End If

        ' Every field except the key is overwritten, even with Nothing values from the DTO. The
        ' tracked entity records the change, which is written only when the context saves.
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.ConnectionInfo = dtObj.ConnectionInfo
        oaObj.Active = dtObj.Active
        oaObj._Default = dtObj._Default
        oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        oaObj.ReportingConnectionInfo = dtObj.ReportingConnectionInfo
        oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout

        Return oaObj
    End Function

    Friend Shared Function UpdateInternalDiff(dtObj As ImageServerDto, context As ContextManagerModel) As ImageServer
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj = (From t In context.GetAll(Of ImageServer)() _
                     Where t.PK_ImageServer = dtObj.PK_ImageServer _
                     Select t).FirstOrDefault()

        If oaObj Is Nothing Then
            Return Nothing
        End If

        ' Each field is assigned only when its value differs, so properties that already match are
        ' never written to the tracked entity.
        If Not oaObj.FK_Company = dtObj.FK_Company Then
            oaObj.FK_Company = dtObj.FK_Company
        End If
        ' The VB string = operator treats Nothing and an empty string as equal. A stored Nothing
        ' is therefore left as it is when the DTO carries an empty string, and the reverse holds
        ' too.
        If Not oaObj.ConnectionInfo = dtObj.ConnectionInfo Then
            oaObj.ConnectionInfo = dtObj.ConnectionInfo
        End If
        ' Nullable.Equals counts two missing values as equal and a missing value against a present
        ' one as different. For example, a stored Nothing against a DTO value of 5 leads to an
        ' assignment, while Nothing against Nothing does not.
        If Not Nullable.Equals(oaObj.Active, dtObj.Active) Then
            oaObj.Active = dtObj.Active
        End If
        If Not Nullable.Equals(oaObj._Default, dtObj._Default) Then
            oaObj._Default = dtObj._Default
        End If
        If Not Nullable.Equals(oaObj.FK_DataBaseProvider, dtObj.FK_DataBaseProvider) Then
            oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        End If
        If Not oaObj.ReportingConnectionInfo = dtObj.ReportingConnectionInfo Then
            oaObj.ReportingConnectionInfo = dtObj.ReportingConnectionInfo
        End If
        If Not Nullable.Equals(oaObj.ConnectionPoolReserved, dtObj.ConnectionPoolReserved) Then
            oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        End If
        If Not Nullable.Equals(oaObj.ConnectionPoolMinIdle, dtObj.ConnectionPoolMinIdle) Then
            oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        End If
        If Not Nullable.Equals(oaObj.ConnectionPoolMaxIdle, dtObj.ConnectionPoolMaxIdle) Then
            oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        End If
        If Not Nullable.Equals(oaObj.ConnectionPoolMaxConnectionAge, dtObj.ConnectionPoolMaxConnectionAge) Then
            oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        End If
        If Not Nullable.Equals(oaObj.ConnectionPoolActiveConnectionTimeout, dtObj.ConnectionPoolActiveConnectionTimeout) Then
            oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout
        End If

        Return oaObj
    End Function

    Public Function Update(dtObj As ImageServerDto) As ImageServer Implements IRepository(Of ImageServer, ImageServerDto).Update
        ' Update copies every field; UpdateDiff runs the field-by-field comparison.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(dtObj As ImageServerDto) As ImageServer Implements IRepository(Of ImageServer, ImageServerDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    Public Sub Delete(dtObj As ImageServerDto) Implements IRepository(Of ImageServer, ImageServerDto).Delete
        ' A Nothing DTO, or a key with no matching row, is ignored silently instead of raising an
        ' error.
        If dtObj Is Nothing Then
            Return
        End If

        Dim oaObj = (From t In Context.GetAll(Of ImageServer)() _
                     Where t.PK_ImageServer = dtObj.PK_ImageServer _
                     Select t).FirstOrDefault()

        If (oaObj Is Nothing) Then
            Return
        End If

        ' This only marks the entity for removal in the shared context; the row is deleted at the
        ' next SaveChanges.
        Context.Delete(oaObj)
    End Sub

    ''' <summary>
    ''' Commits in one call every pending insert, update and delete made through this instance,
    ''' including edits to entities returned by FindCustom.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of ImageServer, ImageServerDto).SaveChanges
        Context.SaveChanges()
    End Sub

    Public Shared Function GetDto(oaObj As ImageServer) As ImageServerDto
        If oaObj Is Nothing Then
            Return Nothing
        End If

        ' The DTO is a separate object, so edits to it reach the tracked entity only when it is
        ' passed back through Update or UpdateDiff.
        Dim dtObj = New ImageServerDto()

        dtObj.PK_ImageServer = oaObj.PK_ImageServer
        dtObj.FK_Company = oaObj.FK_Company
        dtObj.ConnectionInfo = oaObj.ConnectionInfo
        dtObj.Active = oaObj.Active
        dtObj._Default = oaObj._Default
        dtObj.FK_DataBaseProvider = oaObj.FK_DataBaseProvider
        dtObj.ReportingConnectionInfo = oaObj.ReportingConnectionInfo
        dtObj.ConnectionPoolReserved = oaObj.ConnectionPoolReserved
        dtObj.ConnectionPoolMinIdle = oaObj.ConnectionPoolMinIdle
        dtObj.ConnectionPoolMaxIdle = oaObj.ConnectionPoolMaxIdle
        dtObj.ConnectionPoolMaxConnectionAge = oaObj.ConnectionPoolMaxConnectionAge
        dtObj.ConnectionPoolActiveConnectionTimeout = oaObj.ConnectionPoolActiveConnectionTimeout

        Return dtObj
    End Function

    Public Shared Function GetDtos(oaObjects As IQueryable(Of ImageServer)) As IList(Of ImageServerDto)

        Dim dtObjects As IList(Of ImageServerDto) = New List(Of ImageServerDto)()
        ' Enumerating here executes the query once. An empty source yields an empty list, never
        ' Nothing.
        For Each oaObject As ImageServer In oaObjects
            dtObjects.Add(GetDto(oaObject))
        Next
        Return dtObjects
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The field is read instead of the Context property, so disposing a repository that
            ' was never used does not first create a context.
            If Not context_ Is Nothing Then
                context_.Dispose()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Function GetAllImageServerEntity() As List(Of ImageServerEntity)
        Dim list As List(Of ImageServerEntity) = Nothing

        Try

            ' Tells the context to load each ImageServer's Company along with it, so reading
            ' p.Company in the projection below needs no separate query per row. MaxResultsLimit
            ' at Integer.MaxValue leaves the row count effectively uncapped.
            Dim FetchStr As New FetchStrategy()
            FetchStr.LoadWith(Of ImageServer)(Function(x) x.Company)
            FetchStr.MaxFetchDepth = 2
            FetchStr.MaxResultsLimit = Integer.MaxValue

            ' The strategy is assigned to the shared context itself, so it stays in effect for
            ' later queries made through this repository instance.
            Context.FetchStrategy = FetchStr

            ' Each result pairs the server's DTO with the DTO of its company, both built by the
            ' repositories' shared GetDto mappers.
            list = (From p In Context.ImageServers _
                   Select New ImageServerEntity() With {
                        .Company = CompanyRepository.GetDto(p.Company),
                        .ImageServer = ImageServerRepository.GetDto(p)
                    }).ToList
        Catch ex As System.Exception
            Throw ex
        End Try

        Return list
    End Function

End Class
