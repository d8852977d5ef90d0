' Maps between ApplicationVersionFile entities and ApplicationVersionFileDto objects and runs
' queries, inserts, updates and deletes through a ContextManagerModel that is created lazily and
' shared by every instance method. Reads return DTOs built by GetDto and GetDtos, while Create,
' Update, UpdateDiff and Delete only change the context's tracked state, so a later SaveChanges
' call is needed to store them. CreateMany is the exception: it saves its batch itself. The Friend
' Shared Internal helpers take the context as an argument, so other code can run the same mapping
' against its own context. Dispose releases the context only if it was ever created.
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess

Public Class ApplicationVersionFileRepository
    Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto)

    ''' <summary>
    ''' Stays Nothing until the Context property first runs, so Dispose has nothing to release if no
    ''' query or change was made.
    ''' </summary>
    Private context_ As ContextManagerModel

    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    Private _ConnectionString As String
    Protected ReadOnly Property Context As ContextManagerModel
        Get
            ' Builds the model on first access and reuses it afterwards, so entities added,
            ' changed or deleted by different methods share one context until SaveChanges.
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    Public Function FindSingle(expression As System.Linq.Expressions.Expression(Of System.Func(Of ApplicationVersionFile, Boolean))) As ApplicationVersionFileDto Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).FindSingle

        ' A Nothing filter becomes a match-all predicate, so FindSingle(Nothing) returns the first
        ' stored row, or Nothing when the table is empty.
        If expression Is Nothing Then expression = Function(x) True

        ' FirstOrDefault yields Nothing when no row matches, and GetDto passes that Nothing
        ' straight through.
        Dim oaObj = Context.GetAll(Of ApplicationVersionFile)().Where(expression).FirstOrDefault
        Return GetDto(oaObj)

    End Function

    Public Function Find(expression As System.Linq.Expressions.Expression(Of System.Func(Of ApplicationVersionFile, Boolean))) As System.Collections.Generic.IList(Of ApplicationVersionFileDto) Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).Find

        If expression Is Nothing Then expression = Function(x) True

        ' The query is not run here; it executes when GetDtos enumerates it.
        Dim oaObjs = Context.GetAll(Of ApplicationVersionFile)().Where(expression)
        Return GetDtos(oaObjs)

    End Function


    Public Sub SetReadOnly()
        Try
        Catch ex As Exception

        End Try
    End Sub

    Public Function FindCustom(expression As System.Linq.Expressions.Expression(Of System.Func(Of ApplicationVersionFile, Boolean)), records As Long) As System.Collections.Generic.IList(Of ApplicationVersionFile) Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).FindCustom

        If expression Is Nothing Then expression = Function(x) True

        ' CInt throws OverflowException when records is above Int32.MaxValue. Unlike Find, this
        ' returns tracked entities rather than DTOs.
        Dim oaObjs = Context.GetAll(Of ApplicationVersionFile)().Where(expression).Take(CInt(records))
        Return oaObjs.ToList

    End Function

    ''' <summary>
    ''' Copies every DTO field, including the primary key, into a new entity and registers it with
    ''' the given context without saving. A Nothing DTO adds nothing and returns Nothing.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As ApplicationVersionFileDto, dbContext As ContextManagerModel) As ApplicationVersionFile

        If dtObj Is Nothing Then Return Nothing

        Dim oaObj As New ApplicationVersionFile
        oaObj.PK_ApplicationVersionFile = dtObj.PK_ApplicationVersionFile
        oaObj.FK_ApplicationVersion = dtObj.FK_ApplicationVersion
        oaObj.FileName = dtObj.FileName
        oaObj.FileContent = dtObj.FileContent
        oaObj.IsZipped = dtObj.IsZipped
        oaObj.Active = dtObj.Active

        dbContext.Add(oaObj)
        Return oaObj

    End Function

    Public Function Create(dtObj As ApplicationVersionFileDto) As ApplicationVersionFile Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).Create
        Return CreateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' Each DTO passes through Create, then one SaveChanges stores the whole batch. On any
    ''' exception the pending changes are cleared and the exception is raised again.
    ''' </summary>
    Public Function CreateMany(entities As System.Collections.Generic.IList(Of ApplicationVersionFileDto)) As System.Collections.Generic.IList(Of ApplicationVersionFileDto) Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).CreateMany
        Dim oaObjs As IList(Of ApplicationVersionFile) = New List(Of ApplicationVersionFile)
        Try
            For Each dtObj In entities
                ' A Nothing element makes Create return Nothing, and that Nothing is added to the
                ' list and later mapped back to a Nothing DTO.
                Dim oaObj = Create(dtObj)
                oaObjs.Add(oaObj)
            Next
            ' All items are saved together, so a failure stores none of them and ClearChanges
            ' drops them all.
            Context.SaveChanges()
        Catch ex As Exception
            Context.ClearChanges()
            Throw ex
        End Try
        ' The returned DTOs come from the entities as they are after SaveChanges.
        Return GetDtos(oaObjs.AsQueryable)
    End Function

    ''' <summary>
    ''' Looks up the tracked entity by the DTO's primary key and overwrites every other field. It
    ''' returns Nothing, with no change, when the DTO is Nothing or no row has that key. The key
    ''' itself is never altered.
    ''' </summary>
    Friend Shared Function UpdateInternal(dtObj As ApplicationVersionFileDto, dbContext As ContextManagerModel) As ApplicationVersionFile
        If dtObj Is Nothing Then Return Nothing
        Dim oaObj = ( _
                        From t In dbContext.GetAll(Of ApplicationVersionFile)() _
                        Where t.PK_ApplicationVersionFile = dtObj.PK_ApplicationVersionFile _
                        Select t).FirstOrDefault()

        If oaObj Is Nothing Then Return Nothing
        oaObj.FK_ApplicationVersion = dtObj.FK_ApplicationVersion
        oaObj.FileName = dtObj.FileName
        oaObj.FileContent = dtObj.FileContent
        oaObj.IsZipped = dtObj.IsZipped
        oaObj.Active = dtObj.Active

        Return oaObj
    End Function


    ''' <summary>
    ''' Same lookup as UpdateInternal, but each field is assigned only when its value differs from
    ''' the stored one, so unchanged fields are never written.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(dtObj As ApplicationVersionFileDto, dbContext As ContextManagerModel) As ApplicationVersionFile
        If dtObj Is Nothing Then Return Nothing
        Dim oaObj = ( _
                        From t In dbContext.GetAll(Of ApplicationVersionFile)() _
                        Where t.PK_ApplicationVersionFile = dtObj.PK_ApplicationVersionFile _
                        Select t).FirstOrDefault()
        If oaObj Is Nothing Then Return Nothing

        If Not oaObj.FK_ApplicationVersion = dtObj.FK_ApplicationVersion Then
            oaObj.FK_ApplicationVersion = dtObj.FK_ApplicationVersion
        End If
        If Not oaObj.FileName = dtObj.FileName Then
            oaObj.FileName = dtObj.FileName
        End If
        ' A Nothing on either side skips the byte comparison and copies the DTO's value directly,
        ' because SequenceEqual cannot run on a Nothing array.
        If oaObj.FileContent Is Nothing OrElse dtObj.FileContent Is Nothing Then
            ' Check if one of them is null, and the other isn't. This is a quick
            ' way to return false if one is null while not failing if both are null
            oaObj.FileContent = dtObj.FileContent
        ElseIf Not oaObj.FileContent.SequenceEqual(dtObj.FileContent) Then
            oaObj.FileContent = dtObj.FileContent
        End If
        ' Nullable.Equals treats two empty values as equal and an empty value against a set one as
        ' different, so a set IsZipped is cleared when the DTO's IsZipped is empty.
        If Not Nullable.Equals(oaObj.IsZipped, dtObj.IsZipped) Then
            oaObj.IsZipped = dtObj.IsZipped
        End If
        If Not oaObj.Active = dtObj.Active Then
            oaObj.Active = dtObj.Active
        End If

        Return oaObj

    End Function

    ''' <summary>
    ''' Update copies every field through UpdateInternal; UpdateDiff takes the compare-first path.
    ''' </summary>
    Public Function Update(dtObj As ApplicationVersionFileDto) As ApplicationVersionFile Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).Update
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(dtObj As ApplicationVersionFileDto) As ApplicationVersionFile Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    ''' <summary>
    ''' Removes the entity whose key matches the DTO. Nothing happens for a Nothing DTO or a key
    ''' that is not found, and the removal is stored only by a later SaveChanges.
    ''' </summary>
    Public Sub Delete(dtObj As ApplicationVersionFileDto) Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).Delete
        If dtObj Is Nothing Then Return
        Dim oaObj = ( _
                        From t In Context.GetAll(Of ApplicationVersionFile)() _
                        Where t.PK_ApplicationVersionFile = dtObj.PK_ApplicationVersionFile _
                        Select t).FirstOrDefault()
        If oaObj Is Nothing Then Return
        Context.Delete(oaObj)
    End Sub


    Public Sub SaveChanges() Implements IRepository(Of ApplicationVersionFile, ApplicationVersionFileDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies all six persisted fields. FileContent shares the same array reference, so changes to
    ''' that array through the DTO are seen by the entity.
    ''' </summary>
    Public Shared Function GetDto(oaObj As ApplicationVersionFile) As ApplicationVersionFileDto
        If oaObj Is Nothing Then Return Nothing
        Dim dtObj As New ApplicationVersionFileDto

        dtObj.PK_ApplicationVersionFile = oaObj.PK_ApplicationVersionFile
        dtObj.FK_ApplicationVersion = oaObj.FK_ApplicationVersion
        dtObj.FileName = oaObj.FileName
        dtObj.FileContent = oaObj.FileContent
        dtObj.IsZipped = oaObj.IsZipped
        dtObj.Active = oaObj.Active
        Return dtObj

    End Function

    Public Shared Function GetDtos(oaObjects As IQueryable(Of ApplicationVersionFile)) As System.Collections.Generic.IList(Of ApplicationVersionFileDto)
        Dim dtObjs As IList(Of ApplicationVersionFileDto) = New List(Of ApplicationVersionFileDto)
        ' Enumerating runs the query, so any database error appears here, not where the query was
        ' built.
        For Each oaObj In oaObjects
            dtObjs.Add(GetDto(oaObj))
        Next
        Return dtObjs
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If context_ IsNot Nothing Then context_.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetCustomApplicationVersionFiles(ByVal idApplicationVersion As Long) As List(Of ApplicationVersionFileDto)

        Dim lVF As List(Of ApplicationVersionFile) = Nothing
        Try

            ' ToList loads the matching rows first, and the copy then runs in memory. FileContent
            ' is never copied, so the returned DTOs carry no file content.
            lVF = (From x In Context.ApplicationVersionFiles Where x.FK_ApplicationVersion = idApplicationVersion).ToList().Select(Function(r) New ApplicationVersionFile() With { _
                                                                              .Active = r.Active, _
                                                                              .ApplicationVersion = r.ApplicationVersion, _
                                                                              .FileName = r.FileName, _
                                                                              .IsZipped = r.IsZipped, _
                                                                              .PK_ApplicationVersionFile = r.PK_ApplicationVersionFile, _
                                                                              .FK_ApplicationVersion = r.FK_ApplicationVersion _
                                                                              }).ToList

        Catch ex As Exception
            Throw ex
        End Try

        Return GetDtos(lVF.AsQueryable)

    End Function


    ''' <summary>
    ''' Reads straight from the ApplicationVersionFiles set. An unknown key gives a Nothing DTO
    ''' through GetDto.
    ''' </summary>
    Public Function GetCustomApplicationVersionFile(ByVal idApplicationVersionFile As Long) As ApplicationVersionFileDto
        Dim oaObj As ApplicationVersionFile = Nothing

        Try
            oaObj = (From x In Context.ApplicationVersionFiles Where x.PK_ApplicationVersionFile = idApplicationVersionFile).FirstOrDefault

        Catch ex As Exception
            Throw ex
        End Try
        Return GetDto(oaObj)
    End Function

    Public Function GetCurrentApplicationVersionFiles(ByVal nVersions As List(Of Long)) As List(Of ApplicationVersionFileDto)
        Dim dtos As List(Of ApplicationVersionFileDto) = Nothing

        Dim lApplicationVersionFile As List(Of ApplicationVersionFile)

        Try
            ' Keeps one row per file name across the given versions: the row with the highest
            ' primary key. For example, with versions {3, 4} and "a.dll" stored as key 10 under
            ' version 3 and key 15 under version 4, only key 15 is returned. An empty list matches
            ' no rows.
            lApplicationVersionFile = (From p In Context.ApplicationVersionFiles _
                                            Where nVersions.Contains(p.FK_ApplicationVersion) _
                                            Group By FileName = p.FileName Into Group _
                                            Select (From x In Group.OrderByDescending(Function(t) t.PK_ApplicationVersionFile) _
                                                    Select New ApplicationVersionFile() With { _
                                                        .PK_ApplicationVersionFile = x.PK_ApplicationVersionFile, _
                                                        .FileName = x.FileName, _
                                                        .IsZipped = x.IsZipped _
                                                    }).FirstOrDefault).ToList


            dtos = GetDtos(lApplicationVersionFile.AsQueryable)

        Catch ex As Exception
            Throw ex
        End Try

        Return dtos
    End Function


End Class
