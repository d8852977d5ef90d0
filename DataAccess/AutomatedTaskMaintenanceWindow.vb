''' <summary>
''' The stored row for one maintenance window, a start and end time with the reason and creator.
''' </summary>
Public Class AutomatedTaskMaintenanceWindow

    Public Property PK_AutomatedTaskMaintenanceWindow As Long
    Public Property CreatedDate As Date
    Public Property Reason As String
    Public Property CreatedBy As String
    Public Property StartingDateTime As Date
    Public Property EndingDateTime As Date

End Class
