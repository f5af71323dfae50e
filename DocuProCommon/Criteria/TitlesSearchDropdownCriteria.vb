Namespace Criteria
    Public Class TitlesSearchDropdownCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeAdditionalItemFirst As Boolean
        ''' <summary>
        ''' No default, so it is Nothing unless set; the two flags default to False.
        ''' </summary>
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace
