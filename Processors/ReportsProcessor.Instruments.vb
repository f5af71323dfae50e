Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class ReportsProcessor
    Public Function GetReportDefinitionComboBoxItemsByReportType(reportType As ReportTypes) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT report_definition_id AS value, name AS display FROM report_definitions WHERE report_type = {CInt(reportType)} ORDER BY name").ToList()
        End Using
    End Function
End Class
