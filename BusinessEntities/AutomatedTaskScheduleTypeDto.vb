''' <summary>
''' Names one schedule type and the class and assembly names recorded for it.
''' </summary>
Public Class AutomatedTaskScheduleTypeDto

    Public Property PK_AutomatedTaskScheduleType As Long
    Public Property ScheduleTypeName As String
    Public Property ClassName As String
    Public Property AssemblyName As String

End Class
