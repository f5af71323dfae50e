Namespace Criteria
    ''' <summary>
    ''' Which departments a selection list holds: those of one user, those of the ids given, or all;
    ''' and whether an additional item (value 0) leads it.
    ''' </summary>
    Public Class DepartmentCriteria
        Public Property UserId As Integer?
        Public Property DepartmentIDFilters As List(Of Integer)
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String = String.Empty
    End Class
End Namespace
