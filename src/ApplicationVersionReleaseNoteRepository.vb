' Maps release-note rows between the OpenAccess model entity and its DTO, and runs queries,
' inserts, updates and deletes against them. The query and change methods all share one lazily
' built ContextManagerModel held in context_. Changes queued by Create, Update, UpdateDiff and
' Delete stay pending in that context until SaveChanges, or CreateMany's own save, commits them.
' Queries filter with a LINQ expression on the entity and turn the results into DTOs through
' GetDto and GetDtos. The shared CreateInternal and UpdateInternal helpers work on whichever
' context they are given, and Dispose releases the shared context once the caller is done.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports Telerik.OpenAccess
''' <summary>
''' Implements the generic repository contract for release notes, with the entity as the stored type
''' and the DTO as the type handed to and from callers.
''' </summary>
Public Class ApplicationVersionReleaseNoteRepository
    Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto)
    ''' <summary>
    ''' Stays Nothing until Context is first read; after that, every call on this instance shares
    ''' the same context and the same pending changes.
    ''' </summary>
    Private context_ As DataAccess.ContextManagerModel
    ''' <summary>
    ''' Used to build both the lazy shared context in Context and the short-lived one in
    ''' GetApplicationVersions.
    ''' </summary>
    Dim _ConnectionString As String
    ''' <summary>
    ''' Only stores the string; no context is built until Context or GetApplicationVersions needs
    ''' one.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString

    End Sub
    Protected ReadOnly Property Context() As DataAccess.ContextManagerModel
        Get
            ' Builds the model on first use and returns that same instance on every later read, so
            ' changes queued by one method are saved by a later SaveChanges.
            If context_ Is Nothing Then
                context_ = New DataAccess.ContextManagerModel(_ConnectionString)

            End If
            Return context_
        End Get
    End Property

    ''' <summary>
    ''' A null filter becomes one that matches every row, so FindSingle(Nothing) returns the first
    ''' note the query yields, or Nothing when the table is empty, because GetDto passes Nothing
    ''' through.
    ''' </summary>
    Public Function FindSingle(expression As Linq.Expressions.Expression(Of Func(Of DataAccess.ApplicationVersionReleaseNote, Boolean))) As BusinessEntities.ApplicationVersionReleaseNoteDto Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).FindSingle
        If expression Is Nothing Then
            expression = Function(x) True
        End If
        Dim obj As DataAccess.ApplicationVersionReleaseNote = Context.GetAll(Of DataAccess.ApplicationVersionReleaseNote).Where(expression).FirstOrDefault()
        Return GetDto(obj)
    End Function

    ''' <summary>
    ''' Returns one DTO per matching row, and a null filter gives the whole table; the query itself
    ''' runs when GetDtos enumerates it.
    ''' </summary>
    Public Function Find(expression As Linq.Expressions.Expression(Of Func(Of DataAccess.ApplicationVersionReleaseNote, Boolean))) As IList(Of BusinessEntities.ApplicationVersionReleaseNoteDto) Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).Find
        If expression Is Nothing Then
            expression = Function(x) True
        End If
        Dim objects As IQueryable(Of DataAccess.ApplicationVersionReleaseNote) = Context.GetAll(Of DataAccess.ApplicationVersionReleaseNote).Where(expression)
        Return GetDtos(objects)
    End Function
    Public Sub SetReadOnly()
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike Find, this returns tracked entities rather than DTOs, capped at records rows by Take.
    ''' For example, records = 10 with 25 matches gives the first 10 the query yields, with no
    ''' ordering applied, and records = 0 gives an empty list.
    ''' </summary>
    Public Function FindCustom(expression As Linq.Expressions.Expression(Of Func(Of DataAccess.ApplicationVersionReleaseNote, Boolean)), records As Long) As IList(Of DataAccess.ApplicationVersionReleaseNote) Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).FindCustom
        If expression Is Nothing Then
            expression = Function(x) True
        End If
        Dim objects As IQueryable(Of DataAccess.ApplicationVersionReleaseNote) = Context.GetAll(Of DataAccess.ApplicationVersionReleaseNote).Where(expression).Take(records)
        Return objects.ToList()
    End Function


    ''' <summary>
    ''' Builds a new entity from the DTO, primary key included, and adds it to the given context for
    ''' insertion; nothing is written until that context saves. A null DTO adds nothing and returns
    ''' Nothing.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto, context As DataAccess.ContextManagerModel) As DataAccess.ApplicationVersionReleaseNote

        If dtObj Is Nothing Then
            Return Nothing
        End If



        Dim obj As New DataAccess.ApplicationVersionReleaseNote()
        obj.PK_ApplicationVersionReleaseNote = dtObj.PK_ApplicationVersionReleaseNote
        obj.WorkItemID = dtObj.WorkItemID
        obj.URL = dtObj.URL
        obj.Name = dtObj.Name
        obj.Description = dtObj.Description
        obj.Type = dtObj.Type
        obj.CreatedDate = dtObj.CreatedDate
        obj.LastModifiedDate = dtObj.LastModifiedDate
        obj.CompletedDate = dtObj.CompletedDate
        obj.ReleaseNote = dtObj.ReleaseNote
        obj.AssignedTo = dtObj.AssignedTo
        obj.Severity = dtObj.Severity
        obj.ReportedBy = dtObj.ReportedBy
        obj.QAAssigned = dtObj.QAAssigned
        obj.Version = dtObj.Version


        ' Registering the entity with the context is what makes the next SaveChanges insert it.
        context.Add(obj)

        Return obj
    End Function
    ''' <summary>
    ''' Queues the insert in this instance's context only, so the caller must still call
    ''' SaveChanges.
    ''' </summary>
    Public Function Create(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto) As DataAccess.ApplicationVersionReleaseNote Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).Create
        Return CreateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' The DTOs are made from the entities after the save. A null element makes Create return
    ''' Nothing, which is added to r and becomes a Nothing entry in the returned list.
    ''' </summary>
    Public Function CreateMany(entities As IList(Of BusinessEntities.ApplicationVersionReleaseNoteDto)) As IList(Of BusinessEntities.ApplicationVersionReleaseNoteDto) Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).CreateMany
        Dim r As IList(Of DataAccess.ApplicationVersionReleaseNote) = New List(Of DataAccess.ApplicationVersionReleaseNote)()

        Try
            ' The notes are saved together once all are added. If one fails, none is stored and
            ' ClearChanges drops them all.
            For Each dtObj In entities
                Dim obj = Create(dtObj)
                r.Add(obj)
            Next
            Context.SaveChanges()
        Catch ex As Exception
            ' Besides the batch's inserts, this also drops any other unsaved changes queued
            ' earlier on the shared context, such as those from Update or Delete, before the error
            ' is passed on.
            Context.ClearChanges()
            Throw ex
        End Try



        Return GetDtos(r.AsQueryable())

    End Function


    ''' <summary>
    ''' Finds the stored note by primary key and overwrites every other field from the DTO; the key
    ''' itself is never changed. Returns Nothing when the DTO is null or no row has that key. The
    ''' entity is tracked by the context, so the new values are written on the next SaveChanges.
    ''' </summary>
    Friend Shared Function UpdateInternal(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto, context As DataAccess.ContextManagerModel) As DataAccess.ApplicationVersionReleaseNote
        If dtObj Is Nothing Then
            Return Nothing
        End If




        ' Select(Function(t) t) returns the entity unchanged, and FirstOrDefault yields Nothing
        ' when no key matches.
        Dim obj As DataAccess.ApplicationVersionReleaseNote = context.GetAll(Of DataAccess.ApplicationVersionReleaseNote).Where(Function(t) t.PK_ApplicationVersionReleaseNote = dtObj.PK_ApplicationVersionReleaseNote).Select(Function(t) t).FirstOrDefault()
        If obj Is Nothing Then
            Return Nothing
        End If

        obj.WorkItemID = dtObj.WorkItemID
        obj.URL = dtObj.URL
        obj.Name = dtObj.Name
        obj.Description = dtObj.Description
        obj.Type = dtObj.Type
        obj.CreatedDate = dtObj.CreatedDate
        obj.LastModifiedDate = dtObj.LastModifiedDate
        obj.CompletedDate = dtObj.CompletedDate
        obj.ReleaseNote = dtObj.ReleaseNote
        obj.AssignedTo = dtObj.AssignedTo
        obj.Severity = dtObj.Severity
        obj.ReportedBy = dtObj.ReportedBy
        obj.QAAssigned = dtObj.QAAssigned
        obj.Version = dtObj.Version


        Return obj
    End Function
    ''' <summary>
    ''' Uses the same lookup and the same Nothing results as UpdateInternal, but assigns each field
    ''' only when its compare reports a difference, so fields found equal are left untouched.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto, context As DataAccess.ContextManagerModel) As DataAccess.ApplicationVersionReleaseNote
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim obj As DataAccess.ApplicationVersionReleaseNote = context.GetAll(Of DataAccess.ApplicationVersionReleaseNote).Where(Function(t) t.PK_ApplicationVersionReleaseNote = dtObj.PK_ApplicationVersionReleaseNote).Select(Function(t) t).FirstOrDefault()
        If obj Is Nothing Then
            Return Nothing
        End If
        If obj.WorkItemID <> dtObj.WorkItemID Then
            obj.WorkItemID = dtObj.WorkItemID
        End If
        If obj.URL <> dtObj.URL Then
            obj.URL = dtObj.URL
        End If
        If obj.Name <> dtObj.Name Then
            obj.Name = dtObj.Name
        End If
        If obj.Description <> dtObj.Description Then
            obj.Description = dtObj.Description
        End If
        If obj.Type <> dtObj.Type Then
            obj.Type = dtObj.Type
        End If
        If obj.CreatedDate <> dtObj.CreatedDate Then
            obj.CreatedDate = dtObj.CreatedDate
        End If
        If obj.LastModifiedDate <> dtObj.LastModifiedDate Then
            obj.LastModifiedDate = dtObj.LastModifiedDate
        End If
        If obj.CompletedDate <> dtObj.CompletedDate Then
            obj.CompletedDate = dtObj.CompletedDate
        End If
        If obj.ReleaseNote <> dtObj.ReleaseNote Then
            obj.ReleaseNote = dtObj.ReleaseNote
        End If
        If obj.AssignedTo <> dtObj.AssignedTo Then
            obj.AssignedTo = dtObj.AssignedTo
        End If
        If obj.Severity <> dtObj.Severity Then
            obj.Severity = dtObj.Severity
        End If
        If obj.ReportedBy <> dtObj.ReportedBy Then
            obj.ReportedBy = dtObj.ReportedBy
        End If
        If obj.QAAssigned <> dtObj.QAAssigned Then
            obj.QAAssigned = dtObj.QAAssigned
        End If
        If obj.Version <> dtObj.Version Then
            obj.Version = dtObj.Version
        End If
        Return obj
    End Function

    Public Function Update(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto) As DataAccess.ApplicationVersionReleaseNote Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).Update
        ' Update copies every field, and UpdateDiff only the changed ones. Neither of them saves,
        ' so the caller must call SaveChanges.
        Return UpdateInternal(dtObj, Context)
    End Function
    Public Function UpdateDiff(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto) As DataAccess.ApplicationVersionReleaseNote Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    ''' <summary>
    ''' Marks the matching entity for deletion. A null DTO or an unknown key does nothing and raises
    ''' no error, and the row is removed only when SaveChanges runs.
    ''' </summary>
    Public Sub Delete(dtObj As BusinessEntities.ApplicationVersionReleaseNoteDto) Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).Delete

        If dtObj Is Nothing Then
            Return
        End If

        ' Only the DTO's primary key is used to find the row; its other fields are ignored.
        Dim obj As DataAccess.ApplicationVersionReleaseNote = Context.GetAll(Of DataAccess.ApplicationVersionReleaseNote).Where(Function(t) t.PK_ApplicationVersionReleaseNote = dtObj.PK_ApplicationVersionReleaseNote).Select(Function(t) t).FirstOrDefault()
        If obj Is Nothing Then
            Return
        End If

        Context.Delete(obj)

    End Sub
    ''' <summary>
    ''' Commits, in one call, everything queued on this instance's context by Create, Update,
    ''' UpdateDiff and Delete.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies every field, key included, into a new DTO, and maps Nothing to Nothing.
    ''' </summary>
    Public Shared Function GetDto(oaObj As DataAccess.ApplicationVersionReleaseNote) As BusinessEntities.ApplicationVersionReleaseNoteDto
        If oaObj Is Nothing Then
            Return Nothing
        End If

        Dim dtObj As New BusinessEntities.ApplicationVersionReleaseNoteDto()
        dtObj.PK_ApplicationVersionReleaseNote = oaObj.PK_ApplicationVersionReleaseNote
        dtObj.WorkItemID = oaObj.WorkItemID
        dtObj.URL = oaObj.URL
        dtObj.Name = oaObj.Name
        dtObj.Description = oaObj.Description
        dtObj.Type = oaObj.Type
        dtObj.CreatedDate = oaObj.CreatedDate
        dtObj.LastModifiedDate = oaObj.LastModifiedDate
        dtObj.CompletedDate = oaObj.CompletedDate
        dtObj.ReleaseNote = oaObj.ReleaseNote
        dtObj.AssignedTo = oaObj.AssignedTo
        dtObj.Severity = oaObj.Severity
        dtObj.ReportedBy = oaObj.ReportedBy
        dtObj.QAAssigned = oaObj.QAAssigned
        dtObj.Version = oaObj.Version
        Return dtObj
    End Function

    ''' <summary>
    ''' Enumerating the queryable runs its query. The list keeps the source order and has exactly
    ''' one entry per source item.
    ''' </summary>
    Public Shared Function GetDtos(oaObjects As IQueryable(Of DataAccess.ApplicationVersionReleaseNote)) As IList(Of BusinessEntities.ApplicationVersionReleaseNoteDto)
        Dim dtObjects As IList(Of BusinessEntities.ApplicationVersionReleaseNoteDto) = New List(Of BusinessEntities.ApplicationVersionReleaseNoteDto)()
        For Each obj In oaObjects

            dtObjects.Add(GetDto(obj))
        Next
        Return dtObjects
    End Function

    ''' <summary>
    ''' Disposes the context only if Context actually built one, and any error from disposing is
    ''' swallowed, so Dispose does not throw.
    ''' </summary>
    Public Sub Dispose() Implements IRepository(Of DataAccess.ApplicationVersionReleaseNote, BusinessEntities.ApplicationVersionReleaseNoteDto).Dispose
        Try
            If context_ IsNot Nothing Then
                context_.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Builds one filter by ANDing a clause for each search parameter onto a predicate that matches
    ''' everything, so an empty SearchParameters list returns all notes up to Records. Parameters
    ''' with other member names are ignored, and so are search types other than EqualTo and InList
    ''' on Version and Type.
    ''' </summary>
    Public Function SearchApplicationVersionReleaseNote(Expression As FindExpression) As List(Of ApplicationVersionReleaseNoteDto)
        Dim l As List(Of ApplicationVersionReleaseNoteDto) = Nothing
        Try
            Dim SearchExpression = PredicateBuilder.True(Of DataAccess.ApplicationVersionReleaseNote)()
            For Each s In Expression.SearchParameters

                Select Case s.MemberName
                    Case "Version"

                        If s.SearchType = SearchCriteria.SearchTypeConstant.EqualTo Then

                            SearchExpression = SearchExpression.And(Function(c) c.Version = s.Value)
                        ElseIf s.SearchType = SearchCriteria.SearchTypeConstant.InList Then
                            ' InList splits Value on commas without trimming, so "1.0,1.1" matches
                            ' the versions "1.0" or "1.1", while "1.0, 1.1" looks for " 1.1" with
                            ' its leading space.
                            Dim l1 As IEnumerable(Of String) = s.Value.Split(",").ToList()
                            SearchExpression = SearchExpression.And(Function(c) l1.Contains(c.Version))
                        End If
                    Case "Name"
                        ' Name always uses a substring match, whatever SearchType says.
                        SearchExpression = SearchExpression.And(Function(c) c.Name.Contains(s.Value))
                    Case "Type"

                        If s.SearchType = SearchCriteria.SearchTypeConstant.EqualTo Then

                            SearchExpression = SearchExpression.And(Function(c) c.Type = s.Value)

                        ElseIf s.SearchType = SearchCriteria.SearchTypeConstant.InList Then
                            Dim l1 As IEnumerable(Of String) = s.Value.Split(",").ToList()
                            SearchExpression = SearchExpression.And(Function(c) l1.Contains(c.Type))
                        End If

                End Select


            Next


            ' The notes are ordered newest completed first before Records is applied by Take, so
            ' a limit keeps the newest notes.
            Dim result As List(Of DataAccess.ApplicationVersionReleaseNote) = Context.GetAll(Of DataAccess.ApplicationVersionReleaseNote)().Where(SearchExpression).OrderByDescending(Function(c) c.CompletedDate).Take(Expression.Records).ToList()

            ' The second sort runs in memory on the list Take has already limited, so it only
            ' reorders the rows that were kept.
            l = GetDtos(result.AsQueryable())
            If l IsNot Nothing AndAlso l.Count > 0 Then
                ' Sorting is by calendar day only, newest first. Notes completed on the same day
                ' keep their newest-first order, because OrderByDescending is a stable sort.
                l = l.OrderByDescending(Function(x) x.CompletedDate.Date).ToList()

            End If

        Catch ex As Exception
            ' Any failure while building the filter or running the query reaches the caller, and l
            ' is never returned half-built.
            Throw ex
        End Try

        Return l
    End Function

    Public Function GetApplicationVersions() As List(Of String)
        Dim l As New List(Of String)
        Try
            ' Opens its own short-lived context instead of the shared one, so it reads only saved
            ' data and leaves the shared context's pending changes alone.
            Using c As New ContextManagerModel(_ConnectionString)
                ' Grouping by Version returns each non-empty version once; for stored versions
                ' "2.0", "2.0" and "2.1", the list holds "2.0" and "2.1". No ordering is applied
                ' to the result.
                l = (From x In c.ApplicationVersionReleaseNotes Where x.Version IsNot Nothing AndAlso x.Version <> "" AndAlso x.Version.Length > 0 Group By x.Version Into nGroup = Group Select Version).ToList()


            End Using

        Catch ex As Exception
            ' Rethrown with its original stack, after the Using block has already disposed the
            ' context.
            Throw
        End Try
        Return l
    End Function
End Class
