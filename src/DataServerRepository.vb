' Maps DataServer records between the data-access entity and its DTO and offers query, create,
' update and delete operations over one lazily built ContextManagerModel. Reads filter the entity
' set with an expression, defaulting to match-all when none is given, and convert results through
' GetDto. Create, Update, UpdateDiff and Delete only stage changes on the shared context, and
' nothing is written until SaveChanges runs; CreateMany calls SaveChanges itself. The Friend
' Shared Internal helpers take the context as an argument, so other code in the assembly can stage
' changes on a context it already holds. Dispose releases the context only if one was created.
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities

Public Class DataServerRepository
    Implements IRepository(Of DataServer, DataServerDto)

    ''' <summary>
    ''' Stays Nothing until the Context property first builds it, which is why Dispose checks it
    ''' before disposing.
    ''' </summary>
    Private context_ As ContextManagerModel
    ''' <summary>
    ''' Kept so the context can be built on first use rather than in the constructor.
    ''' </summary>
    Private _ConnectionString As String

#Region " Constructors "

    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Every operation goes through this property, so all of them share one context and its pending
    ''' changes for the life of the repository.
    ''' </summary>
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            If (context_ Is Nothing) Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the first matching record as a DTO, or Nothing when none matches. With no
    ''' expression, the first record of the whole set is returned.
    ''' </summary>
    Public Function FindSingle(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of DataServer, Boolean))) As DataServerDto Implements IRepository(Of DataServer, DataServerDto).FindSingle
        If (expression Is Nothing) Then
            ' A missing filter becomes a predicate that matches every row, so Where always
            ' receives a filter.
            expression = (Function(x) True)
        End If

        Dim results = Context.GetAll(Of DataServer)().Where(expression)

        Dim oaObj = results.FirstOrDefault()
        Return GetDto(oaObj)
    End Function

    ''' <summary>
    ''' GetDtos always builds a new list, so no match gives an empty list rather than Nothing.
    ''' </summary>
    Public Function Find(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of DataServer, Boolean))) As System.Collections.Generic.IList(Of DataServerDto) Implements IRepository(Of DataServer, DataServerDto).Find
        If (expression Is Nothing) Then
            expression = (Function(x) True)
        End If

        Dim results = Context.GetAll(Of DataServer)().Where(expression)

        Return GetDtos(results)
    End Function

    Public Sub SetReadOnly()
        Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other finders, this returns the entities themselves rather than DTOs, capped at
    ''' records items. CInt throws OverflowException if records is outside the Integer range.
    ''' </summary>
    Public Function FindCustom(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of DataServer, Boolean)), records As Long) As System.Collections.Generic.IList(Of DataServer) Implements IRepository(Of DataServer, DataServerDto).FindCustom
        If (expression Is Nothing) Then
            expression = (Function(x) True)
        End If

        Dim results = Context.GetAll(Of DataServer)().Where(expression).Take(CInt(records))

        Return results.ToList
    End Function

