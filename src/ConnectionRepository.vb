' Finds a company by its billing identifier through a Telerik OpenAccess model and builds a
' ConnectionContext from it. The context holds the company, its data, image and internet server
' DTOs, and the tables and columns listed as personal data. The model is created from the stored
' connection string on first use and reused for later queries. GetConnectionContext sets a fetch
' strategy on that shared model before it queries, and calls GetEncryptedColumns for the matched
' company.
Imports System.Collections.Generic
Imports System.Linq
Imports Telerik.OpenAccess
Imports Telerik.OpenAccess.FetchOptimization
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess


Public Class ConnectionRepository
    Implements IDisposable

    Private context_ As ContextManagerModel
    Private _ConnectionString As String

    Public Sub New(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            ' The model is created on first access only, so every query through this instance
            ' shares one model.
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If

            Return context_
        End Get

    End Property

    Public Function GetConnectionContext(ByVal BillingCode As String) As ConnectionContext

        Dim result As ConnectionContext = New ConnectionContext()

        Try
            Dim fetchStrategy As Telerik.OpenAccess.FetchOptimization.FetchStrategy = New Telerik.OpenAccess.FetchOptimization.FetchStrategy()
            ' This eagerly loads each Company's DataServers and ImageServers up to two levels
            ' deep, before the projection below reads them.
            fetchStrategy.MaxFetchDepth = 2
            fetchStrategy.LoadWith(Of Company)(Function(x) x.DataServers)
            fetchStrategy.LoadWith(Of Company)(Function(x) x.ImageServers)
            Me.Context.FetchStrategy = fetchStrategy


            ' FirstOrDefault returns Nothing when no company has this billing code, so callers can
            ' receive Nothing rather than an empty context.
            result = (From p In Me.Context.Companies Where p.BillingIdentifier = BillingCode
                                          Select New ConnectionContext With {
                                          .Company = CompanyRepository.GetDto(p),
                                          .DataServer = DataServerRepository.GetDto(p.DataServers.FirstOrDefault),
                                          .DefaultImageServer = ImageServerRepository.GetDto(p.ImageServers.FirstOrDefault(Function(x) x._Default = True)),
                                          .ImageServers = ImageServerRepository.GetDtos(p.ImageServers.AsQueryable),
                                          .InternetServer = InternetServerRepository.GetDto(p.InternetServers.FirstOrDefault),
                                          .EncryptedTables = Me.GetEncryptedColumns(p)
                                          }).FirstOrDefault()

        Catch ex As Exception
            Throw
        End Try

        Return result

    End Function


    Private Function GetEncryptedColumns(Company As Company) As List(Of EncryptedTable)
        Dim encryptedTables As New List(Of EncryptedTable)

        Try
            ' Rows are grouped by table. For example, (Orders, Name), (Orders, Email) and (Users,
            ' SSN) give Orders with [Name, Email] and Users with [SSN].
            encryptedTables = (From p In Me.Context.CompanyPIIData.Where(Function(p) p.FK_Company = Company.PK_Company) Group By key = p.PIITable Into EGroup = Group Select New EncryptedTable With {.Table = key, .Columns = EGroup.Select(Function(p) p.PIIColumn).ToList()}).ToList

        Catch ex As Exception
            Throw
        End Try

        Return encryptedTables
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If

        Me.disposedValue = True
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' This disposes the shared model directly and does not go through Dispose(Boolean).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If (Context) IsNot Nothing Then
            Context.Dispose()
        End If
    End Sub
#End Region

End Class
