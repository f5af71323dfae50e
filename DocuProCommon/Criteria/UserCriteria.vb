Namespace Criteria
    Public Class UserCriteria
        Public Property OnlyTrackingPrintsUsers As Boolean
        ''' <summary>A leading "All Users" item with value 0.</summary>
        Public Property IncludeAllUserEntry As Boolean
    End Class
End Namespace
