''' <summary>
''' Converts a stored application row into its business DTO by copying the key, and returns Nothing
''' when given Nothing.
''' </summary>
Public Class ApplicationRepository

    Public Shared Function GetDto(oaObj As DataAccess.Application) As BusinessEntities.ApplicationDto
        If oaObj Is Nothing Then
            Return Nothing
        End If

        Dim dtObj As New BusinessEntities.ApplicationDto()
        dtObj.PK_Application = oaObj.PK_Application
        Return dtObj
    End Function

End Class
