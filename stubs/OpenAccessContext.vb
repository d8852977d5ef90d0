' Stand-in for Telerik OpenAccess and its database: a unit of work over one database. Reads give
' this context's own objects, one per row; Add and Delete only queue, and SaveChanges writes every
' queued add, delete and edit at once.
Public Class OpenAccessContext
    Implements IDisposable

    Private ReadOnly database As Store
    ' This context's objects by type and key, and the row each held when last read or saved.
    Private ReadOnly tracked As New Dictionary(Of Type, Dictionary(Of Long, Object))
    Private ReadOnly originals As New Dictionary(Of Object, Object())(ReferenceEqualityComparer.Instance)
    Private ReadOnly added As New List(Of Object)
    Private ReadOnly deleted As New List(Of Object)

    Public Sub New(connectionString As String)
        database = Store.Open(connectionString)
    End Sub

    Public Property FetchStrategy As FetchOptimization.FetchStrategy

    Public Function GetAll(Of T)() As IQueryable(Of T)
        Return New TableQuery(Of T)(Me)
    End Function

    Public Sub Add(entity As Object)
        added.Add(entity)
    End Sub

    Public Sub Delete(entity As Object)
        deleted.Add(entity)
    End Sub

    ''' <summary>The saved rows of T as this context's objects, with their related rows.</summary>
    Friend Function Load(Of T)() As List(Of T)
        Dim meta = EntityType.Get(GetType(T))
        SyncLock database
            Dim result = database.Table(meta.Type).Select(Function(row) CType(Attach(meta, row.Key, row.Value), T)).ToList()
            For Each o In result
                Link(meta, o)
            Next
            Return result
        End SyncLock
    End Function

    Private Function Objects(t As Type) As Dictionary(Of Long, Object)
        Dim byKey As Dictionary(Of Long, Object) = Nothing
        If Not tracked.TryGetValue(t, byKey) Then
            byKey = New Dictionary(Of Long, Object)
            tracked(t) = byKey
        End If
        Return byKey
    End Function

    ''' <summary>This context's object for a saved row. One that holds unsaved edits keeps them;
    ''' any other takes the row's saved values, so saves of other contexts reach it.</summary>
    Private Function Attach(meta As EntityType, key As Long, row As Object()) As Object
        Dim byKey = Objects(meta.Type)
        Dim o As Object = Nothing
        If Not byKey.TryGetValue(key, o) Then
            o = Activator.CreateInstance(meta.Type)
            byKey(key) = o
        ElseIf meta.Differs(o, originals(o)) Then
            Return o
        End If
        meta.Write(o, row)
        originals(o) = row
        Return o
    End Function

    ''' <summary>Fills the object's related rows from the saved ones.</summary>
    Private Sub Link(meta As EntityType, o As Object)
        For Each reference In meta.References
            Dim target = EntityType.Get(reference.PropertyType)
            Dim fk = meta.Columns.FirstOrDefault(Function(p) p.Name = target.ForeignKeyName)?.GetValue(o)
            Dim row As Object() = Nothing
            If fk IsNot Nothing AndAlso database.Table(target.Type).TryGetValue(CLng(fk), row) Then
                reference.SetValue(o, Attach(target, CLng(fk), row))
            Else
                reference.SetValue(o, Nothing)
            End If
        Next
        For Each collection In meta.Collections
            Dim target = EntityType.Get(EntityType.ElementOf(collection.PropertyType))
            Dim column = target.ColumnIndex(meta.ForeignKeyName)
            Dim items = CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(target.Type)), IList)
            For Each row In database.Table(target.Type)
                If Equals(row.Value(column), meta.GetKey(o)) Then items.Add(Attach(target, row.Key, row.Value))
            Next
            collection.SetValue(o, items)
        Next
    End Sub

    Private Iterator Function Edited() As IEnumerable(Of Object)
        For Each o In tracked.Values.SelectMany(Function(byKey) byKey.Values)
            If MetaOf(o).Differs(o, originals(o)) Then Yield o
        Next
    End Function

    Private Shared Function MetaOf(o As Object) As EntityType
        Return EntityType.Get(o.GetType())
    End Function

    ''' <summary>Writes every queued add and delete and every edit at once. An added row whose key
    ''' is already stored fails the whole save; a key left at 0 gets the next free number.</summary>
    Public Sub SaveChanges()
        SyncLock database
            Dim keys As New HashSet(Of Tuple(Of Type, Long))
            For Each o In added.Where(Function(x) MetaOf(x).GetKey(x) <> 0)
                Dim key = MetaOf(o).GetKey(o)
                If database.Table(o.GetType()).ContainsKey(key) OrElse Not keys.Add(Tuple.Create(o.GetType(), key)) Then
                    Throw New OpenAccessException(String.Format("An object of type '{0}' with id = '{1}' is already stored.", o.GetType().FullName, key))
                End If
            Next
            For Each o In deleted
                Dim key = MetaOf(o).GetKey(o)
                database.Table(o.GetType()).Remove(key)
                Objects(o.GetType()).Remove(key)
                originals.Remove(o)
            Next
            For Each o In Edited().ToList()
                Dim rows = database.Table(o.GetType())
                If rows.ContainsKey(MetaOf(o).GetKey(o)) Then
                    rows(MetaOf(o).GetKey(o)) = MetaOf(o).Read(o)
                    originals(o) = rows(MetaOf(o).GetKey(o))
                End If
            Next
            ' Rows with a key of their own go first, so a number handed out never takes one of theirs.
            For Each o In added.OrderBy(Function(x) MetaOf(x).GetKey(x) = 0)
                Dim rows = database.Table(o.GetType())
                If MetaOf(o).GetKey(o) = 0 Then
                    MetaOf(o).Key.SetValue(o, If(rows.Count = 0, 0L, rows.Keys.Max()) + 1)
                End If
                Dim key = MetaOf(o).GetKey(o)
                rows(key) = MetaOf(o).Read(o)
                Objects(o.GetType())(key) = o
                originals(o) = rows(key)
            Next
            added.Clear()
            deleted.Clear()
        End SyncLock
    End Sub

    ''' <summary>Drops what is queued and not saved, and takes back unsaved edits.</summary>
    Public Sub ClearChanges()
        For Each o In Edited().ToList()
            MetaOf(o).Write(o, originals(o))
        Next
        added.Clear()
        deleted.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClearChanges()
        tracked.Clear()
        originals.Clear()
    End Sub

End Class
