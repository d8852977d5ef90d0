' Maps application version records between the data model's ApplicationVersion entities and
' ApplicationVersionDto objects, and runs query, create, update and delete operations on them.
' Most operations use one ContextManagerModel, created on first use from the connection string
' given at construction. Changes staged by Create, Update, UpdateDiff and Delete therefore stay
' pending until SaveChanges or CreateMany saves that shared context. Results reach callers through
' GetDto or GetDtos, which copy the six fields one by one. Dispose releases the shared context if
' it was ever created, while GetApplicationVersions opens and disposes a separate context of its
' own.
Imports System
Imports System.Collections.Generic
Imports System.Linq.Expressions
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities

Public Class ApplicationVersionRepository
    Implements IRepository(Of ApplicationVersion, ApplicationVersionDto)

#Region "Constructors"
    ''' <summary>
    ''' Only stores the connection string; no context exists until Context is first read.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub
#End Region

#Region "Context Connection"

    ''' <summary>
    ''' Backing field for Context; it stays Nothing until first use, which lets Dispose skip
    ''' releasing a context that was never made.
    ''' </summary>
    Private context_ As ContextManagerModel
    Protected ReadOnly Property Context As ContextManagerModel
        Get
            ' The context is created once and reused for the repository's lifetime, so every
            ' staged change and query shares one unit of work.
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    Private _ConnectionString As String

#End Region

