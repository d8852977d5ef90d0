''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub Changes_WaitForSaveChanges()
        Dim db = NewDb()
        Save(New CompanyRepository(db), New CompanyDto With {.PK_Company = 1, .Name = "Acme"}, New CompanyDto With {.PK_Company = 2, .Name = "Beta"})
        ' Two repositories share one database. The writer's create, update and delete stay
        ' invisible to the reader until the writer calls SaveChanges.
        Using writer As New CompanyRepository(db), reader As New CompanyRepository(db)
            writer.Create(New CompanyDto With {.PK_Company = 3, .Name = "Gamma"})
            writer.UpdateDiff(New CompanyDto With {.PK_Company = 1, .Name = "Acme Ltd"})
            writer.Delete(New CompanyDto With {.PK_Company = 2})
            Assert.Equal({"Acme", "Beta"}, reader.Find(Nothing).Select(Function(c) c.Name).OrderBy(Function(n) n))

            writer.SaveChanges()
            Assert.Equal({"Acme Ltd", "Gamma"}, reader.Find(Nothing).Select(Function(c) c.Name).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Public Sub CreateMany_WithARepeatedKey_ThrowsAndSavesNone()
        Dim db = NewDb()
        Using providers As New DataBaseProviderRepository(db)
            Dim items = {1L, 2L, 1L, 3L}.Select(Function(k) New DataBaseProviderDto With {.PK_DataBaseProvider = k, .Name = "P" & k}).ToList()
            ' Key 1 repeats as the third item, after keys 1 and 2 came first. The throw leaves
            ' none of the four stored, as the next repository's empty Find shows.
            Assert.Throws(Of Telerik.OpenAccess.OpenAccessException)(Function() providers.CreateMany(items))
        End Using
        Using providers As New DataBaseProviderRepository(db)
            Assert.Empty(providers.Find(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub NothingAndUnknownKeys_ChangeNothing()
        Dim db = NewDb()
        Save(New BackDoorRepository(db), New BackDoorDto With {.PK_BackDoor = 1, .UserName = "admin"})
        Using backDoors As New BackDoorRepository(db)
            ' Create and Delete take Nothing without effect, and Update of the unknown key 9
            ' returns Nothing here. After SaveChanges the one stored row is unchanged.
            Assert.Null(backDoors.Create(Nothing))
            backDoors.Delete(Nothing)
            Assert.Null(backDoors.Update(New BackDoorDto With {.PK_BackDoor = 9, .UserName = "ghost"}))
            backDoors.SaveChanges()
        End Using
        Using backDoors As New BackDoorRepository(db)
            Assert.Equal("admin", backDoors.Find(Nothing).Single().UserName)
        End Using
        Using scheduleTypes As New AutomatedTaskScheduleTypeRepository(db)
            ' An unknown key is not handled the same way in every repository: the schedule type
            ' repository's Update throws instead of returning Nothing.
            Assert.Throws(Of Telerik.OpenAccess.OpenAccessException)(Function() scheduleTypes.Update(New AutomatedTaskScheduleTypeDto With {.PK_AutomatedTaskScheduleType = 9}))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDiff_WritesChangesOfNullableFieldsAndOfFileContent()
        Dim db = NewDb()
        Save(New CompanyRepository(db), New CompanyDto With {.PK_Company = 1, .Name = "Acme", .Active = True, .FK_ApplicationVersion = Nothing})
        ' The loop makes two passes. First Active goes to Nothing and FK_ApplicationVersion from
        ' Nothing to 5. Then Active goes to False and the version back to Nothing. Each nullable
        ' field is thus written both to and from Nothing.
        For Each change In {(Active:=CType(Nothing, Boolean?), Version:=CType(5, Long?)), (Active:=CType(False, Boolean?), Version:=CType(Nothing, Long?))}
            Using companies As New CompanyRepository(db)
                companies.UpdateDiff(New CompanyDto With {.PK_Company = 1, .Name = "Acme", .Active = change.Active, .FK_ApplicationVersion = change.Version})
                companies.SaveChanges()
            End Using
            Using companies As New CompanyRepository(db)
                Dim stored = companies.FindSingle(Nothing)
                Assert.Equal(change.Active, stored.Active)
                Assert.Equal(change.Version, stored.FK_ApplicationVersion)
            End Using
        Next

        Save(New ApplicationVersionFileRepository(db), New ApplicationVersionFileDto With {.PK_ApplicationVersionFile = 1, .FileName = "a.dll", .FileContent = {1, 2}})
        Using files As New ApplicationVersionFileRepository(db)
            ' Only the second byte differs, 2 becoming 3, and the length stays the same, so
            ' UpdateDiff has to compare array contents to write this change.
            files.UpdateDiff(New ApplicationVersionFileDto With {.PK_ApplicationVersionFile = 1, .FileName = "a.dll", .FileContent = {1, 3}})
            files.SaveChanges()
        End Using
        Using files As New ApplicationVersionFileRepository(db)
            Assert.Equal(New Byte() {1, 3}, files.FindSingle(Nothing).FileContent)
        End Using
    End Sub

    <Fact>
    Public Sub Lookups_OfWhatIsNotStored()
        Dim db = NewDb()
        Save(New CompanyRepository(db), New CompanyDto With {.PK_Company = 1, .Name = "Acme", .BillingIdentifier = "ACME-1"})
        Using connections As New ConnectionRepository(db)
            ' An unknown billing identifier gives Nothing. A known company with no PII rows and no
            ' image servers gives an empty EncryptedTables and a Nothing DefaultImageServer rather
            ' than failing.
            Assert.Null(connections.GetConnectionContext("NOBODY"))
            Dim found = connections.GetConnectionContext("ACME-1")
            Assert.Empty(found.EncryptedTables)
            Assert.Null(found.DefaultImageServer)
        End Using
        Using tasks As New AutomatedTaskPerCompanyRepository(db)
            ' An unknown task key gives Nothing rather than an error.
            Assert.Null(tasks.GetAutomatedTaskStatus(99))
        End Using
    End Sub

End Class
