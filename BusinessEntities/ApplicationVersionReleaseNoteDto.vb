''' <summary>
''' Carries one release note entry: a work item's number, link, name, type and description, its
''' created, modified and completed dates, the note text, and the people and severity recorded with
''' it. Version is a plain string, not a key.
''' </summary>
Public Class ApplicationVersionReleaseNoteDto

    Public Property PK_ApplicationVersionReleaseNote As Long
    Public Property WorkItemID As Integer
    Public Property URL As String
    Public Property Name As String
    Public Property Description As String
    Public Property Type As String
    Public Property CreatedDate As Date
    Public Property LastModifiedDate As Date
    Public Property CompletedDate As Date
    Public Property ReleaseNote As String
    Public Property AssignedTo As String
    Public Property Severity As String
    Public Property ReportedBy As String
    Public Property QAAssigned As String
    Public Property Version As String

End Class
