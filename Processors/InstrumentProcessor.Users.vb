Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups

' The member of the instruments processor that the users and departments area calls.
Partial Public Class InstrumentProcessor
#Region " Selection "
    ''' <summary>Instruments by name (active ones unless the criteria include the inactive), with the leading item asked for.</summary>
    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.Instruments.AsQueryable()
            If Not criteria.IncludeInactive Then query = query.Where(Function(i) i.Active)
            Dim items = query.OrderBy(Function(i) i.Name).Select(Function(i) New StandardComboBoxItem With {.Value = i.InstrumentId, .Display = i.Name}).ToList()
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function
#End Region
End Class
