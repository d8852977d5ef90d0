' Stand-in for Telerik OpenAccess and its database: the error that a failing read or save raises.
Public Class OpenAccessException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
