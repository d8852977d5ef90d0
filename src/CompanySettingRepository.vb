Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq.Expressions
Imports System.Linq
Imports Telerik.OpenAccess
Imports Telerik.OpenAccess.FetchOptimization
Imports Telerik.OpenAccess.Query
Imports Telerik.OpenAccess.Data.Common
Imports Telerik.OpenAccess.Metadata
Imports Telerik.OpenAccess.Metadata.Fluent
Imports Telerik.OpenAccess.Metadata.Fluent.Advanced
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities

''' <summary>
''' CompanySettingRepository - Access data for CompanySetting entities
''' </summary>
Public Class CompanySettingRepository
    Implements IRepository(Of CompanySetting, CompanySettingDto)

    ''' <summary>
    ''' Context variable
    ''' </summary>
    Dim context_ As ContextManagerModel
    ''' <summary>
    ''' connection string used by this repository, if possible do not use directly, favor the Context property
    ''' </summary>
    Private _ConnectionString As String

    ''' <summary>
    ''' Construct with the given connection string
    ''' </summary>
    Public Sub New(ConnectionString As String)
        ' The string is only stored here. A bad value surfaces when Context first creates the
        ' model.
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Access data context, allocate on demand
    ''' </summary>
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            ' Allocate on first use 
            If context_ Is Nothing Then
                ' The same context is reused for the life of the repository. Pending changes
                ' from every call build up in it until SaveChanges.
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    ''' <summary>
    ''' Returns the first CompanySetting found by the expression, but returns the limited Dto instance used in the application
    ''' </summary>
    Public Function FindSingle(expression As Expression(Of Func(Of CompanySetting, Boolean))) As CompanySettingDto Implements IRepository(Of CompanySetting, CompanySettingDto).FindSingle
        ' A missing expression matches every record.
        If expression Is Nothing Then
            expression = Function(x As CompanySetting) True
        End If

        ' With no ordering, which match counts as "first" depends on the database. If nothing
        ' matches, GetDto returns Nothing.
        Dim oaObj As CompanySetting = Context.GetAll(Of CompanySetting)().Where(expression).FirstOrDefault()
        Return CompanySettingRepository.GetDto(oaObj)
    End Function


    ''' <summary>
    ''' Returns a collection of the limited Dto instances used in the application
    ''' </summary>
    Public Function Find(expression As Expression(Of Func(Of CompanySetting, Boolean))) As IList(Of CompanySettingDto) Implements IRepository(Of CompanySetting, CompanySettingDto).Find
        If expression Is Nothing Then
            expression = Function(x As CompanySetting) True
        End If

        ' The query is not run here. GetDtos runs it when it enumerates the results.
        Dim oaObjects As IQueryable(Of CompanySetting) = Context.GetAll(Of CompanySetting)().Where(expression)
        Return CompanySettingRepository.GetDtos(oaObjects)
    End Function

    Public Sub SetReadOnly()

        Try
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Return a custom number of CompanySetting instances that match the input expression
    ''' </summary>
    Public Function FindCustom(expression As Expression(Of Func(Of CompanySetting, Boolean)), records As Long) As IList(Of CompanySetting) Implements IRepository(Of CompanySetting, CompanySettingDto).FindCustom
        If expression Is Nothing Then
            expression = Function(x As CompanySetting) True
        End If

        ' CInt throws OverflowException when records exceeds Int32.MaxValue. A value of 0
        ' returns an empty list.
        Dim oaObjects As IQueryable(Of CompanySetting) = Context.GetAll(Of CompanySetting)().Where(expression).Take(CInt(records))
        Return oaObjects.ToList()
    End Function

    ''' <summary>
    ''' Create a new CompanySetting instance and copy values from DTO based object
    ''' </summary>
    Friend Shared Function CreateInternal(dtObj As CompanySettingDto, context As ContextManagerModel) As CompanySetting
        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj = New CompanySetting()
        ' The primary key comes from the DTO as given.
        oaObj.PK_CompanySetting = dtObj.PK_CompanySetting
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.EnforceVersion = dtObj.EnforceVersion
        ' The new record is only tracked by the context. It reaches the database on the next
        ' SaveChanges call.
        context.Add(oaObj)


        Return oaObj
    End Function

    ''' <summary>
    ''' Create a new CompanySetting instance and copy values from DTO based object
    ''' </summary>
    Public Function Create(dtObj As CompanySettingDto) As CompanySetting Implements IRepository(Of CompanySetting, CompanySettingDto).Create
        Return CreateInternal(dtObj, Context)
    End Function


    ''' <summary>
    ''' Create and Save a n new list of CompanySetting instances from the input list of DTO based objects
    ''' </summary>
    Public Function CreateMany(entities As IList(Of CompanySettingDto)) As IList(Of CompanySettingDto) Implements IRepository(Of CompanySetting, CompanySettingDto).CreateMany
        Dim cs As IList(Of CompanySetting) = New List(Of CompanySetting)()
        Try
            ' Each record is added, and then all are saved together. An empty list saves
            ' nothing and returns an empty list.
            For Each dto As CompanySettingDto In entities
                Dim oao As CompanySetting = Create(dto)
                cs.Add(oao)
            Next
            ' Save changes for all records at once - for data integrity
            Context.SaveChanges()
        Catch ex As Exception
            'one record failed don't save any
            Context.ClearChanges()
            Throw ex
        End Try
        ' AsQueryable wraps the in-memory list, so no second database query runs. The Dtos
        ' carry the values as they were after the save.
        Return GetDtos(cs.AsQueryable())
    End Function


    ''' <summary>
    ''' Copy values from DTO based object intoo and existing CompanySetting instances
    ''' </summary>
    Friend Shared Function UpdateInternal(dtObj As CompanySettingDto, context As ContextManagerModel) As CompanySetting
        If dtObj Is Nothing Then
            Return Nothing
        End If

        ' The record is matched by PK_CompanySetting alone. If no record has that key, the
        ' method returns Nothing and changes nothing.
        Dim oaObj As CompanySetting = context.GetAll(Of CompanySetting)().Where(Function(t As CompanySetting) t.PK_CompanySetting = dtObj.PK_CompanySetting).Select(Function(t) t).FirstOrDefault()

        If oaObj Is Nothing Then
            Return Nothing
        End If

        ' The primary key is not copied, so the lookup key stays as it is. Changes are stored
        ' only when SaveChanges is called.
        oaObj.FK_Company = dtObj.FK_Company
        oaObj.EnforceVersion = dtObj.EnforceVersion


        Return oaObj
    End Function

    ''' <summary>
    ''' Copy values from DTO object to matching CompanySetting instance in database only if any modification occured on DTO
    ''' </summary>
    Friend Shared Function UpdateInternalDiff(dtObj As CompanySettingDto, context As ContextManagerModel) As CompanySetting

        If dtObj Is Nothing Then
            Return Nothing
        End If

        Dim oaObj As CompanySetting = context.GetAll(Of CompanySetting)().Where(Function(t As CompanySetting) t.PK_CompanySetting = dtObj.PK_CompanySetting).Select(Function(t) t).FirstOrDefault()

        If oaObj Is Nothing Then
            Return Nothing
        End If

        ' A field is assigned only when its value differs, so fields that already match are
        ' left untouched.
        If Not oaObj.FK_Company = dtObj.FK_Company Then
            oaObj.FK_Company = dtObj.FK_Company
        End If

        If Not oaObj.EnforceVersion = dtObj.EnforceVersion Then
            oaObj.EnforceVersion = dtObj.EnforceVersion
        End If


        Return oaObj
    End Function


    ''' <summary>
    ''' Copy values from DTO object to matching CompanySetting instance in database
    ''' </summary>
    Public Function Update(dtObj As CompanySettingDto) As CompanySetting Implements IRepository(Of CompanySetting, CompanySettingDto).Update
        ' Update assigns every field, while UpdateDiff assigns only the fields that differ.
        Return UpdateInternal(dtObj, Context)
    End Function

    ''' <summary>
    ''' Copy values from DTO object to matching CompanySetting instance in database only if any modification occured on DTO
    ''' </summary>
    Public Function UpdateDiff(dtObj As CompanySettingDto) As CompanySetting Implements IRepository(Of CompanySetting, CompanySettingDto).UpdateDiff
        Return UpdateInternalDiff(dtObj, Context)
    End Function

    ''' <summary>
    ''' Delete CompanySetting instance that matches the input dto object from the database
    ''' </summary>
    Public Sub Delete(dtObj As CompanySettingDto) Implements IRepository(Of CompanySetting, CompanySettingDto).Delete
        ' Assert valid input
        If dtObj Is Nothing Then
            Return
        End If

        ' A missing record or a Nothing DTO is ignored without an error. The delete is stored
        ' only on the next SaveChanges.
        Dim oaObj As CompanySetting = Context.GetAll(Of CompanySetting)().Where(Function(t As CompanySetting) t.PK_CompanySetting = dtObj.PK_CompanySetting).Select(Function(t) t).FirstOrDefault()

        If oaObj IsNot Nothing Then
            Context.Delete(oaObj)
        End If
    End Sub

    ''' <summary>
    ''' Save all pending changes to database
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(Of CompanySetting, CompanySettingDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ' Converts CompanySetting business object to CompanySettingDto instance 
    Public Shared Function GetDto(oaObj As CompanySetting) As CompanySettingDto
        Dim dtObj As CompanySettingDto = Nothing
        If oaObj Is Nothing Then
            Return Nothing
        End If

        dtObj = New CompanySettingDto() With
        {
            .PK_CompanySetting = oaObj.PK_CompanySetting,
            .FK_Company = oaObj.FK_Company,
            .EnforceVersion = oaObj.EnforceVersion
        }

        Return dtObj
    End Function

    Public Shared Function GetDtos(oaObjects As IQueryable(Of CompanySetting)) As IList(Of CompanySettingDto)
        Dim list As IList(Of CompanySettingDto) = New List(Of CompanySettingDto)()
        ' Enumerating the IQueryable runs the database query at this point.
        For Each item As CompanySetting In oaObjects
            list.Add(GetDto(item))
        Next

        Return list
    End Function

    ' Disposes the underlying data context, if valid
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' If Context was never read, no model was created and there is nothing to dispose.
            If context_ IsNot Nothing Then
                context_.Dispose()
            End If
        Catch ex As Exception
            ' intentionally ignore exceptions here
        End Try
    End Sub
End Class
