Imports DocuProCommon.Enums

Namespace POCO
    Public Class InstrumentForm
        Public Property InstrumentFormId As Integer
        Public Property InstrumentId As Integer
        ''' <summary>
        ''' This is ReportTypes.None (0) until set; ReportDefinitionId is a plain Integer id.
        ''' </summary>
        Public Property ReportType As ReportTypes
        Public Property ReportDefinitionId As Integer
    End Class
End Namespace
