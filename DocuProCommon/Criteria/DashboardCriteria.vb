Namespace Criteria
    ''' <summary>Which widgets to offer: with FilterForSecurity and a UserId, only those the user may view.</summary>
    Public Class DashboardCriteria
        Public Property FilterForSecurity As Boolean
        Public Property UserId As Integer?
    End Class
End Namespace
