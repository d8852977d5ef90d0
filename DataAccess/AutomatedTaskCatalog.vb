''' <summary>
''' The stored catalog row for one kind of automated task, with its name and the class and assembly
''' names for the task and its settings.
''' </summary>
Public Class AutomatedTaskCatalog

    Public Property PK_AutomatedTaskCatalog As Long
    Public Property TaskName As String
    Public Property ClassName As String
    Public Property AssemblyName As String
    Public Property SettingClassName As String
    Public Property SettingAssemblyName As String
    Public Property CreatedDate As Date
    Public Property Active As Boolean

End Class
