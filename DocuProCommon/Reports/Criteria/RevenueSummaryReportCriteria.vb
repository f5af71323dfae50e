Namespace Reports.Criteria
    ''' <summary>
    ''' Both dates are required; the flags choose whether page and instrument counts are shown.
    ''' </summary>
    Public Class RevenueSummaryReportCriteria(Of T)
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property ShowNumberOfPages As Boolean
        Public Property ShowNumberOfInstruments As Boolean
    End Class
End Namespace
