Imports SearchType = SOLNEVAN.ContextManager.Services.BusinessEntities.SearchCriteria.SearchTypeConstant

''' <summary>Searching with a FindExpression, then the branches the searches rest on.</summary>
Public Class SearchTests

    ''' <summary>
    ''' Sorts the names before joining them with commas, so a search's result order does not affect
    ''' the check; for example, rows "Acme Two" and "Acme" give "Acme,Acme Two", and no rows give an
    ''' empty string.
    ''' </summary>
    Private Shared Function Names(companies As IEnumerable(Of CompanyDto)) As String
        Return String.Join(",", companies.Select(Function(c) c.Name).OrderBy(Function(n) n))
    End Function

    ''' <summary>
    ''' Save disposes the repository it writes through, so the caller gets a fresh repository on the
    ''' same database and the searches read only what was saved. Active is True, Nothing and False
    ''' across the three rows so that tests can check how a null column is handled. The caller owns
    ''' the returned repository and must dispose it.
    ''' </summary>
    Private Shared Function SaveCompanies(db As String) As CompanyRepository
        Save(New CompanyRepository(db),
             New CompanyDto With {.PK_Company = 1, .Name = "Acme", .BillingIdentifier = "A-1", .Active = True},
             New CompanyDto With {.PK_Company = 2, .Name = "Acme Two", .BillingIdentifier = "A-2", .Active = Nothing},
             New CompanyDto With {.PK_Company = 3, .Name = "Beta", .BillingIdentifier = "B-1", .Active = False})
        Return New CompanyRepository(db)
    End Function

    <Fact>
    Public Sub SearchAutomatedTaskCatalog_FindsByTaskName()
        Dim db = NewDb()
        SaveTasks(db)
        Using catalog As New AutomatedTaskCatalogRepository(db)
            ' SaveTasks stores catalog entries "Backup" and "Cleanup", so an exact TaskName match
            ' leaves only the Cleanup entry.
            Dim found As IList(Of AutomatedTaskCatalogDto) = catalog.SearchAutomatedTaskCatalog(Search(10, Criteria("TaskName", SearchType.Equals, "Cleanup")))
            Assert.Equal("Tasks.Cleanup", found.Single().ClassName)
            ' Neither "Backup" nor "Cleanup" starts with "up", so StartWith must not match text
            ' that only ends with the value.
            Assert.Empty(DirectCast(catalog.SearchAutomatedTaskCatalog(Search(10, Criteria("TaskName", SearchType.StartWith, "up"))), IList(Of AutomatedTaskCatalogDto)))
        End Using
    End Sub

    <Fact>
    Public Sub SearchApplicationVersionReleaseNote_FindsAVersionsNotesNewestFirst()
        Dim db = NewDb()
        Save(New ApplicationVersionReleaseNoteRepository(db),
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 1, .Name = "Old fix", .Version = "1.2", .CompletedDate = New Date(2026, 1, 1)},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 2, .Name = "New fix", .Version = "1.2", .CompletedDate = New Date(2026, 2, 1)},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 3, .Name = "Other", .Version = "1.3", .CompletedDate = New Date(2026, 3, 1)})
        Using notes As New ApplicationVersionReleaseNoteRepository(db)
            ' Notes 1 and 2 both have version "1.2". Assert.Equal compares the sequences in order,
            ' so the February note has to come before the January one: the results are newest
            ' first by CompletedDate.
            Dim found = notes.SearchApplicationVersionReleaseNote(Search(10, Criteria("Version", SearchType.EqualTo, "1.2")))
            Assert.Equal({"New fix", "Old fix"}, found.Select(Function(n) n.Name))
            ' With Records = 1, the cap applies after sorting, so the newest note is the one kept.
            Assert.Equal("New fix", notes.SearchApplicationVersionReleaseNote(Search(1, Criteria("Version", SearchType.EqualTo, "1.2"))).Single().Name)
        End Using
    End Sub

    <Fact>
    Public Sub SearchAutomatedTaskPerCompany_FindsACompanysTasksWithTheirNames()
        Dim db = NewDb()
        SaveTasks(db)
        Using tasks As New AutomatedTaskPerCompanyRepository(db)
            ' The key is passed as the text "12" and compared against the numeric FK_Company,
            ' which selects Beta's task, key 2.
            Dim found = tasks.SearchAutomatedTaskPerCompany(Search(10, Criteria("FK_Company", SearchType.Equals, "12"))).Single()
            ' The single row carries values read from the company, catalog and schedule-type rows
            ' that its foreign keys point to, not only its own columns.
            Assert.Equal({"2", "Beta", "Cleanup", "Daily", "Schedules.Daily", "Schedules"},
                         {found.PK_AutomatedTaskPerCompany.ToString(), found.CompanyName, found.TaskName, found.ScheduleTypeName, found.ScheduleTypeClassName, found.ScheduleTypeAssemblyName})
        End Using
    End Sub

    <Fact>
    Public Sub SearchBackDoor_FindsByName()
        Dim db = NewDb()
        Save(New BackDoorRepository(db), New BackDoorDto With {.PK_BackDoor = 1, .UserName = "admin", .Password = "a"}, New BackDoorDto With {.PK_BackDoor = 2, .UserName = "support", .Password = "s"})
        Using backDoors As New BackDoorRepository(db)
            ' The search uses the criterion name "Name", and only the "support" row matches, so
            ' its password "s" comes back.
            Assert.Equal("s", backDoors.SearchBackDoor(Search(10, Criteria("Name", SearchType.Equal, "support"))).Single().Password)
        End Using
    End Sub

    <Fact>
    Public Sub SearchCompany_FindsByName()
        Using companies = SaveCompanies(NewDb())
            ' An exact Name match on "Beta" leaves one company, whose billing identifier is "B-1".
            Assert.Equal("B-1", companies.SearchCompany(Search(10, Criteria("Name", SearchType.Equal, "Beta"))).Single().BillingIdentifier)
        End Using
    End Sub

    <Fact>
    Public Sub SearchConfigurationService_FindsByName()
        Dim db = NewDb()
        Save(New ConfigurationServiceRepository(db),
             New ConfigurationServiceDto With {.PK_ConfigurationService = 1, .Name = "Timeout", .Value = "30"},
             New ConfigurationServiceDto With {.PK_ConfigurationService = 2, .Name = "Retries", .Value = "3"})
        Using settings As New ConfigurationServiceRepository(db)
            ' Of the two settings, only "Retries" matches, and its stored Value "3" is returned.
            Assert.Equal("3", settings.SearchConfigurationService(Search(10, Criteria("Name", SearchType.Equal, "Retries"))).Single().Value)
        End Using
    End Sub

    <Fact>
    Public Sub Searches_MatchExactlyOrByContains()
        Dim db = NewDb()
        Using companies = SaveCompanies(db)
            ' Equal does not match "Acme Two" for the value "Acme", while Contains matches both
            ' names.
            Assert.Equal("Acme", Names(companies.SearchCompany(Search(10, Criteria("Name", SearchType.Equal, "Acme")))))
            Assert.Equal("Acme,Acme Two", Names(companies.SearchCompany(Search(10, Criteria("Name", SearchType.Contains, "Acme")))))
            ' "A-" matches Acme and Acme Two, and "Two" narrows that to one row, so a row has to
            ' satisfy every criterion to be returned.
            Assert.Equal("Acme Two", Names(companies.SearchCompany(Search(10, Criteria("BillingIdentifier", SearchType.Contains, "A-"), Criteria("Name", SearchType.Contains, "Two")))))
        End Using
        ' The back doors go into the same database after the company repository has been disposed.
        Save(New BackDoorRepository(db), New BackDoorDto With {.PK_BackDoor = 1, .UserName = "admin"}, New BackDoorDto With {.PK_BackDoor = 2, .UserName = "sysadmin"})
        Using backDoors As New BackDoorRepository(db)
            ' The search types are given as raw values. Value 1 matches only the exact "admin",
            ' while value 6 also matches "sysadmin", which contains it.
            Assert.Equal({1L}, backDoors.SearchBackDoor(Search(10, Criteria("Name", CType(1, SearchType), "admin"))).Select(Function(b) b.PK_BackDoor))
            Assert.Equal({1L, 2L}, backDoors.SearchBackDoor(Search(10, Criteria("Name", CType(6, SearchType), "admin"))).Select(Function(b) b.PK_BackDoor))
        End Using
    End Sub

    <Fact>
    Public Sub Searches_IgnoreMemberNamesTheyDoNotKnow()
        Dim db = NewDb()
        Using companies = SaveCompanies(db)
            ' A member name that no column has adds no filter, so all three companies come back
            ' and no error is raised.
            Assert.Equal(3, companies.SearchCompany(Search(10, Criteria("Nickname", SearchType.Equal, "Acme"))).Count)
        End Using
        SaveTasks(db)
        Using catalog As New AutomatedTaskCatalogRepository(db)
            ' The catalog search also ignores the unknown member and returns both saved entries.
            Assert.Equal(2, DirectCast(catalog.SearchAutomatedTaskCatalog(Search(10, Criteria("Nickname", SearchType.Equals, "Backup"))), IList(Of AutomatedTaskCatalogDto)).Count)
        End Using
    End Sub

    <Fact>
    Public Sub SearchApplicationVersionReleaseNote_InListMatchesAnyOfTheValues()
        Dim db = NewDb()
        Save(New ApplicationVersionReleaseNoteRepository(db),
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 1, .Version = "1.0", .Type = "Bug"},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 2, .Version = "1.1", .Type = "Feature"},
             New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 3, .Version = "1.2", .Type = "Bug"})
        Using notes As New ApplicationVersionReleaseNoteRepository(db)
            ' InList splits the value on commas and matches any of the parts, which gives notes 1
            ' and 3. The keys are sorted because the search order is not what this assertion
            ' checks.
            Assert.Equal({1L, 3L}, notes.SearchApplicationVersionReleaseNote(Search(10, Criteria("Version", SearchType.InList, "1.0,1.2"))).Select(Function(n) n.PK_ApplicationVersionReleaseNote).OrderBy(Function(k) k))
            ' A list part that matches no row, such as "Task", does not stop the other parts from
            ' matching.
            Assert.Equal({2L}, notes.SearchApplicationVersionReleaseNote(Search(10, Criteria("Type", SearchType.InList, "Feature,Task"))).Select(Function(n) n.PK_ApplicationVersionReleaseNote))
        End Using
    End Sub

    <Fact>
    Public Sub SearchAutomatedTaskPerCompany_MatchesClassNameAndBillingNumberThroughRelatedRowsIgnoringCase()
        Dim db = NewDb()
        SaveTasks(db)
        Using tasks As New AutomatedTaskPerCompanyRepository(db)
            ' ClassName is matched on the linked catalog entry "Tasks.Cleanup" and case is
            ' ignored, which gives task 2.
            Assert.Equal({2L}, tasks.SearchAutomatedTaskPerCompany(Search(10, Criteria("ClassName", SearchType.Equals, "TASKS.cleanup"))).Select(Function(t) t.PK_AutomatedTaskPerCompany))
            ' BillingNumber is matched against the linked company's BillingIdentifier "ACME-1",
            ' again ignoring case, which gives task 1.
            Assert.Equal({1L}, tasks.SearchAutomatedTaskPerCompany(Search(10, Criteria("BillingNumber", SearchType.Equals, "acme-1"))).Select(Function(t) t.PK_AutomatedTaskPerCompany))
        End Using
    End Sub

    <Fact>
    Public Sub Searches_SkipRowsWhoseSearchedColumnIsNothing()
        Dim db = NewDb()
        Using companies = SaveCompanies(db)
            ' Acme Two's Active is Nothing, so it is neither equal to False nor returned. Only
            ' Beta matches.
            Assert.Equal("Beta", Names(companies.SearchCompany(Search(10, Criteria("Active", SearchType.Equal, "False")))))
        End Using
        Save(New ConfigurationServiceRepository(db),
             New ConfigurationServiceDto With {.PK_ConfigurationService = 1, .Name = "Timeout", .Description = "Seconds to wait"},
             New ConfigurationServiceDto With {.PK_ConfigurationService = 2, .Name = "Retries", .Description = Nothing})
        Using settings As New ConfigurationServiceRepository(db)
            ' The Retries row has a Nothing Description and is skipped without failing the
            ' Contains test.
            Assert.Equal("Timeout", settings.SearchConfigurationService(Search(10, Criteria("Description", SearchType.Contains, "wait"))).Single().Name)
        End Using
        SaveTasks(db)
        Using tasks As New AutomatedTaskPerCompanyRepository(db)
            ' Task 2 has Active = Nothing, so it matches neither "True" nor "False", and the False
            ' search below comes back empty.
            Assert.Equal({1L}, tasks.SearchAutomatedTaskPerCompany(Search(10, Criteria("Active", SearchType.Equals, "True"))).Select(Function(t) t.PK_AutomatedTaskPerCompany))
            Assert.Empty(tasks.SearchAutomatedTaskPerCompany(Search(10, Criteria("Active", SearchType.Equals, "False"))))
        End Using
    End Sub

    <Fact>
    Public Sub SearchAutomatedTaskCatalog_ThrowsOnANonNumericKey()
        Dim db = NewDb()
        SaveTasks(db)
        Using catalog As New AutomatedTaskCatalogRepository(db)
            ' The key column is numeric, so the text "one" cannot be converted, and the
            ' FormatException reaches the caller.
            Assert.Throws(Of FormatException)(Function() catalog.SearchAutomatedTaskCatalog(Search(10, Criteria("PK_AutomatedTaskCatalog", SearchType.Equals, "one"))))
        End Using
    End Sub

    <Fact>
    Public Sub FindCustomAndSearches_ReturnAtMostTheRecordsAskedFor()
        Dim db = NewDb()
        Using companies = SaveCompanies(db)
            ' FindCustom with no filter still stops at the requested two of the three companies.
            Assert.Equal(2, companies.FindCustom(Nothing, 2).Count)
            ' A search with no criteria returns every row, capped here at one.
            Assert.Single(companies.SearchCompany(Search(1)))
        End Using
        SaveTasks(db)
        ' Records that set only their keys are enough to give each table two rows to cap.
        Save(New BackDoorRepository(db), New BackDoorDto With {.PK_BackDoor = 1}, New BackDoorDto With {.PK_BackDoor = 2})
        Save(New ConfigurationServiceRepository(db), New ConfigurationServiceDto With {.PK_ConfigurationService = 1}, New ConfigurationServiceDto With {.PK_ConfigurationService = 2})
        Save(New ApplicationVersionReleaseNoteRepository(db), New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 1}, New ApplicationVersionReleaseNoteDto With {.PK_ApplicationVersionReleaseNote = 2})
        Using catalog As New AutomatedTaskCatalogRepository(db), tasks As New AutomatedTaskPerCompanyRepository(db), backDoors As New BackDoorRepository(db),
              settings As New ConfigurationServiceRepository(db), notes As New ApplicationVersionReleaseNoteRepository(db)
            Assert.Single(DirectCast(catalog.SearchAutomatedTaskCatalog(Search(1)), IList(Of AutomatedTaskCatalogDto)))
            Assert.Single(tasks.SearchAutomatedTaskPerCompany(Search(1)))
            Assert.Single(backDoors.SearchBackDoor(Search(1)))
            Assert.Single(settings.SearchConfigurationService(Search(1)))
            Assert.Single(notes.SearchApplicationVersionReleaseNote(Search(1)))
            ' Records = 0 returns no rows rather than meaning no limit.
            Assert.Empty(backDoors.SearchBackDoor(Search(0)))
        End Using
    End Sub

End Class
