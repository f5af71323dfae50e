Namespace Criteria
    Public Class DashboardCriteria
        Public Property FilterForSecurity As Boolean
        ''' <summary>
        ''' Nullable, so it may be left unset alongside FilterForSecurity.
        ''' </summary>
        Public Property UserId As Integer?
    End Class
End Namespace
