Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Linq.Expressions
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.DataAccess

Public Class BackDoorRepository
   Implements IRepository (OF BackDoor, BackDoorDto)

''' <summary>
''' Holds the model that the Context property creates on first use and reuses, so every query and
''' change made through one repository instance goes through the same model, and Dispose releases
''' it.
''' </summary>
Private context_ As ContextManagerModel
''' <summary>
''' Kept only so that Context can build the model when it is first needed; the constructor does not
''' open anything.
''' </summary>
Private _ConnectionString As String


    Public Sub New (ByVal ConnectionString As String)
      _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Creates the model on the first read and returns the same one on every later read.
    ''' </summary>
    Protected ReadOnly Property Context() As ContextManagerModel
        Get
            If context_ Is Nothing Then
                context_ = New ContextManagerModel(_ConnectionString)
            End If
            Return context_
        End Get
    End Property

    ''' <summary>
    ''' A Nothing predicate becomes an always-true one, so the call then returns the first row
    ''' GetAll yields; with no match, GetDto turns the Nothing result into Nothing.
    ''' </summary>
    Public Function FindSingle (ByVal expression As Expression (OF Func (OF BackDoor, Boolean))) As BackDoorDto Implements IRepository(OF BackDoor, BackDoorDto).FindSingle
        If expression Is Nothing Then
            expression = Function (x) True
        End If
        Dim oaObj = Context.GetAll (OF BackDoor)().Where (expression).FirstOrDefault()
        Return GetDto (oaObj)
    End Function


    ''' <summary>
    ''' Uses the same Nothing-to-always-true rule; GetDtos enumerates the filtered query and
    ''' converts each match.
    ''' </summary>
    Public Function Find (ByVal expression As Expression (OF Func (OF BackDoor, Boolean))) As IList (OF BackDoorDto) Implements IRepository(OF BackDoor, BackDoorDto).Find

        If expression Is Nothing Then
            expression = Function (x) True
        End If

        Dim oaObjects = Context.GetAll (OF BackDoor)().Where (expression)
        Return GetDtos (oaObjects)
    End Function
    Public Sub SetReadOnly
        Try
        Catch ex As Exception
        End Try
    End Sub
     ''' <summary>
     ''' Returns entities rather than DTOs, capped by Take; with 25 matches and records = 10, ten
     ''' come back.
     ''' </summary>
     Public Function FindCustom (ByVal expression As Expression (OF Func (OF BackDoor, Boolean)), ByVal records As Long) As IList (OF BackDoor) Implements IRepository(OF BackDoor, BackDoorDto).FindCustom
        If expression Is Nothing Then
            expression = Function (x) True
        End If
        Dim oaObjects = Context.GetAll (OF BackDoor)().Where (expression).Take (records)
        Return oaObjects.ToList()
    End Function

    ''' <summary>
    ''' Shared, so callers holding another model can reuse it. The key is copied from the DTO as
    ''' well, and the new entity is only added to the given model, not saved; a Nothing DTO adds
    ''' nothing.
    ''' </summary>
    Friend Shared Function CreateInternal (ByVal dtObj As BackDoorDto, ByVal context As ContextManagerModel) As BackDoor
        If dtObj Is Nothing Then
            Return Nothing
        End If
        Dim newOaObj As New BackDoor() With {
            .PK_BackDoor = dtObj.PK_BackDoor,
            .UserName = dtObj.UserName,
            .Password = dtObj.Password
        }
        context.Add (newOaObj)
        Return newOaObj
    End Function

    ''' <summary>
    ''' Nothing is saved here; SaveChanges must follow.
    ''' </summary>
    Public Function Create (ByVal dtObj As BackDoorDto) As BackDoor Implements IRepository(OF BackDoor, BackDoorDto).Create
        Return CreateInternal (dtObj, Context)
    End Function

    ''' <summary>
    ''' Adds every item first and saves once at the end. If an add or the save throws, ClearChanges
    ''' runs on the model before the exception is rethrown. A Nothing entry makes Create return
    ''' Nothing, which appears as Nothing in the returned list.
    ''' </summary>
    Public Function CreateMany (ByVal entities As IList (OF BackDoorDto)) As IList(OF BackDoorDto) Implements IRepository(OF BackDoor, BackDoorDto).CreateMany
     Dim result As IList (OF BackDoor) = New List (OF BackDoor)()
     Try
            For Each item In entities
                Dim newObj = Me.Create (item)
                result.Add (newObj)
            Next
            Context.SaveChanges()
        Catch ex As Exception
            Context.ClearChanges()
            Throw ex
     End Try
     Return GetDtos (result.AsQueryable())

    End Function

    ''' <summary>
    ''' Finds the row by key and overwrites both UserName and Password even when they are equal. The
    ''' key itself is never changed. Returns Nothing for a Nothing DTO or an unknown key, and saves
    ''' nothing.
    ''' </summary>
    Friend Shared Function UpdateInternal (ByVal dtObj As BackDoorDto, ByVal context As ContextManagerModel) As BackDoor
        If dtObj Is Nothing Then
            Return Nothing
        End If
        Dim oaObj = context.GetAll (OF BackDoor)().Where(Function (t) t.PK_BackDoor = dtObj.PK_BackDoor).Select (Function (t) t).FirstOrDefault()
        If oaObj Is Nothing Then
            Return Nothing
        End If
        oaObj.UserName = dtObj.UserName
        oaObj.Password = dtObj.Password
        Return oaObj
    End Function

    ''' <summary>
    ''' Like UpdateInternal, but assigns a field only when its value differs. If only Password
    ''' changed, UserName is left untouched.
    ''' </summary>
    Friend Shared Function UpdateInternalDiff (ByVal dtObj As BackDoorDto, ByVal context As ContextManagerModel) As BackDoor
        If dtObj Is Nothing Then
            Return Nothing
        End If
        Dim oaObj = context.GetAll (OF BackDoor)().Where(Function (t) t.PK_BackDoor = dtObj.PK_BackDoor).Select (Function (t) t).FirstOrDefault()
        If oaObj Is Nothing Then
            Return Nothing
        End If

        If oaObj.UserName <> dtObj.UserName Then
            oaObj.UserName = dtObj.UserName
        End If

        If oaObj.Password <> dtObj.Password Then
            oaObj.Password = dtObj.Password
        End If

        Return oaObj
    End Function

    ''' <summary>
    ''' Changes stay pending until SaveChanges.
    ''' </summary>
    Public Function Update (ByVal dtObj As BackDoorDto) As BackDoor Implements IRepository(OF BackDoor, BackDoorDto).Update

    Return UpdateInternal (dtObj, Context)
    End Function

    Public Function UpdateDiff (ByVal dtObj As BackDoorDto) As BackDoor Implements IRepository(OF BackDoor, BackDoorDto).UpdateDiff
    Return UpdateInternalDiff (dtObj, Context)
    End Function

    ''' <summary>
    ''' A Nothing DTO or a key with no row is ignored silently. The removal is only pending until
    ''' SaveChanges.
    ''' </summary>
    Public Sub Delete (ByVal dtObj As BackDoorDto) Implements IRepository(OF BackDoor, BackDoorDto).Delete
        If dtObj Is Nothing Then
            Return
        End If
        Dim oaObj = Context.GetAll (OF BackDoor)().Where(Function (t) t.PK_BackDoor = dtObj.PK_BackDoor).Select (Function (t) t).FirstOrDefault()
        If oaObj IsNot Nothing Then
            Context.Delete (oaObj)
        End If
    End Sub

    ''' <summary>
    ''' Commits what earlier Create, Update, UpdateDiff and Delete calls left pending on the shared
    ''' model.
    ''' </summary>
    Public Sub SaveChanges() Implements IRepository(OF BackDoor, BackDoorDto).SaveChanges
        Context.SaveChanges()
    End Sub

    ''' <summary>
    ''' Copies the three fields one to one, Password included; Nothing maps to Nothing.
    ''' </summary>
    Public Shared Function GetDto (ByVal oaObj As BackDoor) As BackDoorDto
        If oaObj Is Nothing Then
            Return Nothing
        End If
        Dim dtObj = New BackDoorDto() With {
            .PK_BackDoor = oaObj.PK_BackDoor,
            .UserName = oaObj.UserName,
            .Password = oaObj.Password
        }
        Return dtObj
    End Function

    ''' <summary>
    ''' Enumerating here runs a deferred query.
    ''' </summary>
    Public Shared Function GetDtos (ByVal oaObjects As IQueryable (OF BackDoor)) As IList (OF BackDoorDto)
        Dim result As IList (OF BackDoorDto) = New List (OF BackDoorDto)()
        For Each item In oaObjects
            result.Add (GetDto (item))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Disposes only a model that was actually created, and swallows any exception from that
    ''' disposal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Try
        If (context_ IsNot Nothing)  Then    context_.Dispose()
      Catch ex as exception
      End Try
    End Sub
	
