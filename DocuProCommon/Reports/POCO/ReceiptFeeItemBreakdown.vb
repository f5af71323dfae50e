Namespace Reports.POCO
    ''' <summary>
    ''' The fees of a receipt summed by fee item, for the printed receipt.
    ''' </summary>
    Public Class ReceiptFeeItemBreakdown
        Public Property Description As String
        Public Property Count As Integer
        Public Property Amount As Decimal
    End Class
End Namespace
