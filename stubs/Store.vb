' Stand-in for Telerik OpenAccess and its database: the database itself, held in memory. There is
' one per connection string, shared by every context in the process; each table keeps its rows
' by key, as arrays of column values.
Friend Class Store

    Private Shared ReadOnly databases As New Dictionary(Of String, Store)

    Private ReadOnly tables As New Dictionary(Of Type, SortedDictionary(Of Long, Object()))

    Public Shared Function Open(connectionString As String) As Store
        SyncLock databases
            Dim db As Store = Nothing
            If Not databases.TryGetValue(connectionString, db) Then
                db = New Store()
                databases(connectionString) = db
            End If
            Return db
        End SyncLock
    End Function

    Public Function Table(t As Type) As SortedDictionary(Of Long, Object())
        Dim rows As SortedDictionary(Of Long, Object()) = Nothing
        If Not tables.TryGetValue(t, rows) Then
            rows = New SortedDictionary(Of Long, Object())
            tables(t) = rows
        End If
        Return rows
    End Function

End Class
