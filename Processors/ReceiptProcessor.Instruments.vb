Imports Microsoft.EntityFrameworkCore
Imports DocuProCommon.POCO.Lookups

Partial Public Class ReceiptProcessor
    Public Function GetCustomFieldGroupsForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT custom_field_group_id AS value, name AS display FROM custom_field_groups ORDER BY name").ToList()
            If includeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(additionalItemText, "")))
            Return items
        End Using
    End Function

    Public Function GetFeeStructuresForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT fee_structure_id AS value, name AS display FROM fee_structures ORDER BY name").ToList()
            If includeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(additionalItemText, "")))
            Return items
        End Using
    End Function
End Class
