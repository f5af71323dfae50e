Namespace Criteria
    Public Class BookTypeCriteria
        Public Property IncludeAdditionalItemFirst As Boolean
        ''' <summary>
        ''' No default, so it stays Nothing unless set, unlike the empty-string defaults in other
        ''' criteria.
        ''' </summary>
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace
