Namespace Reports.POCO
    ''' <summary>
    ''' An amount per account; the page and instrument counts are nullable, so they may be left
    ''' unset.
    ''' </summary>
    Public Class RevenueSummaryReportItem
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property Amount As Decimal
        Public Property NumberOfPages As Integer?
        Public Property NumberOfInstruments As Integer?
    End Class
End Namespace
