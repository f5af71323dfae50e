Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class InstrumentProcessor
    Public Function GetInstrumentGroupComboBoxItems(criteria As InstrumentGroupCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT instrument_group_id AS value, name AS display FROM instrument_groups ORDER BY name").ToList()
            If criteria.IncludeBlankEntry Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function
End Class
