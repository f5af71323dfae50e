Namespace Criteria
    Public Class ERejectionReasonCriteria
        ''' <summary>
        ''' Defaults to False, as Boolean properties do when not set.
        ''' </summary>
        Public Property IncludeInactive As Boolean
    End Class
End Namespace
