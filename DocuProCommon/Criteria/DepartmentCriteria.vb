Namespace Criteria
    Public Class DepartmentCriteria
        ''' <summary>Only the departments this user belongs to, when set.</summary>
        Public Property UserId As Integer?
    End Class
End Namespace
