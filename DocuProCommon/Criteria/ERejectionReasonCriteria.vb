Namespace Criteria
    ''' <summary>Selects rejection reasons: the active ones, or all when IncludeInactive is set.</summary>
    Public Class ERejectionReasonCriteria
        Public Property IncludeInactive As Boolean
    End Class
End Namespace
