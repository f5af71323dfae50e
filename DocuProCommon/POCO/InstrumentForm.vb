Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>The report definition an instrument type prints for a report type.</summary>
    Public Class InstrumentForm
        Public Property InstrumentFormId As Integer
        Public Property InstrumentId As Integer
        Public Property ReportType As ReportTypes
        Public Property ReportDefinitionId As Integer
    End Class
End Namespace
