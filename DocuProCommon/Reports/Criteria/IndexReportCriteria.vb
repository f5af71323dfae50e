Imports DocuProCommon.Enums

Namespace Reports.Criteria
    ''' <summary>
    ''' Optional date range, party type and name filters for the index report.
    ''' </summary>
    Public Class IndexReportCriteria
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property PartyType As PartyTypes?
        Public Property Name As String
    End Class
End Namespace
