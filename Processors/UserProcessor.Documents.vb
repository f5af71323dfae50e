Imports Microsoft.EntityFrameworkCore

Partial Public Class UserProcessor
    ''' <summary>The ids of the departments that the user belongs to.</summary>
    Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of Integer)($"SELECT department_id AS ""Value"" FROM user_departments WHERE user_id = {userId} ORDER BY department_id").ToList()
        End Using
    End Function
End Class
