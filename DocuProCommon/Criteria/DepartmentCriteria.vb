Namespace Criteria
    Public Class DepartmentCriteria
        Public Property UserId As Integer?
        ''' <summary>
        ''' Not initialized, so it is Nothing until assigned; AdditionalFirstItemText, by contrast,
        ''' starts as an empty string.
        ''' </summary>
        Public Property DepartmentIDFilters As List(Of Integer)
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String = ""
    End Class
End Namespace
