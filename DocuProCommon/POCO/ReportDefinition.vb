Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>
    ''' A report definition's id and name, and which kind of report it is.
    ''' </summary>
    Public Class ReportDefinition
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property ReportType As ReportTypes
    End Class
End Namespace
