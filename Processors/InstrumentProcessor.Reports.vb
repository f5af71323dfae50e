Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class InstrumentProcessor
    Public Function GetInstrumentGroupComboBoxItems(criteria As InstrumentGroupCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT instrument_group_id AS value, name AS display FROM instrument_groups ORDER BY name").ToList()
        End Using
    End Function
End Class
