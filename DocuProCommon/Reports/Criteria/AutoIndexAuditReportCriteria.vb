Namespace Reports.Criteria
    ''' <summary>
    ''' Both dates are plain Date values, so neither can be left unset.
    ''' </summary>
    Public Class AutoIndexAuditReportCriteria
        Public Property StartDate As Date
        Public Property EndDate As Date
    End Class
End Namespace
