Namespace Reports.Criteria
    ''' <summary>Documents recorded from StartDate through EndDate (whole days).</summary>
    Public Class AutoIndexAuditReportCriteria
        Public Property StartDate As Date
        Public Property EndDate As Date
    End Class
End Namespace
