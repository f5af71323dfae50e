Namespace Reports.Criteria
    ''' <summary>
    ''' Filters for the fee and reception report: an optional date range, customer and department,
    ''' plus flags choosing which sections and which parties it shows.
    ''' </summary>
    Public Class FeeAndReceptionReportCriteria(Of T)
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property CustomerId As Integer?
        Public Property DepartmentId As Integer?
        Public Property ShowAccountBreakdown As Boolean
        Public Property ShowAddresses As Boolean
        Public Property ShowAllParties As Boolean
        Public Property ShowLegals As Boolean
        Public Property ShowRelatedDocuments As Boolean
        Public Property OnlyPrimary As Boolean
        Public Property ExcludePrimary As Boolean
        Public Property TransposeFirstAndLastName As Boolean
        ''' <summary>
        ''' Defaults to a comma, the separator placed between names when TransposeFirstAndLastName
        ''' is set, as in "SMITH, JOHN A".
        ''' </summary>
        Public Property TranspositionDeliminateCharachter As String = ","
    End Class
End Namespace
