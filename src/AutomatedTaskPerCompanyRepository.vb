' Maps automated-task-per-company rows between the data-access entity and its DTO, and runs reads
' and writes against a ContextManagerModel. Every instance method goes through the lazily built
' Context property, so they all share one context for the repository's lifetime. Queries filter
' GetAll with a caller's expression and convert the results through GetDto or GetCustomDto. Writes
' are staged on that context: Create adds, Update and UpdateDiff copy values onto a looked-up
' entity, and Delete removes. Only CreateMany and SaveChanges call the context's SaveChanges, and
' Dispose releases the context only if some call created it.
Imports SOLNEVAN.ContextManager.Services.DataAccess
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports System.Linq.Expressions

''' <summary>
''' Implements the generic repository with AutomatedTaskPerCompany as the stored type and the DTO as
''' the type handed out. FindCustom, Create, Update and UpdateDiff return entities rather than DTOs.
''' </summary>
Public Class AutomatedTaskPerCompanyRepository
  Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto)

  ''' <summary>
  ''' Stays Nothing until Context is first read, which is why Dispose checks it before releasing
  ''' anything.
  ''' </summary>
  Private context_ As ContextManagerModel
  Private _ConnectionString As String

  ''' <summary>
  ''' Only stores the connection string; no context is built until some method reads Context.
  ''' </summary>
  Public Sub New(ByVal ConnectionString As String)
    _ConnectionString = ConnectionString
  End Sub

  ''' <summary>
  ''' Creates the model on first access and returns the same instance afterwards, so entities added
  ''' or changed by one method are the ones a later SaveChanges call works on.
  ''' </summary>
  Protected ReadOnly Property Context() As ContextManagerModel
    Get
      If context_ Is Nothing Then
        context_ = New ContextManagerModel(_ConnectionString)
      End If

      Return context_
    End Get
  End Property

  ' Returns a single registry according to the expression provided
  Public Function FindSingle(ByVal expression As Expression(Of Func(Of AutomatedTaskPerCompany, Boolean))) As BusinessEntities.AutomatedTaskPerCompanyDto Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).FindSingle

    ' A null filter becomes an always-true one, so FindSingle(Nothing) returns the first row
    ' GetAll yields, or Nothing if there are none.
    If expression Is Nothing Then
      expression = Function(x) True
    End If
    ' FirstOrDefault gives Nothing when no row matches, and GetDto passes that through as a
    ' Nothing DTO.
    Dim oaObj = Context.GetAll(Of AutomatedTaskPerCompany).Where(expression).FirstOrDefault

    Return GetDto(oaObj)
  End Function

  ' Returns a  collection according to the expression provided
  Public Function Find(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskPerCompany, Boolean))) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto) Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).Find

    ' As in FindSingle, a null filter selects every row.
    If expression Is Nothing Then
      expression = Function(x) True
    End If
    Dim query = Context.GetAll(Of AutomatedTaskPerCompany).Where(expression)

    ' GetDtos enumerates the query, so it runs here and the list is fully built before it is
    ' returned.
    Return GetDtos(query)
  End Function

  Public Sub SetReadOnly()
    Try

    Catch ex As Exception

    End Try
  End Sub

  ' Returns a  collection according to the expression and records numbers provided
  Public Function FindCustom(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskPerCompany, Boolean)), ByVal records As Long) As System.Collections.Generic.IList(Of AutomatedTaskPerCompany) Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).FindCustom

    If expression Is Nothing Then
      expression = Function(x) True
    End If

    ' Take limits the result to at most records rows, and CInt throws OverflowException if records
    ' is outside the Int32 range. Unlike Find, the list holds the entities themselves, not DTOs.
    Dim query = Context.GetAll(Of AutomatedTaskPerCompany).Where(expression).Take(CInt(records))

    Return query.ToList

  End Function

  ''' <summary>
  ''' Shared, and it takes the context as an argument, so code in the same assembly can stage a new
  ''' entity on any ContextManagerModel. The key is copied from the DTO too, so the caller supplies
  ''' it. A null DTO returns Nothing without touching the context.
  ''' </summary>
  Friend Shared Function CreateInternal(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto, ByVal context As ContextManagerModel) As DataAccess.AutomatedTaskPerCompany
    If (dtObj Is Nothing) Then
      Return Nothing
    End If

    Dim oaObj As New DataAccess.AutomatedTaskPerCompany

    oaObj.PK_AutomatedTaskPerCompany = dtObj.PK_AutomatedTaskPerCompany
    oaObj.FK_AutomatedTaskCatalog = dtObj.FK_AutomatedTaskCatalog
    oaObj.FK_Company = dtObj.FK_Company
    oaObj.FK_AutomatedTaskScheduleType = dtObj.FK_AutomatedTaskScheduleType
    oaObj.CreatedDate = dtObj.CreatedDate
    oaObj.LastRunDate = dtObj.LastRunDate
    oaObj.IsRunning = dtObj.IsRunning
    oaObj.NextRunDate = dtObj.NextRunDate
    oaObj.StartInmediately = dtObj.StartInmediately
    oaObj.SettingsXml = dtObj.SettingsXml
    oaObj.ScheduleDefinitionXml = dtObj.ScheduleDefinitionXml
    oaObj.ScheduleDescription = dtObj.ScheduleDescription
    oaObj.LastExecutionResult = dtObj.LastExecutionResult
    oaObj.LastExecutionMessage = dtObj.LastExecutionMessage
    oaObj.NotificationSettingsXml = dtObj.NotificationSettingsXml
    oaObj.Active = dtObj.Active
    oaObj.LastExecutionWinServiceName = dtObj.LastExecutionWinServiceName
    oaObj.LastExecutionComputerName = dtObj.LastExecutionComputerName
    oaObj.TimeZoneDefinitionXml = dtObj.TimeZoneDefinitionXml
    oaObj.NextRunTimeZoneOffsets = dtObj.NextRunTimeZoneOffsets
    oaObj.LastExecutionTimeZoneOffsets = dtObj.LastExecutionTimeZoneOffsets

    ' Adds the entity to the context but does not save it, so a caller of Create needs SaveChanges
    ' afterwards.
    context.Add(oaObj)

    Return oaObj
  End Function

  ' Creates a object and inserts it on the DB.
  ' Returns the new created object.
  Public Function Create(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto) As DataAccess.AutomatedTaskPerCompany Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).Create
    Return CreateInternal(dtObj, Context)
  End Function

  ' Receives a collection of objects and inserts them into the DB
  ' Returns a collection of the newly created objects
  Public Function CreateMany(ByVal entities As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto)) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto) Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).CreateMany
    ' Collects the entities in input order. A Nothing item in entities makes Create return
    ' Nothing, which is kept in this list and mapped to a Nothing DTO at the same position in the
    ' result.
    Dim newEntities As System.Collections.Generic.IList(Of AutomatedTaskPerCompany) = New List(Of AutomatedTaskPerCompany)()

    Try

      ' If entities itself is Nothing, the For Each throws inside the Try, so ClearChanges still
      ' runs before the exception leaves.
      For Each dtObj As BusinessEntities.AutomatedTaskPerCompanyDto In entities
        Dim newEntity = Me.Create(dtObj)
        newEntities.Add(newEntity)
      Next dtObj
      ' The items are saved together once all are created, so a failure stores none of them.
      ' ClearChanges drops what is still pending, and the exception is then rethrown.
      Context.SaveChanges()

    Catch ex As Exception
      Context.ClearChanges()
      Throw ex
    End Try

    ' The DTOs are built from the entities after SaveChanges, so they carry whatever values those
    ' entities hold once saved.
    Return GetDtos(newEntities.AsQueryable)

  End Function

  ''' <summary>
  ''' Copies every field except the key, which is used only to find the row. Returns Nothing for a
  ''' null DTO or when no row has that key, and adds no new row in that case; nothing is saved here.
  ''' </summary>
  Friend Shared Function UpdateInternal(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto, ByVal context As ContextManagerModel) As DataAccess.AutomatedTaskPerCompany
    If (dtObj Is Nothing) Then
      Return Nothing
    End If

    Dim oaObj = context.GetAll(Of AutomatedTaskPerCompany).Where(Function(t) t.PK_AutomatedTaskPerCompany = dtObj.PK_AutomatedTaskPerCompany).FirstOrDefault


    If (oaObj Is Nothing) Then
      Return Nothing
    End If

    oaObj.FK_AutomatedTaskCatalog = dtObj.FK_AutomatedTaskCatalog
    oaObj.FK_Company = dtObj.FK_Company
    oaObj.FK_AutomatedTaskScheduleType = dtObj.FK_AutomatedTaskScheduleType
    oaObj.CreatedDate = dtObj.CreatedDate
    oaObj.LastRunDate = dtObj.LastRunDate
    oaObj.IsRunning = dtObj.IsRunning
    oaObj.NextRunDate = dtObj.NextRunDate
    oaObj.StartInmediately = dtObj.StartInmediately
    oaObj.SettingsXml = dtObj.SettingsXml
    oaObj.ScheduleDefinitionXml = dtObj.ScheduleDefinitionXml
    oaObj.ScheduleDescription = dtObj.ScheduleDescription
    oaObj.LastExecutionResult = dtObj.LastExecutionResult
    oaObj.LastExecutionMessage = dtObj.LastExecutionMessage
    oaObj.NotificationSettingsXml = dtObj.NotificationSettingsXml
    oaObj.Active = dtObj.Active
    oaObj.LastExecutionWinServiceName = dtObj.LastExecutionWinServiceName
    oaObj.LastExecutionComputerName = dtObj.LastExecutionComputerName
    oaObj.TimeZoneDefinitionXml = dtObj.TimeZoneDefinitionXml
    oaObj.NextRunTimeZoneOffsets = dtObj.NextRunTimeZoneOffsets
    oaObj.LastExecutionTimeZoneOffsets = dtObj.LastExecutionTimeZoneOffsets

    Return oaObj
  End Function

  ''' <summary>
  ''' Uses the same lookup and returns Nothing in the same cases as UpdateInternal. Each field is
  ''' assigned only when its value differs, so unchanged fields are never written.
  ''' </summary>
  Friend Shared Function UpdateInternalDiff(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto, ByVal context As ContextManagerModel) As DataAccess.AutomatedTaskPerCompany
    If (dtObj Is Nothing) Then
      Return Nothing
    End If

    Dim oaObj = context.GetAll(Of AutomatedTaskPerCompany).Where(Function(t) t.PK_AutomatedTaskPerCompany = dtObj.PK_AutomatedTaskPerCompany).FirstOrDefault

    If (oaObj Is Nothing) Then
      Return Nothing
    End If

    If (oaObj.FK_AutomatedTaskCatalog <> dtObj.FK_AutomatedTaskCatalog) Then oaObj.FK_AutomatedTaskCatalog = dtObj.FK_AutomatedTaskCatalog
    If (oaObj.FK_Company <> dtObj.FK_Company) Then oaObj.FK_Company = dtObj.FK_Company
    If (oaObj.FK_AutomatedTaskScheduleType <> dtObj.FK_AutomatedTaskScheduleType) Then oaObj.FK_AutomatedTaskScheduleType = dtObj.FK_AutomatedTaskScheduleType
    If (oaObj.CreatedDate <> dtObj.CreatedDate) Then oaObj.CreatedDate = dtObj.CreatedDate
    ' Nullable.Equals is used for the nullable dates and Active because VB's <> with a Nothing
    ' operand yields Nothing, which If treats as False. With Nullable.Equals, a change such as
    ' LastRunDate going from Nothing to a run time is still detected and assigned.
    If Not Nullable.Equals(oaObj.LastRunDate, dtObj.LastRunDate) Then oaObj.LastRunDate = dtObj.LastRunDate
    If (oaObj.IsRunning <> dtObj.IsRunning) Then oaObj.IsRunning = dtObj.IsRunning
    If Not Nullable.Equals(oaObj.NextRunDate, dtObj.NextRunDate) Then oaObj.NextRunDate = dtObj.NextRunDate
    If (oaObj.StartInmediately <> dtObj.StartInmediately) Then oaObj.StartInmediately = dtObj.StartInmediately
    ' String fields use VB's string comparison, which treats Nothing and an empty string as equal.
    ' So a DTO holding "" does not overwrite a Nothing column, and a Nothing in the DTO does not
    ' overwrite an empty one.
    If (oaObj.SettingsXml <> dtObj.SettingsXml) Then oaObj.SettingsXml = dtObj.SettingsXml
    If (oaObj.ScheduleDefinitionXml <> dtObj.ScheduleDefinitionXml) Then oaObj.ScheduleDefinitionXml = dtObj.ScheduleDefinitionXml
    If (oaObj.ScheduleDescription <> dtObj.ScheduleDescription) Then oaObj.ScheduleDescription = dtObj.ScheduleDescription
    If (oaObj.LastExecutionResult <> dtObj.LastExecutionResult) Then oaObj.LastExecutionResult = dtObj.LastExecutionResult
    If (oaObj.LastExecutionMessage <> dtObj.LastExecutionMessage) Then oaObj.LastExecutionMessage = dtObj.LastExecutionMessage
    If (oaObj.NotificationSettingsXml <> dtObj.NotificationSettingsXml) Then oaObj.NotificationSettingsXml = dtObj.NotificationSettingsXml
    If Not Nullable.Equals(oaObj.Active, dtObj.Active) Then oaObj.Active = dtObj.Active
    If (oaObj.LastExecutionWinServiceName <> dtObj.LastExecutionWinServiceName) Then oaObj.LastExecutionWinServiceName = dtObj.LastExecutionWinServiceName
    If (oaObj.LastExecutionComputerName <> dtObj.LastExecutionComputerName) Then oaObj.LastExecutionComputerName = dtObj.LastExecutionComputerName
    If (oaObj.TimeZoneDefinitionXml <> dtObj.TimeZoneDefinitionXml) Then oaObj.TimeZoneDefinitionXml = dtObj.TimeZoneDefinitionXml
    If (oaObj.NextRunTimeZoneOffsets <> dtObj.NextRunTimeZoneOffsets) Then oaObj.NextRunTimeZoneOffsets = dtObj.NextRunTimeZoneOffsets
    If (oaObj.LastExecutionTimeZoneOffsets <> dtObj.LastExecutionTimeZoneOffsets) Then oaObj.LastExecutionTimeZoneOffsets = dtObj.LastExecutionTimeZoneOffsets

    Return oaObj
  End Function

  ' Updates the specified object
  ' Returns the updated object
  Public Function Update(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto) As DataAccess.AutomatedTaskPerCompany Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).Update
    ' Changes are applied only to the tracked entity; call SaveChanges to store them. Nothing is
    ' returned when the key isn't found.
    Return UpdateInternal(dtObj, Context)
  End Function

  ' Updates the specified object only if its values have changed
  ' Returns the updated object
  Public Function UpdateDiff(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto) As DataAccess.AutomatedTaskPerCompany Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).UpdateDiff
    ' Same result and Nothing cases as Update; only the fields that differ are assigned.
    Return UpdateInternalDiff(dtObj, Context)
  End Function

  ''' <summary>
  ''' Returns quietly for a null DTO or an unknown key. Otherwise the entity is passed to the
  ''' context's Delete, and no SaveChanges call follows here.
  ''' </summary>
  Public Sub Delete(ByVal dtObj As BusinessEntities.AutomatedTaskPerCompanyDto) Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).Delete
    If (dtObj Is Nothing) Then
      Exit Sub
    End If

    Dim oaObj = Context.GetAll(Of AutomatedTaskPerCompany).Where(Function(t) t.PK_AutomatedTaskPerCompany = dtObj.PK_AutomatedTaskPerCompany).FirstOrDefault


    If (oaObj Is Nothing) Then
      Exit Sub
    End If

    Context.Delete(oaObj)

  End Sub

  Public Sub SaveChanges() Implements IRepository(Of DataAccess.AutomatedTaskPerCompany, BusinessEntities.AutomatedTaskPerCompanyDto).SaveChanges
    Context.SaveChanges()
  End Sub

  ''' <summary>
  ''' A field-for-field copy that includes the key; the name fields from related rows are left to
  ''' GetCustomDto.
  ''' </summary>
  Public Shared Function GetDto(ByVal oaObj As DataAccess.AutomatedTaskPerCompany) As BusinessEntities.AutomatedTaskPerCompanyDto
    If (oaObj Is Nothing) Then
      Return Nothing
    End If

    Dim dtObj As New BusinessEntities.AutomatedTaskPerCompanyDto
    dtObj.PK_AutomatedTaskPerCompany = oaObj.PK_AutomatedTaskPerCompany
    dtObj.FK_AutomatedTaskCatalog = oaObj.FK_AutomatedTaskCatalog
    dtObj.FK_Company = oaObj.FK_Company
    dtObj.FK_AutomatedTaskScheduleType = oaObj.FK_AutomatedTaskScheduleType
    dtObj.CreatedDate = oaObj.CreatedDate
    dtObj.LastRunDate = oaObj.LastRunDate
    dtObj.IsRunning = oaObj.IsRunning
    dtObj.NextRunDate = oaObj.NextRunDate
    dtObj.StartInmediately = oaObj.StartInmediately
    dtObj.SettingsXml = oaObj.SettingsXml
    dtObj.ScheduleDefinitionXml = oaObj.ScheduleDefinitionXml
    dtObj.ScheduleDescription = oaObj.ScheduleDescription
    dtObj.LastExecutionResult = oaObj.LastExecutionResult
    dtObj.LastExecutionMessage = oaObj.LastExecutionMessage
    dtObj.NotificationSettingsXml = oaObj.NotificationSettingsXml
    dtObj.Active = oaObj.Active
    dtObj.LastExecutionWinServiceName = oaObj.LastExecutionWinServiceName
    dtObj.LastExecutionComputerName = oaObj.LastExecutionComputerName
    dtObj.TimeZoneDefinitionXml = oaObj.TimeZoneDefinitionXml
    dtObj.NextRunTimeZoneOffsets = oaObj.NextRunTimeZoneOffsets
    dtObj.LastExecutionTimeZoneOffsets = oaObj.LastExecutionTimeZoneOffsets

    Return dtObj
  End Function

  ''' <summary>
  ''' Enumerating the queryable runs the query. Each row goes through GetDto, so the output has one
  ''' DTO per row in query order.
  ''' </summary>
  Public Shared Function GetDtos(ByVal oaObjects As IQueryable(Of DataAccess.AutomatedTaskPerCompany)) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto)
    Dim dataTransferObjects As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto) = New List(Of BusinessEntities.AutomatedTaskPerCompanyDto)

    For Each taskPerCompany In oaObjects
      dataTransferObjects.Add(GetDto(taskPerCompany))
    Next taskPerCompany

    Return dataTransferObjects
  End Function

