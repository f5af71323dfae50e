Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups

Partial Public Class ReportsProcessor
    Public Function GetReportDefinitionComboBoxItemsByReportType(reportType As ReportTypes) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.ReportDefinitions.Where(Function(r) r.ReportType = reportType).OrderBy(Function(r) r.Name).
                Select(Function(r) New StandardComboBoxItem With {.Value = r.ReportDefinitionId, .Display = r.Name}).ToList()
        End Using
    End Function
End Class
