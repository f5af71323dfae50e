Namespace Reports.POCO
    ''' <summary>
    ''' An account's id and name, with its adjustment total.
    ''' </summary>
    Public Class RevenueAccountAdjustmentReportItem
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property AdjustmentTotal As Decimal
    End Class
End Namespace
