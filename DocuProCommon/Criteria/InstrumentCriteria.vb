Namespace Criteria
    ''' <summary>Which instruments a list holds, and whether an additional item (value 0) leads it.</summary>
    Public Class InstrumentCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String = String.Empty
    End Class
End Namespace
