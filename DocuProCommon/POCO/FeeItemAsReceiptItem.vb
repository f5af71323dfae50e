Namespace POCO
    ''' <summary>
    ''' A fee item as charged on a receipt item, with its own id and a Decimal Amount.
    ''' </summary>
    Public Class FeeItemAsReceiptItem
        Public Property ReceiptItemFeeId As Integer
        Public Property ReceiptItemId As Integer
        Public Property FeeItemId As Integer
        Public Property Description As String
        Public Property Amount As Decimal
    End Class
End Namespace
