Namespace Reports.POCO
    ''' <summary>
    ''' A fee description with its count and total amount.
    ''' </summary>
    Public Class ReceiptFeeItemBreakdown
        Public Property Description As String
        Public Property Count As Integer
        Public Property Amount As Decimal
    End Class
End Namespace
