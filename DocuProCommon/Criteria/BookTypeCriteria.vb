Namespace Criteria
    Public Class BookTypeCriteria
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String
        Public Property OnlyAutoBooks As Boolean
    End Class
End Namespace