#Region "IDisposable Support"

  Public Sub Dispose() Implements IDisposable.Dispose
    Try

      ' context_ is still Nothing if no method ever read Context, and in that case there is
      ' nothing to release.
      If Not context_ Is Nothing Then
        context_.Dispose()
      End If

    Catch ex As Exception

    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Builds one predicate from the search parameters, starting from always-true and ANDing one
  ''' clause per recognised MemberName whose SearchType is Equals; other names or search types add
  ''' nothing. For example, FK_Company with value 5 and Active with value "true" select rows where
  ''' FK_Company = 5 and Active is set and True.
  ''' </summary>
  Public Function SearchAutomatedTaskPerCompany(ByVal expression As FindExpression) As System.Collections.Generic.List(Of BusinessEntities.AutomatedTaskPerCompanyDto)
    Try

      Dim pred = PredicateBuilder.True(Of DataAccess.AutomatedTaskPerCompany)()

      For Each searchParam In expression.SearchParameters
        Select Case searchParam.MemberName
          Case "PK_AutomatedTaskPerCompany"
            If searchParam.SearchType = BusinessEntities.SearchCriteria.SearchTypeConstant.Equals Then
              pred = pred.And(Function(c) c.PK_AutomatedTaskPerCompany = CType(searchParam.Value, Long))
            End If
          Case "FK_Company"
            If searchParam.SearchType = BusinessEntities.SearchCriteria.SearchTypeConstant.Equals Then
              pred = pred.And(Function(c) c.FK_Company = CType(searchParam.Value, Long))
            End If
          Case "ClassName"
            If searchParam.SearchType = BusinessEntities.SearchCriteria.SearchTypeConstant.Equals Then
              ' ClassName and BillingNumber compare upper-cased values on both sides, making these
              ' matches case-insensitive, and both reach through related catalog or company rows.
              pred = pred.And(Function(c) c.AutomatedTaskCatalog.ClassName.ToUpper = searchParam.Value.ToUpper)
            End If
          Case "FK_AutomatedTaskCatalog"
            If searchParam.SearchType = BusinessEntities.SearchCriteria.SearchTypeConstant.Equals Then
              pred = pred.And(Function(c) c.FK_AutomatedTaskCatalog = CType(searchParam.Value, Long))
            End If
          Case "Active"
            If searchParam.SearchType = BusinessEntities.SearchCriteria.SearchTypeConstant.Equals Then
              ' Rows with Active unset never match, whichever Boolean is asked for.
              pred = pred.And(Function(c) c.Active IsNot Nothing AndAlso c.Active.Value = Convert.ToBoolean(searchParam.Value))
            End If
          Case "BillingNumber"
            If searchParam.SearchType = BusinessEntities.SearchCriteria.SearchTypeConstant.Equals Then
              ' Rows whose company billing identifier is Nothing or empty are excluded before the
              ' comparison.
              pred = pred.And(Function(c) Not String.IsNullOrEmpty(c.Company.BillingIdentifier) AndAlso c.Company.BillingIdentifier.ToUpper = searchParam.Value.ToUpper)
            End If
        End Select
      Next searchParam

      ' The predicate goes through FindCustom, so at most expression.Records rows come back. They
      ' are then mapped with the extended DTO fields.
      Dim query As List(Of DataAccess.AutomatedTaskPerCompany) = FindCustom(pred, expression.Records)
      Return GetCustomDtos(query.AsQueryable)
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Public Function GetAutomatedTaskStatus(ByVal pTaskId As Long) As AutomatedTaskPerCompanyStatus
    Dim status As AutomatedTaskPerCompanyStatus = Nothing
    Try
      ' Projects only IsRunning and LastRunDate into the status object. FirstOrDefault gives
      ' Nothing when no task has pTaskId.
      status = Context.GetAll(Of AutomatedTaskPerCompany).Where(Function(p) p.PK_AutomatedTaskPerCompany = pTaskId).Select(Function(p) New AutomatedTaskPerCompanyStatus() With {.IsRunning = p.IsRunning, .LastRunDate = p.LastRunDate}).FirstOrDefault
    Catch ex As Exception
      Throw
    End Try
    Return status
  End Function

  ''' <summary>
  ''' Filters the same way as FindSingle, including the always-true default, but the DTO also
  ''' carries names from related rows.
  ''' </summary>
  Public Function FindSingleWithExtendedDto(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskPerCompany, Boolean))) As BusinessEntities.AutomatedTaskPerCompanyDto
    If expression Is Nothing Then
      expression = Function(x) True
    End If
    Dim oaObj = Context.GetAll(Of AutomatedTaskPerCompany).Where(expression).FirstOrDefault

    Return GetCustomDto(oaObj)

  End Function

  ''' <summary>
  ''' Like Find, but each DTO gets the extended fields through GetCustomDtos.
  ''' </summary>
  Public Function FindWithExtendedDto(ByVal expression As System.Linq.Expressions.Expression(Of System.Func(Of AutomatedTaskPerCompany, Boolean))) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto)

    If expression Is Nothing Then
      expression = Function(x) True
    End If

    Dim query = Context.GetAll(Of AutomatedTaskPerCompany).Where(expression)

    Return GetCustomDtos(query)

  End Function

#Region "Extended Dtos"
  Public Shared Function GetCustomDtos(ByVal oaObjects As IQueryable(Of DataAccess.AutomatedTaskPerCompany)) As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto)
    Dim dataTransferObjects As System.Collections.Generic.IList(Of BusinessEntities.AutomatedTaskPerCompanyDto) = New List(Of BusinessEntities.AutomatedTaskPerCompanyDto)

    For Each taskPerCompany In oaObjects
      dataTransferObjects.Add(GetCustomDto(taskPerCompany))
    Next taskPerCompany

    Return dataTransferObjects
  End Function
  Public Shared Function GetCustomDto(ByVal oaObj As DataAccess.AutomatedTaskPerCompany) As BusinessEntities.AutomatedTaskPerCompanyDto
    If (oaObj Is Nothing) Then
      Return Nothing
    End If

    ' Starts from the plain copy and then reads Company, AutomatedTaskCatalog and
    ' AutomatedTaskScheduleType, so those related entities must be reachable from oaObj for this
    ' to succeed.
    Dim dtObj = GetDto(oaObj)

    dtObj.CompanyName = oaObj.Company.Name
    dtObj.TaskName = oaObj.AutomatedTaskCatalog.TaskName
    dtObj.ScheduleTypeName = oaObj.AutomatedTaskScheduleType.ScheduleTypeName
    dtObj.ScheduleTypeClassName = oaObj.AutomatedTaskScheduleType.ClassName
    dtObj.ScheduleTypeAssemblyName = oaObj.AutomatedTaskScheduleType.AssemblyName

    Return dtObj
  End Function
#End Region

End Class
