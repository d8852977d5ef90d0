''' <summary>
''' Keeps a company and its servers through the repositories, then prints the connection context
''' that ConnectionRepository computes for its billing identifier, and for one that no company has.
''' </summary>
Module Program

    Sub Main(args As String())
        ' The first argument, if given, is the connection string and the second the billing
        ' identifier; with no arguments both fall back to the example values.
        Dim connectionString = If(args.Length > 0, args(0), "Data Source=ContextManager.Example")
        Dim billingIdentifier = If(args.Length > 1, args(1), "ACME-001")

        ' Provider and company are saved before any server is created, because the server and PII
        ' rows below refer to their PK_ values.
        Using providers As New DataBaseProviderRepository(connectionString), companies As New CompanyRepository(connectionString)
            Dim provider = providers.Create(New DataBaseProviderDto With {.Name = "SqlServer", .Description = "SQL Server"})
            providers.SaveChanges()
            Dim company = companies.Create(New CompanyDto With {.Name = "Acme", .BillingIdentifier = billingIdentifier, .Active = True})
            companies.SaveChanges()

            Using data As New DataServerRepository(connectionString), images As New ImageServerRepository(connectionString),
                  internet As New InternetServerRepository(connectionString), pii As New CompanyPIIDatumRepository(connectionString)
                ' Each server and PII row points at the company through FK_Company and, for
                ' servers, at the provider through FK_DataBaseProvider.
                data.Create(New DataServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = provider.PK_DataBaseProvider, .ConnectionInfo = "Server=data01;Database=Acme", .Active = True})
                ' Two image servers are kept and only the second is flagged _Default, so the
                ' printout can show a default chosen among several, with a count of 2.
                images.Create(New ImageServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = provider.PK_DataBaseProvider, .ConnectionInfo = "Server=images01", .Active = True, ._Default = False})
                images.Create(New ImageServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = provider.PK_DataBaseProvider, .ConnectionInfo = "Server=images02", .Active = True, ._Default = True})
                internet.Create(New InternetServerDto With {.FK_Company = company.PK_Company, .FK_DataBaseProvider = provider.PK_DataBaseProvider, .ConnectionInfo = "https://acme.example", .Active = True})
                ' Two PII columns in different tables are recorded for the same company.
                pii.Create(New CompanyPIIDatumDto With {.FK_Company = company.PK_Company, .PIITable = "Employee", .PIIColumn = "TaxNumber"})
                pii.Create(New CompanyPIIDatumDto With {.FK_Company = company.PK_Company, .PIITable = "Customer", .PIIColumn = "Email"})
                data.SaveChanges()
                images.SaveChanges()
                internet.SaveChanges()
                pii.SaveChanges()
            End Using
        End Using

        ' A new repository is opened after every save, so the context it builds reads the stored
        ' rows.
        Using connections As New ConnectionRepository(connectionString)
            Print(billingIdentifier, connections.GetConnectionContext(billingIdentifier))
            ' Exercises a billing identifier that no company has; Print handles a Nothing result
            ' before reading any field.
            Print("NO-SUCH-BILLING", connections.GetConnectionContext("NO-SUCH-BILLING"))
        End Using
    End Sub

    Private Sub Print(billingIdentifier As String, context As ConnectionContext)
        Console.WriteLine("Connection context for " & billingIdentifier & ":")
        ' A Nothing context has to stop here, since every line below reads one of its properties.
        If context Is Nothing Then
            Console.WriteLine("  no company has this billing identifier")
            Return
        End If
        Console.WriteLine("  company: " & context.Company.Name)
        ' These lines require the context to carry a data server, a default image server, an image
        ' server list and an internet server.
        Console.WriteLine("  data server: " & context.DataServer.ConnectionInfo)
        Console.WriteLine("  default image server: " & context.DefaultImageServer.ConnectionInfo)
        Console.WriteLine("  image servers: " & context.ImageServers.Count)
        Console.WriteLine("  internet server: " & context.InternetServer.ConnectionInfo)
        For Each table In context.EncryptedTables
            ' String.Join lists the columns comma-separated; a table with the single column
            ' TaxNumber prints just that name.
            Console.WriteLine("  encrypted table " & table.Table & ": " & String.Join(", ", table.Columns))
        Next
    End Sub

End Module
