''' <summary>
''' The stored row for one task set up for one company. Its keys FK_Company, FK_AutomatedTaskCatalog
''' and FK_AutomatedTaskScheduleType each point at a row that is filled into the related property of
''' that type when read, so company, catalog and schedule type come as objects here instead of the
''' flat name strings of the business-layer copy. The rest is run state and XML settings.
''' </summary>
Public Class AutomatedTaskPerCompany

    Public Property PK_AutomatedTaskPerCompany As Long
    Public Property FK_AutomatedTaskCatalog As Long
    Public Property FK_Company As Long
    Public Property FK_AutomatedTaskScheduleType As Long
    Public Property CreatedDate As Date
    Public Property LastRunDate As Date?
    Public Property IsRunning As Boolean
    Public Property NextRunDate As Date?
    Public Property StartInmediately As Boolean
    Public Property SettingsXml As String
    Public Property ScheduleDefinitionXml As String
    Public Property ScheduleDescription As String
    Public Property LastExecutionResult As String
    Public Property LastExecutionMessage As String
    Public Property NotificationSettingsXml As String
    Public Property Active As Boolean?
    Public Property LastExecutionWinServiceName As String
    Public Property LastExecutionComputerName As String
    Public Property TimeZoneDefinitionXml As String
    Public Property NextRunTimeZoneOffsets As String
    Public Property LastExecutionTimeZoneOffsets As String
    Public Property Company As Company
    Public Property AutomatedTaskCatalog As AutomatedTaskCatalog
    Public Property AutomatedTaskScheduleType As AutomatedTaskScheduleType

End Class
