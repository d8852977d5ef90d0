''' <summary>
''' Holds just whether a company's task is running and when it last ran; LastRunDate may be empty.
''' </summary>
Public Class AutomatedTaskPerCompanyStatus

    Public Property IsRunning As Boolean
    Public Property LastRunDate As Date?

End Class