#Region " Create "

    ''' <summary>
    ''' Copies every field, including the key, into a new entity and stages it on the given context
    ''' without saving. A Nothing DTO stages nothing and returns Nothing.
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As DataServerDto, ByVal context As ContextManagerModel) As DataAccess.DataServer
        If (dtObj Is Nothing) Then
            Return Nothing
        End If

        Dim oaObj As New DataAccess.DataServer
        oaObj.PK_DataServer = dtObj.PK_DataServer
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.ConnectionInfo = dtObj.ConnectionInfo
        oaObj.Active = dtObj.Active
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

    Public Function Create(dtObj As DataServerDto) As DataServer Implements IRepository(Of DataServer, DataServerDto).Create
        ' Uses the shared context, so the new record is written by the next SaveChanges on this
        ' repository.
        Return CreateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' A Nothing entry in entities yields a Nothing in both the staged list and the returned DTOs.
    ''' The returned DTOs are read back from the entities after the save.
    ''' </summary>
    Public Function CreateMany(entities As IList(Of DataServerDto)) As IList(Of DataServerDto) Implements IRepository(Of DataServer, DataServerDto).CreateMany
        Dim oaObjs As IList(Of DataServer) = New List(Of DataServer)

        Try
            For Each entity As DataServerDto In entities
                Dim oaObj As DataServer = Create(entity)
                oaObjs.Add(oaObj)
            Next
            ' Saving after the loop commits the records together, so a failure leaves none in
            ' the database and ClearChanges below discards them all.
            Context.SaveChanges()
        Catch ex As Exception
            Context.ClearChanges()
            Throw ex
        End Try

        Return GetDtos(oaObjs.AsQueryable)
    End Function

#End Region

#Region " Update "

    ''' <summary>
    ''' Looks up the stored record by key and overwrites every field except the key from the DTO.
    ''' Returns Nothing when the DTO is Nothing or no record has that key. The change is only
    ''' staged, not saved.
    ''' </summary>
    Friend Shared Function UpdateInternal(dtObj As DataServerDto, ByVal context As ContextManagerModel) As DataServer
        If (dtObj Is Nothing) Then
            Return Nothing
        End If

        Dim results = From t In context.GetAll(Of DataServer)()
                        Where t.PK_DataServer = dtObj.PK_DataServer
                        Select t

        Dim oaObj As DataServer = results.FirstOrDefault()
        If (oaObj Is Nothing) Then
            Return Nothing
        End If
        ' update
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.ConnectionInfo = dtObj.ConnectionInfo
        oaObj.Active = dtObj.Active
        oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        oaObj.ReportingConnectionInfo = dtObj.ReportingConnectionInfo
        oaObj.ConnectionPoolReserved = dtObj.ConnectionPoolReserved
        oaObj.ConnectionPoolMinIdle = dtObj.ConnectionPoolMinIdle
        oaObj.ConnectionPoolMaxIdle = dtObj.ConnectionPoolMaxIdle
        oaObj.ConnectionPoolMaxConnectionAge = dtObj.ConnectionPoolMaxConnectionAge
        oaObj.ConnectionPoolActiveConnectionTimeout = dtObj.ConnectionPoolActiveConnectionTimeout


        Return oaObj
    End Function

    ''' <summary>
    ''' Does the same lookup as UpdateInternal, but assigns a field only when its value differs, so
    ''' unchanged fields are left untouched.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(dtObj As DataServerDto, ByVal context As ContextManagerModel) As DataServer
        If (dtObj Is Nothing) Then
            Return Nothing
        End If

        Dim results = From t In context.GetAll(Of DataServer)()
                        Where t.PK_DataServer = dtObj.PK_DataServer
                        Select t

        Dim oaObj As DataServer = results.FirstOrDefault()
        If (oaObj Is Nothing) Then
            Return Nothing
        End If
        ' update
        If oaObj.FK_Company <> dtObj.FK_Company Then
            oaObj.FK_Company = dtObj.FK_Company
        End If
        ' VB string <> treats Nothing and an empty string as equal, so changing one to the other
        ' is not applied here.
        If oaObj.ConnectionInfo <> dtObj.ConnectionInfo Then
            oaObj.ConnectionInfo = dtObj.ConnectionInfo
        End If
        ' Nullable.Equals counts two missing values as equal and a missing value as different from
        ' any present one. For example, Nothing versus 5 triggers the assignment.
        If Not Nullable.Equals(oaObj.Active, dtObj.Active) Then
            oaObj.Active = dtObj.Active
        End If
        If Not Nullable.Equals(oaObj.FK_DataBaseProvider, dtObj.FK_DataBaseProvider) Then
            oaObj.FK_DataBaseProvider = dtObj.FK_DataBaseProvider
        End If
        If oaObj.ReportingConnectionInfo <> dtObj.ReportingConnectionInfo Then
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

    Public Function Update(dtObj As DataServerDto) As DataServer Implements IRepository(Of DataServer, DataServerDto).Update
        ' Update copies every field; UpdateDiff uses the diff-based update.
        Return UpdateInternal(dtObj, Context)
    End Function

    Public Function UpdateDiff(dtObj As DataServerDto) As DataServer Implements IRepository(Of DataServer, DataServerDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Does nothing for a Nothing DTO or an unknown key. Otherwise it stages the removal for the
    ''' next SaveChanges.
    ''' </summary>
    Public Sub Delete(dtObj As DataServerDto) Implements IRepository(Of DataServer, DataServerDto).Delete
        If (dtObj Is Nothing) Then
            Return
        End If

        Dim results = From t In Context.GetAll(Of DataServer)()
                        Where t.PK_DataServer = dtObj.PK_DataServer
                        Select t

        Dim oaObj As DataServer = results.FirstOrDefault()
        If (oaObj Is Nothing) Then
            Return
        End If

        Context.Delete(oaObj)
    End Sub

#End Region

    ''' <summary>
    ''' Commits everything staged through this repository's context by Create, Update, UpdateDiff
    ''' and Delete since the last save.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of DataServer, DataServerDto).SaveChanges
        Context.SaveChanges()
    End Sub

#Region " Get DTO & GetDTOs "

    ''' <summary>
    ''' Copies the entity field by field. Any field added to DataServer must also be added here, in
    ''' CreateInternal and in both update helpers to round-trip.
    ''' </summary>
    Public Shared Function GetDto(ByVal oaObj As DataServer) As DataServerDto
        If (oaObj Is Nothing) Then
            Return Nothing
        End If

        Dim dtObj As New DataServerDto
        dtObj.PK_DataServer = oaObj.PK_DataServer
        dtObj.FK_Company = oaObj.FK_Company
        dtObj.ConnectionInfo = oaObj.ConnectionInfo
        dtObj.Active = oaObj.Active
        dtObj.FK_DataBaseProvider = oaObj.FK_DataBaseProvider
        dtObj.ReportingConnectionInfo = oaObj.ReportingConnectionInfo
        dtObj.ConnectionPoolReserved = oaObj.ConnectionPoolReserved
        dtObj.ConnectionPoolMinIdle = oaObj.ConnectionPoolMinIdle
        dtObj.ConnectionPoolMaxIdle = oaObj.ConnectionPoolMaxIdle
        dtObj.ConnectionPoolMaxConnectionAge = oaObj.ConnectionPoolMaxConnectionAge
        dtObj.ConnectionPoolActiveConnectionTimeout = oaObj.ConnectionPoolActiveConnectionTimeout


        Return dtObj
    End Function

    ''' <summary>
    ''' Enumerating the query runs it, and the DTOs keep the order the query returns.
    ''' </summary>
    Public Shared Function GetDtos(ByVal oaObjects As IQueryable(Of DataServer)) As IList(Of DataServerDto)
        Dim dtObjs As IList(Of DataServerDto) = New List(Of DataServerDto)

        For Each oaObj As DataServer In oaObjects
            dtObjs.Add(GetDto(oaObj))
        Next

        Return dtObjs
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Only a context created through the Context property is disposed. A repository that never
    ''' touched the database has nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If (context_ IsNot Nothing) Then
                context_.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
