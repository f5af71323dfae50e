Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups

' The member of the instruments processor that the users and departments area calls.
Partial Public Class InstrumentProcessor
    ' Active instruments by name, with the leading item asked for.
    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.Instruments.Where(Function(i) i.Active).OrderBy(Function(i) i.Name).
                Select(Function(i) New StandardComboBoxItem With {.Value = i.InstrumentId, .Display = i.Name}).ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, criteria.AdditionalFirstItemText))
            Return items
        End Using
    End Function
End Class
