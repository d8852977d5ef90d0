''' <summary>
''' What the tests share: a database of their own for each test, saving through a repository, and
''' the round trip of one record that every record-keeping job must survive.
''' </summary>
Friend Module TestData

    Public Function NewDb() As String
        Return "Data Source=test-" & Guid.NewGuid().ToString()
    End Function

    ''' <summary>Every property of an object as text, so that two records compare field by field.</summary>
    Public Function Fields(o As Object) As String
        If o Is Nothing Then Return Nothing
        Return String.Join("|", o.GetType().GetProperties().Select(Function(p) p.Name & "=" & Show(p.GetValue(o))))
    End Function

    Private Function Show(value As Object) As String
        Dim bytes = TryCast(value, Byte())
        If bytes IsNot Nothing Then Return BitConverter.ToString(bytes)
        Return If(value Is Nothing, "Nothing", value.ToString())
    End Function

    Public Function Search(records As Long, ParamArray criteria As SearchCriteria()) As FindExpression
        Return New FindExpression With {.Records = records, .SearchParameters = criteria.ToList()}
    End Function

    Public Function Criteria(memberName As String, searchType As SearchCriteria.SearchTypeConstant, value As String) As SearchCriteria
        Return New SearchCriteria With {.MemberName = memberName, .SearchType = searchType, .Value = value}
    End Function

    ''' <summary>Two companies with a task each, on a catalog entry of their own and one schedule type.</summary>
    Public Sub SaveTasks(db As String)
        Save(New CompanyRepository(db),
             New CompanyDto With {.PK_Company = 11, .Name = "Acme", .BillingIdentifier = "ACME-1", .Active = True},
             New CompanyDto With {.PK_Company = 12, .Name = "Beta", .BillingIdentifier = Nothing, .Active = True})
        Save(New AutomatedTaskCatalogRepository(db),
             New AutomatedTaskCatalogDto With {.PK_AutomatedTaskCatalog = 1, .TaskName = "Backup", .ClassName = "Tasks.Backup"},
             New AutomatedTaskCatalogDto With {.PK_AutomatedTaskCatalog = 2, .TaskName = "Cleanup", .ClassName = "Tasks.Cleanup"})
        Save(New AutomatedTaskScheduleTypeRepository(db),
             New AutomatedTaskScheduleTypeDto With {.PK_AutomatedTaskScheduleType = 1, .ScheduleTypeName = "Daily", .ClassName = "Schedules.Daily", .AssemblyName = "Schedules"})
        Save(New AutomatedTaskPerCompanyRepository(db),
             New AutomatedTaskPerCompanyDto With {.PK_AutomatedTaskPerCompany = 1, .FK_Company = 11, .FK_AutomatedTaskCatalog = 1, .FK_AutomatedTaskScheduleType = 1, .Active = True, .IsRunning = True, .LastRunDate = New Date(2026, 5, 6)},
             New AutomatedTaskPerCompanyDto With {.PK_AutomatedTaskPerCompany = 2, .FK_Company = 12, .FK_AutomatedTaskCatalog = 2, .FK_AutomatedTaskScheduleType = 1, .Active = Nothing})
    End Sub

    Public Sub Save(Of TEntity, TDto)(repository As IRepository(Of TEntity, TDto), ParamArray dtos As TDto())
        Using repository
            For Each dto In dtos
                repository.Create(dto)
            Next
            repository.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Creates the record and saves it, reads it back through another repository, changes it with
    ''' UpdateDiff, then deletes it, checking each step through a repository of its own.
    ''' </summary>
    Public Sub Keeps(Of TEntity, TDto)(open As Func(Of String, IRepository(Of TEntity, TDto)), dto As TDto, edit As Action(Of TDto))
        Dim db = NewDb()
        Dim key = GetType(TDto).GetProperties().First(Function(p) p.Name.StartsWith("PK_"))
        Dim row = Expression.Parameter(GetType(TEntity))
        Dim byKey = Expression.Lambda(Of Func(Of TEntity, Boolean))(Expression.Equal(Expression.Property(row, key.Name), Expression.Constant(key.GetValue(dto))), row)

        Save(open(db), dto)
        Using other = open(db)
            Assert.Equal(Fields(dto), Fields(other.FindSingle(byKey)))
            Assert.Equal(Fields(dto), Fields(other.Find(Nothing).Single()))
        End Using

        Dim before = Fields(dto)
        edit(dto)
        Assert.NotEqual(before, Fields(dto))
        Using repository = open(db)
            Assert.NotNull(repository.UpdateDiff(dto))
            repository.SaveChanges()
        End Using
        Using other = open(db)
            Assert.Equal(Fields(dto), Fields(other.FindSingle(byKey)))
        End Using

        Using repository = open(db)
            repository.Delete(dto)
            repository.SaveChanges()
        End Using
        Using other = open(db)
            Assert.Null(other.FindSingle(byKey))
            Assert.Empty(other.Find(Nothing))
        End Using
    End Sub

End Module
