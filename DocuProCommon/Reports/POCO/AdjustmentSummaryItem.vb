Namespace Reports.POCO
    ''' <summary>The adjustments of one account, totalled.</summary>
    Public Class AdjustmentSummaryItem
        Public Property AccountName As String
        Public Property Amount As Decimal
        Public Property AdjustmentCount As Integer
    End Class
End Namespace
