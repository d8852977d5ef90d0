''' <summary>
''' The context manager's database: each query property reads one table.
''' </summary>
Public Class ContextManagerModel
    Inherits OpenAccessContext

    ''' <summary>
    ''' Opens the database named by the connection string; each query property below starts a fresh
    ''' query over its table on this same context.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public ReadOnly Property Companies As IQueryable(Of Company)
        Get
            ' Reads through this query give this context's tracked objects, so edits made to them
            ' are written by this context's SaveChanges.
            Return GetAll(Of Company)()
        End Get
    End Property

    Public ReadOnly Property CompanyPIIData As IQueryable(Of CompanyPIIDatum)
        Get
            Return GetAll(Of CompanyPIIDatum)()
        End Get
    End Property

    Public ReadOnly Property ApplicationVersions As IQueryable(Of ApplicationVersion)
        Get
            Return GetAll(Of ApplicationVersion)()
        End Get
    End Property

    Public ReadOnly Property ApplicationVersionFiles As IQueryable(Of ApplicationVersionFile)
        Get
            Return GetAll(Of ApplicationVersionFile)()
        End Get
    End Property

    Public ReadOnly Property ApplicationVersionReleaseNotes As IQueryable(Of ApplicationVersionReleaseNote)
        Get
            Return GetAll(Of ApplicationVersionReleaseNote)()
        End Get
    End Property

    ''' <summary>
    ''' Other tables, such as data and internet servers, have no property here; they are reached
    ''' through Companies or by calling GetAll directly.
    ''' </summary>
    Public ReadOnly Property ImageServers As IQueryable(Of ImageServer)
        Get
            Return GetAll(Of ImageServer)()
        End Get
    End Property

End Class
