Namespace Reports.Criteria
    ''' <summary>
    ''' Each criterion is nullable, so any of them may be left unset.
    ''' </summary>
    Public Class AdjustmentReportCriteria
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property UserId As Integer?
    End Class
End Namespace