#Region "Queries"

    Public Function FindSingle(expression As Expression(Of Func(Of ApplicationVersion, Boolean))) As ApplicationVersionDto Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).FindSingle
        ' A Nothing filter becomes one that matches every row, so FindSingle(Nothing) returns the
        ' first version the context yields, or Nothing when there are none.
        If expression Is Nothing Then expression = Function(x) True
        Dim oaObj = Context.GetAll(Of ApplicationVersion)().Where(expression).FirstOrDefault()

        Return GetDto(oaObj)
    End Function

    Public Function Find(expression As Expression(Of Func(Of ApplicationVersion, Boolean))) As IList(Of ApplicationVersionDto) Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).Find
        If expression Is Nothing Then expression = Function(x) True
        ' The query is still deferred here; it runs when GetDtos enumerates it.
        Dim linqQuery = Context.GetAll(Of ApplicationVersion)().Where(expression)

        Return GetDtos(linqQuery)
    End Function

    Public Sub SetReadOnly()
        Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Custom query with a set size.
    ''' </summary>
    Public Function FindCustom(expression As Expression(Of Func(Of ApplicationVersion, Boolean)), records As Long) As IList(Of ApplicationVersion) Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).FindCustom
        If expression Is Nothing Then expression = Function(x) True
        ' Take limits the result size; records is narrowed with CInt, so a value outside Integer
        ' range raises an OverflowException. Unlike Find, entities are returned rather than DTOs.
        Dim linqQuery = Context.GetAll(Of ApplicationVersion)().Where(expression).Take(CInt(records))

        Return linqQuery.ToList()
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' Copies all six fields, including the primary key taken from the DTO, into a new entity and
    ''' adds it to the given context; nothing is written until that context saves. Being Shared, it
    ''' works on whichever context is passed in.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As ApplicationVersionDto, context As ContextManagerModel) As ApplicationVersion
        If dtObj Is Nothing Then Return Nothing

        Dim oaObj = New ApplicationVersion With
        {
            .PK_ApplicationVersion = dtObj.PK_ApplicationVersion,
            .FK_Application = dtObj.FK_Application,
            .Version = dtObj.Version,
            .IsCurrent = dtObj.IsCurrent,
            .PublishDate = dtObj.PublishDate,
            .Active = dtObj.Active
        }

        context.Add(oaObj)

        Return oaObj
    End Function

    Public Function Create(dtObj As ApplicationVersionDto) As ApplicationVersion Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).Create
        Return ApplicationVersionRepository.CreateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' Create many.
    ''' </summary>
    Public Function CreateMany(entities As IList(Of ApplicationVersionDto)) As IList(Of ApplicationVersionDto) Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).CreateMany
        ' Use temporary list for insertion.
        Dim insertedEntities As IList(Of ApplicationVersion) = New List(Of ApplicationVersion)()

        ' The entities are saved together once all are added, so a failure partway through
        ' stores none of them. ClearChanges drops them all.
        Try
            ' Insert the entities.
            For Each entity In entities
                ' Each Create only adds to the shared context; a Nothing DTO yields Nothing, which
                ' is still added to the list and comes back as a Nothing entry.
                Dim insertedEntity As ApplicationVersion = Create(entity)
                insertedEntities.Add(insertedEntity)
            Next

            ' Save changes.
            Context.SaveChanges()
        Catch ex As Exception
            ' After the pending additions are dropped, the exception goes back to the caller, so
            ' CreateMany never returns a partial list.
            Context.ClearChanges()
            Throw ex
        End Try

        ' Return inserted entities.
        Return GetDtos(insertedEntities.AsQueryable())
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Finds the stored entity by primary key and overwrites the five non-key fields. It returns
    ''' Nothing when the DTO is Nothing or no row has that key. The change is only staged in the
    ''' given context.
    ''' </summary>
    Friend Shared Function UpdateInternal(dtObj As ApplicationVersionDto, context As ContextManagerModel) As ApplicationVersion
        If dtObj Is Nothing Then Return Nothing

        Dim oaObj = (From t In context.GetAll(Of ApplicationVersion)() Where t.PK_ApplicationVersion = dtObj.PK_ApplicationVersion Select t).FirstOrDefault()
        If (oaObj Is Nothing) Then Return Nothing

        oaObj.FK_Application = dtObj.FK_Application
        oaObj.Version = dtObj.Version
        oaObj.IsCurrent = dtObj.IsCurrent
        oaObj.PublishDate = dtObj.PublishDate
        oaObj.Active = dtObj.Active
        Return oaObj
    End Function

    ''' <summary>
    ''' Uses the same lookup as UpdateInternal, but assigns a field only when its value differs, so
    ''' a DTO equal to the stored row leaves the entity untouched. Under VB string comparison, a
    ''' Version of Nothing and an empty string count as equal, so that change is not written.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(dtObj As ApplicationVersionDto, context As ContextManagerModel) As ApplicationVersion
        If dtObj Is Nothing Then Return Nothing

        Dim oaObj = (From t In context.GetAll(Of ApplicationVersion)() Where t.PK_ApplicationVersion = dtObj.PK_ApplicationVersion Select t).FirstOrDefault()
        If (oaObj Is Nothing) Then Return Nothing

        If (oaObj.FK_Application <> dtObj.FK_Application) Then
            oaObj.FK_Application = dtObj.FK_Application
        End If
        If (oaObj.Version <> dtObj.Version) Then
            oaObj.Version = dtObj.Version
        End If
        If (oaObj.IsCurrent <> dtObj.IsCurrent) Then
            oaObj.IsCurrent = dtObj.IsCurrent
        End If
        If (oaObj.PublishDate <> dtObj.PublishDate) Then
            oaObj.PublishDate = dtObj.PublishDate
        End If
        If (oaObj.Active <> dtObj.Active) Then
            oaObj.Active = dtObj.Active
        End If

        Return oaObj
    End Function

    Public Function Update(dtObj As ApplicationVersionDto) As ApplicationVersion Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).Update
        ' Update writes every field, while UpdateDiff writes only the fields that differ.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(dtObj As ApplicationVersionDto) As ApplicationVersion Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).UpdateDiff
        Return ApplicationVersionRepository.UpdateInternalDiff(dtObj, Context)
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Does nothing for a Nothing DTO or a key with no matching row. Otherwise it marks the entity
    ''' for deletion, which takes effect on the next SaveChanges.
    ''' </summary>
    Public Sub Delete(dtObj As ApplicationVersionDto) Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).Delete
        If dtObj Is Nothing Then Return

        Dim oaObj = (From t In Context.GetAll(Of ApplicationVersion)() Where t.PK_ApplicationVersion = dtObj.PK_ApplicationVersion Select t).FirstOrDefault()

        If oaObj Is Nothing Then Exit Sub
        Context.Delete(oaObj)

    End Sub

#End Region

#Region "Persist"

    ''' <summary>
    ''' Commits every pending change on the shared context, whether it came from Create, Update,
    ''' UpdateDiff or Delete.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of ApplicationVersion, ApplicationVersionDto).SaveChanges
        Context.SaveChanges()
    End Sub

#End Region

