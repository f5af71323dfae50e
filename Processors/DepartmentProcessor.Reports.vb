Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class DepartmentProcessor
#Region " Selection "
    ''' <summary>The departments by name; with a UserId, only those the user belongs to.</summary>
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Dim userId As Integer? = criteria?.UserId
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"
                SELECT d.department_id AS value, coalesce(d.name, '') AS display FROM departments d
                WHERE {userId}::integer IS NULL OR EXISTS (SELECT 1 FROM user_departments ud WHERE ud.department_id = d.department_id AND ud.user_id = {userId})
                ORDER BY d.name").ToList()
        End Using
    End Function
#End Region
End Class
