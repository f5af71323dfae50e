Namespace Criteria
    Public Class UserCriteria
        Public Property OnlyTrackingPrintsUsers As Boolean
        Public Property IncludeAllUserEntry As Boolean
        Public Property AllUserEntryText As String = "All Users"
    End Class
End Namespace