#Region "Transformations"

    ''' <summary>
    ''' Returns Nothing for Nothing input, so callers such as GetDtos pass such entries through
    ''' unchanged.
    ''' </summary>
    Shared Function GetDto(oaObj As ApplicationVersion) As ApplicationVersionDto
        If oaObj Is Nothing Then Return Nothing

        Dim dtObj = New ApplicationVersionDto()

        dtObj.PK_ApplicationVersion = oaObj.PK_ApplicationVersion
        dtObj.FK_Application = oaObj.FK_Application
        dtObj.Version = oaObj.Version
        dtObj.IsCurrent = oaObj.IsCurrent
        dtObj.PublishDate = oaObj.PublishDate
        dtObj.Active = oaObj.Active

        Return dtObj
    End Function

    ''' <summary>
    ''' Enumerating the source here is what executes a deferred query, such as the one built by
    ''' Find.
    ''' </summary>
    Shared Function GetDtos(oaObjects As IQueryable(Of ApplicationVersion)) As IList(Of ApplicationVersionDto)
        Dim dtObjects As IList(Of ApplicationVersionDto) = New List(Of ApplicationVersionDto)()

        For Each dt In oaObjects
            dtObjects.Add(GetDto(dt))
        Next

        Return dtObjects
    End Function

#End Region

#Region "IDisposable Members"

    ''' <summary>
    ''' Disposes only a context that Context actually created; exceptions from disposal do not reach
    ''' the caller.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If context_ Is Nothing Then Exit Sub
            context_.Dispose()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Custom"

    ''' <summary>
    ''' Returns versions published strictly after CurrentVersionDate whose primary key is at most
    ''' CompanyVersionID, oldest first. Example: with keys 3, 5 and 8 published after the date and
    ''' CompanyVersionID 5, versions 3 and 5 come back in PublishDate order.
    ''' </summary>
    Public Function GetNextVersionsByPublishDate(CurrentVersionDate As Date, CompanyVersionID As Long) As List(Of ApplicationVersionDto)
        Dim lstApplicationVersionsDto As List(Of ApplicationVersionDto) = Nothing
        Try
            Dim lstApplicationVersions As List(Of ApplicationVersion) = Nothing
            lstApplicationVersions = (From x In Context.ApplicationVersions Where x.PublishDate > CurrentVersionDate AndAlso x.PK_ApplicationVersion <= CompanyVersionID Order By x.PublishDate).ToList()
            If lstApplicationVersions IsNot Nothing Then
                ' The cast holds because GetDtos builds its result as a List.
                lstApplicationVersionsDto = DirectCast(GetDtos(lstApplicationVersions.AsQueryable), List(Of ApplicationVersionDto))
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return lstApplicationVersionsDto
    End Function

    Public Function GetApplicationVersionEntity(idApplication As Long) As List(Of ApplicationVersionEntity)
        Dim ApplicationVersionEntityResult As List(Of ApplicationVersionEntity) = Nothing
        Try
            ' Makes the shared context load each version's Application along with it, up to two
            ' levels deep and with no practical row limit. The strategy stays assigned to the
            ' context for later queries through this repository.
            Dim fetchStrategy As New Telerik.OpenAccess.FetchOptimization.FetchStrategy
            fetchStrategy.MaxFetchDepth = 2
            fetchStrategy.MaxResultsLimit = Integer.MaxValue
            fetchStrategy.LoadWith(Of ApplicationVersion)(Function(x) x.Application)
            Context.FetchStrategy = fetchStrategy

            Dim lstApplicationVersion = (From x In Context.ApplicationVersions Where x.FK_Application = idApplication)
            ' Pairs each version DTO with its application DTO from ApplicationRepository.GetDto;
            ' if anything fails, the method returns Nothing instead of a list.
            ApplicationVersionEntityResult = (From r In lstApplicationVersion Select New ApplicationVersionEntity With {.ApplicationVersion = GetDto(r), .Application = ApplicationRepository.GetDto(r.Application)}).ToList()
        Catch ex As Exception
        End Try
        Return ApplicationVersionEntityResult
    End Function

    Public Function GetApplicationVersions() As List(Of String)
        Dim ApplicationVersions As New List(Of String)()
        Try
            ' Uses its own short-lived context, disposed when the query finishes, independent of
            ' the shared one.
            Using contxt As New ContextManagerModel(_ConnectionString)

                ' Keeps only the Version text of active rows with non-empty values. Duplicates are
                ' kept, so two rows sharing a Version appear twice, and no ordering is applied.
                ApplicationVersions = (From p In contxt.ApplicationVersions Where p.Active = True AndAlso p.Version IsNot Nothing AndAlso p.Version <> "" AndAlso p.Version.Length > 0 Select p.Version).ToList()
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return ApplicationVersions
    End Function

#End Region
End Class
