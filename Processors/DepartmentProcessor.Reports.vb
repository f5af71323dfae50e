Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

' Stand-in until the merge: the users area's DepartmentProcessor holds this member.
Partial Public Class DepartmentProcessor
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Dim userId = criteria.UserId
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT d.department_id AS value, d.name AS display FROM departments d
WHERE {userId}::integer IS NULL OR d.department_id IN (SELECT department_id FROM user_departments WHERE user_id = {userId}) ORDER BY d.name").ToList()
        End Using
    End Function
End Class
