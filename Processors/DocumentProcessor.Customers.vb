Imports DocuProCommon.POCO.Lookups

Partial Public Class DocumentProcessor
#Region " Sources "
    Public Function GetSourcesForSelection(includeBlankFirstItem As Boolean) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' Sorted by name in the database. The blank item, with value 0, is inserted afterwards
            ' so it stays first.
            Dim items = context.Sources.OrderBy(Function(s) s.Name).Select(Function(s) New StandardComboBoxItem(s.SourceId, s.Name)).ToList()
            If includeBlankFirstItem Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function
#End Region
End Class
