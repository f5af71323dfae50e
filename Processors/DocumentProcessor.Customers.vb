Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class DocumentProcessor
#Region " Sources "
    ''' <summary>The sources by name, with a blank first item when asked.</summary>
    Public Function GetSourcesForSelection(includeBlankFirstItem As Boolean) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT source_id AS value, coalesce(name, '') AS display FROM sources ORDER BY name").ToList()
            If includeBlankFirstItem Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function
#End Region
End Class
