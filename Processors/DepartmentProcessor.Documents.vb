Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class DepartmentProcessor
    ''' <summary>The departments (only those of the id filter, when given), by name, with the leading item asked for.</summary>
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Dim filter As Integer() = If(criteria.DepartmentIDFilters?.ToArray(), Array.Empty(Of Integer)())
        Dim useFilter As Boolean = criteria.DepartmentIDFilters IsNot Nothing
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT department_id AS value, name AS display FROM departments WHERE NOT {useFilter} OR department_id = ANY({filter}) ORDER BY name").ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function
End Class
