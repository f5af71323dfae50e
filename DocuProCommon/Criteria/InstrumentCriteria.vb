Namespace Criteria
    Public Class InstrumentCriteria
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String = String.Empty
    End Class
End Namespace
