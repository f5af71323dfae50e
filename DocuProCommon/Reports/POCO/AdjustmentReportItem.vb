Namespace Reports.POCO
    ''' <summary>
    ''' One adjustment row for the report; the transaction id is held as a string, and the
    ''' adjustment date may be Nothing.
    ''' </summary>
    Public Class AdjustmentReportItem
        Public Property AdjustmentTransactionId As String
        Public Property ReceiptNumber As String
        Public Property AccountName As String
        Public Property Amount As Decimal
        Public Property AdjustmentDate As Date?
        Public Property AffectsCash As Boolean
        Public Property Reason As String
    End Class
End Namespace
