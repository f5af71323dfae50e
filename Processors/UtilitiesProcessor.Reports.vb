Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class UtilitiesProcessor
    Public Function GetClassComboBoxItems() As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' Groups by name so each non-empty class name appears once, carrying its lowest id;
            ' the value and display aliases name the mapped columns.
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT min(document_class_id) AS value, name AS display FROM document_classes WHERE name <> '' GROUP BY name ORDER BY name").ToList()
        End Using
    End Function
End Class
