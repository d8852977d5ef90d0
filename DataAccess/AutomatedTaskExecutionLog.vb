''' <summary>
''' The stored row for one task log entry; FK_AutomatedTaskPerCompany is a plain key with no related
''' object, and task and company names are copied into the row as text.
''' </summary>
Public Class AutomatedTaskExecutionLog

    Public Property PK_AutomatedTaskExecutionLog As Long
    Public Property FK_AutomatedTaskPerCompany As Long
    Public Property EntryDate As Date
    Public Property TaskName As String
    Public Property CompanyName As String
    Public Property EntryType As String
    Public Property Title As String
    Public Property Message As String
    Public Property WinServiceName As String
    Public Property ComputerName As String

End Class
