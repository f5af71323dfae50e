Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class UtilitiesProcessor
    Public Function GetClassComboBoxItems() As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT class_id AS value, name AS display FROM classes ORDER BY name").ToList()
        End Using
    End Function
End Class
