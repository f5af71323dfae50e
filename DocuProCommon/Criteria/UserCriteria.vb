Namespace Criteria
    ''' <summary>Which users a selection list holds, and whether an "all users" entry leads it.</summary>
    Public Class UserCriteria
        Public Property OnlyTrackingPrintsUsers As Boolean
        Public Property IncludeAllUserEntry As Boolean
        Public Property AllUserEntryText As String = "All Users"
    End Class
End Namespace
