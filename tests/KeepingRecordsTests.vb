''' <summary>Each repository keeps its records.</summary>
Public Class KeepingRecordsTests

    ''' <summary>
    ''' Day carries hours, minutes and seconds, so any comparison of stored dates also covers the
    ''' time of day. The other dates in these tests are offsets from it.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 4, 5, 6, 7)

    <Fact>
    Public Sub ApplicationVersionFileRepository_KeepsRecords()
        ' Each test hands Keeps three things: a function that opens the repository on a database,
        ' a record with its columns filled, and one change to make to that record. This record has
        ' non-empty content and IsZipped set to True, both unlike their defaults.
        Keeps(Function(db) New ApplicationVersionFileRepository(db),
              New ApplicationVersionFileDto With {.PK_ApplicationVersionFile = 7, .FK_ApplicationVersion = 2, .FileName = "app.dll", .FileContent = {1, 2, 3}, .IsZipped = True, .Active = True},
              Sub(d) d.FileName = "app2.dll")
    End Sub

    <Fact>
    Public Sub ApplicationVersionReleaseNoteRepository_KeepsRecords()
        ' The created, modified and completed dates are each a day apart, so a value written into
        ' a neighbouring date column would differ.
        Keeps(Function(db) New ApplicationVersionReleaseNoteRepository(db),
              New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 7, .WorkItemID = 101, .URL = "http://work/101", .Name = "Fix login", .Description = "Login fails",
                  .Type = "Bug", .CreatedDate = Day, .LastModifiedDate = Day.AddDays(1), .CompletedDate = Day.AddDays(2), .ReleaseNote = "Login works", .AssignedTo = "ana",
                  .Severity = "High", .ReportedBy = "bob", .QAAssigned = "carl", .Version = "1.2"},
              Sub(d) d.Severity = "Low")
    End Sub

    <Fact>
    Public Sub ApplicationVersionRepository_KeepsRecords()
        ' The change moves PublishDate by three days, so the update is exercised on a date column.
        Keeps(Function(db) New ApplicationVersionRepository(db),
              New ApplicationVersionDto With {.PK_ApplicationVersion = 7, .FK_Application = 2, .Version = "1.2", .IsCurrent = True, .PublishDate = Day, .Active = True},
              Sub(d) d.PublishDate = Day.AddDays(3))
    End Sub

    <Fact>
    Public Sub AutomatedTaskCatalogRepository_KeepsRecords()
        ' ClassName differs from SettingClassName and AssemblyName from SettingAssemblyName, so a
        ' mixed-up pair of columns would not match.
        Keeps(Function(db) New AutomatedTaskCatalogRepository(db),
              New AutomatedTaskCatalogDto With {.PK_AutomatedTaskCatalog = 7, .TaskName = "Backup", .ClassName = "Tasks.Backup", .AssemblyName = "Tasks",
                  .SettingClassName = "Tasks.BackupSettings", .SettingAssemblyName = "Tasks.Settings", .CreatedDate = Day, .Active = True},
              Sub(d) d.ClassName = "Tasks.FullBackup")
    End Sub

    <Fact>
    Public Sub AutomatedTaskExecutionLogRepository_KeepsRecords()
        ' A log entry for task 2. The change rewrites only Message and leaves Title and the other
        ' texts as they were.
        Keeps(Function(db) New AutomatedTaskExecutionLogRepository(db),
              New AutomatedTaskExecutionLogDto With {.PK_AutomatedTaskExecutionLog = 7, .FK_AutomatedTaskPerCompany = 2, .EntryDate = Day, .TaskName = "Backup", .CompanyName = "Acme",
                  .EntryType = "Error", .Title = "Failed", .Message = "Disk full", .WinServiceName = "TaskService", .ComputerName = "host1"},
              Sub(d) d.Message = "Disk is full")
    End Sub

    <Fact>
    Public Sub AutomatedTaskMaintenanceWindowRepository_KeepsRecords()
        ' The window ends after it starts. The change moves the end from two to five hours after
        ' Day, which keeps that order.
        Keeps(Function(db) New AutomatedTaskMaintenanceWindowRepository(db),
              New AutomatedTaskMaintenanceWindowDto With {.PK_AutomatedTaskMaintenanceWindow = 7, .CreatedDate = Day, .Reason = "Upgrade", .CreatedBy = "ana",
                  .StartingDateTime = Day.AddHours(1), .EndingDateTime = Day.AddHours(2)},
              Sub(d) d.EndingDateTime = Day.AddHours(5))
    End Sub

    <Fact>
    Public Sub AutomatedTaskPerCompanyRepository_KeepsRecords()
        ' NextRunDate starts with a value and the change sets it to Nothing, so clearing a date is
        ' exercised along with the many filled text and flag columns.
        Keeps(Function(db) New AutomatedTaskPerCompanyRepository(db),
              New AutomatedTaskPerCompanyDto With {.PK_AutomatedTaskPerCompany = 7, .FK_AutomatedTaskCatalog = 2, .FK_Company = 3, .FK_AutomatedTaskScheduleType = 4,
                  .CreatedDate = Day, .LastRunDate = Day.AddDays(1), .IsRunning = True, .NextRunDate = Day.AddDays(2), .StartInmediately = True, .SettingsXml = "<s/>",
                  .ScheduleDefinitionXml = "<d/>", .ScheduleDescription = "Daily", .LastExecutionResult = "OK", .LastExecutionMessage = "Done", .NotificationSettingsXml = "<n/>",
                  .Active = True, .LastExecutionWinServiceName = "TaskService", .LastExecutionComputerName = "host1", .TimeZoneDefinitionXml = "<tz/>",
                  .NextRunTimeZoneOffsets = "+1", .LastExecutionTimeZoneOffsets = "+2"},
              Sub(d) d.NextRunDate = Nothing)
    End Sub

    <Fact>
    Public Sub AutomatedTaskScheduleTypeRepository_KeepsRecords()
        ' A schedule type row carries only a name plus class and assembly names; the change edits
        ' the name alone.
        Keeps(Function(db) New AutomatedTaskScheduleTypeRepository(db),
              New AutomatedTaskScheduleTypeDto With {.PK_AutomatedTaskScheduleType = 7, .ScheduleTypeName = "Daily", .ClassName = "Schedules.Daily", .AssemblyName = "Schedules"},
              Sub(d) d.ScheduleTypeName = "Every day")
    End Sub

    <Fact>
    Public Sub BackDoorRepository_KeepsRecords()
        ' The change replaces only the password and leaves the user name as stored.
        Keeps(Function(db) New BackDoorRepository(db),
              New BackDoorDto With {.PK_BackDoor = 7, .UserName = "admin", .Password = "secret"},
              Sub(d) d.Password = "other")
    End Sub

    <Fact>
    Public Sub CompanyPIIDatumRepository_KeepsRecords()
        ' A row naming one table and column for company 2. The change switches the column within
        ' the same table.
        Keeps(Function(db) New CompanyPIIDatumRepository(db),
              New CompanyPIIDatumDto With {.PK_CompanyPIIData = 7, .FK_Company = 2, .PIITable = "Employee", .PIIColumn = "TaxNumber"},
              Sub(d) d.PIIColumn = "Email")
    End Sub

    <Fact>
    Public Sub CompanyRepository_KeepsRecords()
        ' FK_ApplicationVersion is filled here, so a company is also exercised with its version
        ' link set and not Nothing.
        Keeps(Function(db) New CompanyRepository(db),
              New CompanyDto With {.PK_Company = 7, .FK_ApplicationVersion = 2, .Name = "Acme", .BillingIdentifier = "ACME-1", .Active = True, .AesHash = "hash", .MasterKey = "key"},
              Sub(d) d.Name = "Acme Ltd")
    End Sub

    <Fact>
    Public Sub CompanySettingRepository_KeepsRecords()
        ' EnforceVersion starts True and the change sets it to False, the default value of
        ' Boolean.
        Keeps(Function(db) New CompanySettingRepository(db),
              New CompanySettingDto With {.PK_CompanySetting = 7, .FK_Company = 2, .EnforceVersion = True},
              Sub(d) d.EnforceVersion = False)

        ' A batch whose later item fails to save leaves nothing stored.
        Dim batchDb = NewDb()
        ' The items get keys 1, 2 and 1, so the third repeats the first. CreateMany throws, and a
        ' new repository then finds no setting at all, not even keys 1 and 2.
        Using settings As New CompanySettingRepository(batchDb)
            Dim items = {1L, 2L, 1L}.Select(Function(k) New CompanySettingDto With {.PK_CompanySetting = k, .FK_Company = 2}).ToList()
            Assert.Throws(Of Telerik.OpenAccess.OpenAccessException)(Function() settings.CreateMany(items))
        End Using
        Using settings As New CompanySettingRepository(batchDb)
            Assert.Empty(settings.Find(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationServiceRepository_KeepsRecords()
        Keeps(Function(db) New ConfigurationServiceRepository(db),
              New ConfigurationServiceDto With {.PK_ConfigurationService = 7, .Name = "Timeout", .Value = "30", .Description = "Seconds"},
              Sub(d) d.Value = "60")
    End Sub

    <Fact>
    Public Sub DataBaseProviderRepository_KeepsRecords()
        Keeps(Function(db) New DataBaseProviderRepository(db),
              New DataBaseProviderDto With {.PK_DataBaseProvider = 7, .Name = "SqlServer", .Description = "SQL Server"},
              Sub(d) d.Description = "Microsoft SQL Server")
    End Sub

    <Fact>
    Public Sub DataServerRepository_KeepsRecords()
        ' The five pool numbers are 1 to 5, each distinct, so a value saved into the wrong pool
        ' column would differ. The change moves only ConnectionPoolMaxIdle.
        Keeps(Function(db) New DataServerRepository(db),
              New DataServerDto With {.PK_DataServer = 7, .FK_Company = 2, .ConnectionInfo = "Server=data01", .Active = True, .FK_DataBaseProvider = 3, .ReportingConnectionInfo = "Server=rep01",
                  .ConnectionPoolReserved = 1, .ConnectionPoolMinIdle = 2, .ConnectionPoolMaxIdle = 3, .ConnectionPoolMaxConnectionAge = 4, .ConnectionPoolActiveConnectionTimeout = 5},
              Sub(d) d.ConnectionPoolMaxIdle = 9)
    End Sub

    <Fact>
    Public Sub FrameworkSystemRepository_KeepsRecords()
        ' This record holds a single text column besides its key, changed here to another version
        ' string.
        Keeps(Function(db) New FrameworkSystemRepository(db),
              New FrameworkSystemDto With {.PK_FrameworkSystem = 7, .DBVersion = "5.1"},
              Sub(d) d.DBVersion = "5.2")
    End Sub

    <Fact>
    Public Sub ImageServerRepository_KeepsRecords()
        ' _Default starts True and the change clears it, so the flag is written from True to
        ' False.
        Keeps(Function(db) New ImageServerRepository(db),
              New ImageServerDto With {.PK_ImageServer = 7, .FK_Company = 2, .ConnectionInfo = "Server=img01", .Active = True, ._Default = True, .FK_DataBaseProvider = 3, .ReportingConnectionInfo = "Server=rep01",
                  .ConnectionPoolReserved = 1, .ConnectionPoolMinIdle = 2, .ConnectionPoolMaxIdle = 3, .ConnectionPoolMaxConnectionAge = 4, .ConnectionPoolActiveConnectionTimeout = 5},
              Sub(d) d._Default = False)
    End Sub

    <Fact>
    Public Sub InternetServerRepository_KeepsRecords()
        ' Unlike the data and image server records, this one sets no ReportingConnectionInfo.
        Keeps(Function(db) New InternetServerRepository(db),
              New InternetServerDto With {.PK_InternetServer = 7, .FK_Company = 2, .ConnectionInfo = "https://acme", .Active = True, .FK_DataBaseProvider = 3,
                  .ConnectionPoolReserved = 1, .ConnectionPoolMinIdle = 2, .ConnectionPoolMaxIdle = 3, .ConnectionPoolMaxConnectionAge = 4, .ConnectionPoolActiveConnectionTimeout = 5},
              Sub(d) d.ConnectionInfo = "https://acme.example")
    End Sub

End Class
