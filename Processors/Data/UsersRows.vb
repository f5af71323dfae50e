Namespace Data
    ''' <summary>
    ''' DepartmentProcessor joins through these rows to filter departments by user, and deletes them
    ''' together with a department.
    ''' </summary>
    Public Class UserDepartment
        Public Property UserDepartmentId As Integer
        Public Property UserId As Integer
        Public Property DepartmentId As Integer
    End Class
End Namespace
