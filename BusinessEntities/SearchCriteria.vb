Public Class SearchCriteria

    ''' <summary>
    ''' Equal, Equals and EqualTo are one search, the exact match (1); Contains is 6.
    ''' </summary>
    Public Enum SearchTypeConstant
        Equal = 1
        [Equals] = 1
        EqualTo = 1
        StartWith = 5
        Contains = 6
        InList = 7
    End Enum

    Public Property MemberName As String
    Public Property SearchType As SearchTypeConstant
    Public Property Value As String

End Class
