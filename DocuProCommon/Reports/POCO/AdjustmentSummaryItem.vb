Namespace Reports.POCO
    ''' <summary>
    ''' One account's adjustment total and the number of adjustments counted.
    ''' </summary>
    Public Class AdjustmentSummaryItem
        Public Property AccountName As String
        Public Property Amount As Decimal
        Public Property AdjustmentCount As Integer
    End Class
End Namespace
