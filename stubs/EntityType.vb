' Stand-in for Telerik OpenAccess and its database: how a persistent class maps to its table.
' The key is the PK_ property; a property whose type is a persistent class is the row that the
' FK_ column of the same name points at, and a list of a persistent class holds the rows whose
' FK_ column points back at this row. Every other property is a column.
Friend Class EntityType

    Private Shared ReadOnly known As New Concurrent.ConcurrentDictionary(Of Type, EntityType)

    Public ReadOnly Type As Type
    Public ReadOnly Key As PropertyInfo
    Public ReadOnly Columns As PropertyInfo()
    Public ReadOnly References As PropertyInfo()
    Public ReadOnly Collections As PropertyInfo()

    Private Sub New(t As Type)
        Type = t
        Dim props = t.GetProperties().Where(Function(p) p.CanRead AndAlso p.CanWrite).ToArray()
        Key = props.First(Function(p) p.Name.StartsWith("PK_"))
        References = props.Where(Function(p) IsEntity(p.PropertyType)).ToArray()
        Collections = props.Where(Function(p) ElementOf(p.PropertyType) IsNot Nothing).ToArray()
        Columns = props.Except(References).Except(Collections).ToArray()
    End Sub

    Public Shared Function [Get](t As Type) As EntityType
        Return known.GetOrAdd(t, Function(x) New EntityType(x))
    End Function

    Private Shared Function IsEntity(t As Type) As Boolean
        Return t.IsClass AndAlso t IsNot GetType(String) AndAlso Not t.IsArray AndAlso t.GetProperties().Any(Function(p) p.Name.StartsWith("PK_"))
    End Function

    ''' <summary>The persistent class that a list property holds, or Nothing.</summary>
    Public Shared Function ElementOf(t As Type) As Type
        If Not t.IsGenericType OrElse Not GetType(IEnumerable).IsAssignableFrom(t) Then Return Nothing
        Dim element = t.GetGenericArguments()(0)
        Return If(IsEntity(element), element, Nothing)
    End Function

    ''' <summary>The column name that other tables use to point at this one: FK_ and the key's name.</summary>
    Public ReadOnly Property ForeignKeyName As String
        Get
            Return "FK_" & Key.Name.Substring(3)
        End Get
    End Property

    Public Function GetKey(o As Object) As Long
        Return CLng(Key.GetValue(o))
    End Function

    Public Function ColumnIndex(name As String) As Integer
        Return Array.FindIndex(Columns, Function(p) p.Name = name)
    End Function

    ''' <summary>The row's column values; arrays are copied so that the row owns them.</summary>
    Public Function Read(o As Object) As Object()
        Return Columns.Select(Function(p) Copy(p.GetValue(o))).ToArray()
    End Function

    Public Sub Write(o As Object, row As Object())
        For i = 0 To Columns.Length - 1
            Columns(i).SetValue(o, Copy(row(i)))
        Next
    End Sub

    Public Function Differs(o As Object, row As Object()) As Boolean
        Dim now = Read(o)
        Return Enumerable.Range(0, now.Length).Any(Function(i) Not StructuralComparisons.StructuralEqualityComparer.Equals(now(i), row(i)))
    End Function

    Private Shared Function Copy(value As Object) As Object
        Dim values = TryCast(value, Array)
        Return If(values Is Nothing, value, values.Clone())
    End Function

End Class