#Region "Busqueda de Objetos"
    ''' <summary>
    ''' Starts from an always-true predicate and ANDs one clause per recognised parameter. Only
    ''' MemberName "Name" is handled, and it maps to UserName. Other names, and search types other
    ''' than Equal or Contains, add no clause. For example, Name Equal "a" plus Name Contains "b"
    ''' yields UserName = "a" AND UserName contains "b". Records then caps the result through
    ''' FindCustom.
    ''' </summary>
    Public Function SearchBackDoor(ByVal expression As FindExpression) As List (OF BackDoorDto)

        Try
            Dim exp As Expression(Of Func(Of BackDoor, Boolean)) = PredicateBuilder.True(Of BackDoor)()
           
            For Each item In expression.SearchParameters
                'EL tipo tiene que corresponder el nombre de la propiedad de negocio
                Select Case item.MemberName
                    Case "Name"
                        If item.SearchType = SearchCriteria.SearchTypeConstant.Equal Then
                            exp = PredicateBuilder.And (exp, Function (c) c.UserName = item.Value)
                        ElseIf item.SearchType = SearchCriteria.SearchTypeConstant.Contains Then
                            exp = PredicateBuilder.And (exp, Function (c) c.UserName.Contains (item.Value))
                        End If
                End Select

            Next

            Dim result As List (OF BackDoor) = FindCustom (exp, expression.Records)


            Return GetDtos (result.AsQueryable())

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region
	
End Class
