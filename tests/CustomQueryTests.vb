''' <summary>The custom queries, each on rows the test made.</summary>
Public Class CustomQueryTests

    ''' <summary>
    ''' Builds a file row that is not zipped and is active. Only the key, version, name and content
    ''' vary from call to call.
    ''' </summary>
    Private Shared Function File(key As Long, version As Long, name As String, content As Byte()) As ApplicationVersionFileDto
        Return New ApplicationVersionFileDto With {.PK_ApplicationVersionFile = key, .FK_ApplicationVersion = version, .FileName = name, .FileContent = content, .IsZipped = False, .Active = True}
    End Function

    ''' <summary>
    ''' Builds a version row. Active defaults to True, so a caller passes False only to make a row
    ''' that an active-only query has to drop.
    ''' </summary>
    Private Shared Function Version(key As Long, application As Long, name As String, published As Date, Optional active As Boolean = True) As ApplicationVersionDto
        Return New ApplicationVersionDto With {.PK_ApplicationVersion = key, .FK_Application = application, .Version = name, .PublishDate = published, .Active = active}
    End Function

    ''' <summary>
    ''' Stores four files on a new database and returns its connection string. Version 2 holds a.dll
    ''' (key 1) and b.dll (key 2), version 3 holds a.dll (key 3) and version 4 holds a.dll (key 4),
    ''' so one name recurs across versions.
    ''' </summary>
    Private Shared Function SaveFiles() As String
        Dim db = NewDb()
        Save(New ApplicationVersionFileRepository(db), File(1, 2, "a.dll", {1}), File(2, 2, "b.dll", {2}), File(3, 3, "a.dll", {3}), File(4, 4, "a.dll", {4}))
        Return db
    End Function

    <Fact>
    Public Sub GetCustomApplicationVersionFiles_GivesAVersionsFilesWithoutContent()
        ' Only keys 1 and 2 belong to version 2. Every stored file has content, yet each result
        ' here comes back without it, so this list query leaves out the byte column.
        Using files As New ApplicationVersionFileRepository(SaveFiles())
            Dim found = files.GetCustomApplicationVersionFiles(2)
            Assert.Equal({"a.dll", "b.dll"}, found.Select(Function(f) f.FileName).OrderBy(Function(n) n))
            Assert.All(found, Sub(f) Assert.Null(f.FileContent))
        End Using
    End Sub

    <Fact>
    Public Sub GetCustomApplicationVersionFile_GivesOneFileWithItsContent()
        Using files As New ApplicationVersionFileRepository(SaveFiles())
            ' File 3 is also the only file of version 3, so the same row is found whichever column
            ' the argument is matched to. Unlike the list query, this one returns the content.
            Dim found = files.GetCustomApplicationVersionFile(3)
            Assert.Equal(3L, found.FK_ApplicationVersion)
            Assert.Equal(New Byte() {3}, found.FileContent)
        End Using
    End Sub

    <Fact>
    Public Sub GetCurrentApplicationVersionFiles_KeepsTheHighestKeyOfEachName()
        Using files As New ApplicationVersionFileRepository(SaveFiles())
            ' For versions 2 and 3, a.dll occurs with keys 1 and 3 and b.dll with key 2. The
            ' highest key of each name is kept, giving a.dll=3 and b.dll=2. File 4 stays out
            ' because version 4 is not asked for.
            Dim found = files.GetCurrentApplicationVersionFiles(New List(Of Long) From {2, 3})
            Assert.Equal({"a.dll=3", "b.dll=2"}, found.Select(Function(f) f.FileName & "=" & f.PK_ApplicationVersionFile).OrderBy(Function(n) n))
            ' An empty version list yields an empty result rather than an error.
            Assert.Empty(files.GetCurrentApplicationVersionFiles(New List(Of Long)))
        End Using
    End Sub

    <Fact>
    Public Sub GetNextVersionsByPublishDate_GivesLaterVersionsUpToTheKeyOldestFirst()
        Dim db = NewDb()
        ' The four versions of application 1 are saved out of date order; by publish date they run
        ' keys 1, 3, 2, 4.
        Save(New ApplicationVersionRepository(db),
             Version(1, 1, "1.0", New Date(2026, 1, 1)), Version(2, 1, "1.2", New Date(2026, 3, 1)),
             Version(3, 1, "1.1", New Date(2026, 2, 1)), Version(4, 1, "1.3", New Date(2026, 4, 1)))
        Using versions As New ApplicationVersionRepository(db)
            ' Key 1 is published before the given day and drops out. Key 2 is published after key
            ' 3 and still comes back, while key 4 does not, so the bound of 3 acts on keys and not
            ' on key 3's publish date. The result is ordered by date, not by key.
            Assert.Equal({3L, 2L}, versions.GetNextVersionsByPublishDate(New Date(2026, 1, 15), 3).Select(Function(v) v.PK_ApplicationVersion))
        End Using
    End Sub

    <Fact>
    Public Sub GetApplicationVersionEntity_GivesAnApplicationsVersionsWithTheirApplication()
        Dim db = NewDb()
        ' Applications are added through the model itself, and SaveChanges makes them visible to
        ' the repository contexts opened later on the same database.
        Using model As New ContextManagerModel(db)
            model.Add(New Application With {.PK_Application = 1})
            model.Add(New Application With {.PK_Application = 2})
            model.SaveChanges()
        End Using
        Save(New ApplicationVersionRepository(db), Version(1, 1, "1.0", Date.Today), Version(2, 2, "2.0", Date.Today), Version(3, 1, "1.1", Date.Today))
        Using versions As New ApplicationVersionRepository(db)
            Dim found = versions.GetApplicationVersionEntity(1)
            ' Version 2 belongs to application 2 and is left out. Each result pairs a version with
            ' the application its FK_Application points to.
            Assert.Equal({"1.0", "1.1"}, found.Select(Function(e) e.ApplicationVersion.Version).OrderBy(Function(v) v))
            Assert.All(found, Sub(e) Assert.Equal(1L, e.Application.PK_Application))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationVersionRepository_GetApplicationVersions_NamesTheActiveVersions()
        Dim db = NewDb()
        ' Version 2 is inactive and version 3 has an empty name, so only 1.0 and 1.2 are named.
        Save(New ApplicationVersionRepository(db), Version(1, 1, "1.0", Date.Today), Version(2, 1, "1.1", Date.Today, False), Version(3, 1, "", Date.Today), Version(4, 1, "1.2", Date.Today))
        Using versions As New ApplicationVersionRepository(db)
            Assert.Equal({"1.0", "1.2"}, versions.GetApplicationVersions().OrderBy(Function(v) v))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationVersionReleaseNoteRepository_GetApplicationVersions_NamesTheVersionsWithNotes()
        Dim db = NewDb()
        ' Version 1.0 appears on two notes and one note has no version. The expected list names
        ' each version once and drops Nothing.
        Save(New ApplicationVersionReleaseNoteRepository(db),
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 1, .Version = "1.0"},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 2, .Version = "1.1"},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 3, .Version = "1.0"},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 4, .Version = Nothing})
        Using notes As New ApplicationVersionReleaseNoteRepository(db)
            Assert.Equal({"1.0", "1.1"}, notes.GetApplicationVersions().OrderBy(Function(v) v))
        End Using
    End Sub

    <Fact>
    Public Sub GetAutomatedTaskStatus_GivesWhetherATaskRunsAndWhenItLastRan()
        Dim db = NewDb()
        ' Both task tests read what SaveTasks stores on this database. Here task 1 is expected to
        ' be running, with a stored last run day.
        SaveTasks(db)
        Using tasks As New AutomatedTaskPerCompanyRepository(db)
            Dim status = tasks.GetAutomatedTaskStatus(1)
            Assert.True(status.IsRunning)
            Assert.Equal(New Date(2026, 5, 6), status.LastRunDate.Value)
        End Using
    End Sub

    <Fact>
    Public Sub FindWithExtendedDto_GivesTasksWithCompanyTaskAndScheduleNames()
        Dim db = NewDb()
        SaveTasks(db)
        Using tasks As New AutomatedTaskPerCompanyRepository(db)
            ' The extended record gathers names from the company, the task catalog entry and the
            ' schedule type that task 1 points to, including the schedule type's class and
            ' assembly names.
            Dim one = tasks.FindSingleWithExtendedDto(Function(t) t.PK_AutomatedTaskPerCompany = 1)
            Assert.Equal({"Acme", "Backup", "Daily", "Schedules.Daily", "Schedules"}, {one.CompanyName, one.TaskName, one.ScheduleTypeName, one.ScheduleTypeClassName, one.ScheduleTypeAssemblyName})
            ' A Nothing filter returns every task, here two, each with its own company and task
            ' name.
            Assert.Equal({"Acme Backup", "Beta Cleanup"}, tasks.FindWithExtendedDto(Nothing).Select(Function(t) t.CompanyName & " " & t.TaskName).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Public Sub GetAllImageServerEntity_GivesEveryImageServerWithItsCompany()
        Dim db = NewDb()
        Save(New CompanyRepository(db), New CompanyDto With {.PK_Company = 1, .Name = "Acme"}, New CompanyDto With {.PK_Company = 2, .Name = "Beta"})
        ' The keys are crossed, with server 1 belonging to company 2 and server 2 to company 1.
        ' Pairing rows by equal keys instead of by FK_Company would therefore give the wrong
        ' names.
        Save(New ImageServerRepository(db),
             New ImageServerDto With {.PK_ImageServer = 1, .FK_Company = 2, .ConnectionInfo = "img-beta"},
             New ImageServerDto With {.PK_ImageServer = 2, .FK_Company = 1, .ConnectionInfo = "img-acme"})
        Using images As New ImageServerRepository(db)
            Assert.Equal({"Acme img-acme", "Beta img-beta"}, images.GetAllImageServerEntity().Select(Function(e) e.Company.Name & " " & e.ImageServer.ConnectionInfo).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Public Sub GetConnectionContext_GivesACompanysServersAndEncryptedColumns()
        Dim db = NewDb()
        Save(New CompanyRepository(db), New CompanyDto With {.PK_Company = 1, .Name = "Acme", .BillingIdentifier = "ACME-1"}, New CompanyDto With {.PK_Company = 2, .Name = "Beta", .BillingIdentifier = "BETA-1"})
        Save(New DataServerRepository(db), New DataServerDto With {.PK_DataServer = 1, .FK_Company = 2, .ConnectionInfo = "data-beta"}, New DataServerDto With {.PK_DataServer = 2, .FK_Company = 1, .ConnectionInfo = "data-acme"})
        ' Acme has two image servers, of which key 2 is marked default. Beta's server is a default
        ' too, so a default picked without filtering by company could be the wrong one.
        Save(New ImageServerRepository(db),
             New ImageServerDto With {.PK_ImageServer = 1, .FK_Company = 1, .ConnectionInfo = "img-1"},
             New ImageServerDto With {.PK_ImageServer = 2, .FK_Company = 1, .ConnectionInfo = "img-2", ._Default = True},
             New ImageServerDto With {.PK_ImageServer = 3, .FK_Company = 2, .ConnectionInfo = "img-beta", ._Default = True})
        Save(New InternetServerRepository(db), New InternetServerDto With {.PK_InternetServer = 1, .FK_Company = 1, .ConnectionInfo = "web-acme"})
        ' Acme's rows are grouped by table: Employee collects TaxNumber (key 1) and then Email
        ' (key 3), and Customer holds Phone. Beta's Vendor row stays out.
        Save(New CompanyPIIDatumRepository(db),
             New CompanyPIIDatumDto With {.PK_CompanyPIIData = 1, .FK_Company = 1, .PIITable = "Employee", .PIIColumn = "TaxNumber"},
             New CompanyPIIDatumDto With {.PK_CompanyPIIData = 2, .FK_Company = 1, .PIITable = "Customer", .PIIColumn = "Phone"},
             New CompanyPIIDatumDto With {.PK_CompanyPIIData = 3, .FK_Company = 1, .PIITable = "Employee", .PIIColumn = "Email"},
             New CompanyPIIDatumDto With {.PK_CompanyPIIData = 4, .FK_Company = 2, .PIITable = "Vendor", .PIIColumn = "Iban"})
        Using connections As New ConnectionRepository(db)
            ' The company is found by BillingIdentifier. Its data server is key 2, the one whose
            ' FK_Company is 1, even though the keys differ.
            Dim found = connections.GetConnectionContext("ACME-1")
            Assert.Equal({"Acme", "data-acme", "img-2", "web-acme"}, {found.Company.Name, found.DataServer.ConnectionInfo, found.DefaultImageServer.ConnectionInfo, found.InternetServer.ConnectionInfo})
            Assert.Equal({"img-1", "img-2"}, found.ImageServers.Select(Function(s) s.ConnectionInfo).OrderBy(Function(s) s))
            Assert.Equal({"Customer: Phone", "Employee: TaxNumber,Email"}, found.EncryptedTables.Select(Function(t) t.Table & ": " & String.Join(",", t.Columns)).OrderBy(Function(s) s))
        End Using
    End Sub

    <Fact>
    Public Sub PredicateBuilder_ComposesAFilterForFind()
        Dim db = NewDb()
        Save(New CompanyRepository(db),
             New CompanyDto With {.PK_Company = 1, .Name = "Acme", .Active = True},
             New CompanyDto With {.PK_Company = 2, .Name = "Beta", .Active = False},
             New CompanyDto With {.PK_Company = 3, .Name = "Gamma", .Active = True})
        Using companies As New CompanyRepository(db)
            ' A False seed joined with Or matches either name. A True seed joined with And needs
            ' both conditions, which leaves only Gamma, active and not Acme. The seeds alone match
            ' none and all three.
            Dim either = PredicateBuilder.False(Of Company)().Or(Function(c) c.Name = "Acme").Or(Function(c) c.Name = "Beta")
            Assert.Equal({1L, 2L}, companies.Find(either).Select(Function(c) c.PK_Company).OrderBy(Function(k) k))
            Dim both = PredicateBuilder.True(Of Company)().And(Function(c) c.Active = True).And(Function(c) c.Name <> "Acme")
            Assert.Equal({3L}, companies.Find(both).Select(Function(c) c.PK_Company))
            Assert.Empty(companies.Find(PredicateBuilder.False(Of Company)()))
            Assert.Equal(3, companies.Find(PredicateBuilder.True(Of Company)()).Count)
        End Using
    End Sub

End Class
