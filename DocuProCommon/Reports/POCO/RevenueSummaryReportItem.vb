Namespace Reports.POCO
    Public Class RevenueSummaryReportItem
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property Amount As Decimal
        ''' <summary>Pages of the documents paid into the account; only when the criteria ask.</summary>
        Public Property NumberOfPages As Integer?
        Public Property NumberOfInstruments As Integer?
    End Class
End Namespace
