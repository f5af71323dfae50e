Namespace Criteria
    Public Class UserCriteria
        ''' <summary>
        ''' Both flags default to False when not set.
        ''' </summary>
        Public Property OnlyTrackingPrintsUsers As Boolean
        Public Property IncludeAllUserEntry As Boolean
    End Class
End Namespace
