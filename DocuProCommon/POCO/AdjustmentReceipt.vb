Namespace POCO
    ''' <summary>
    ''' An adjustment receipt, linked to the receipt it adjusts through OriginalReceiptId and
    ''' OriginalReceiptNumber.
    ''' </summary>
    Public Class AdjustmentReceipt
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        Public Property OriginalReceiptId As Integer
        Public Property OriginalReceiptNumber As String
        Public Property ReceiptAdjustmentTypeId As Integer
        ''' <summary>
        ''' PaymentTypeId, CashDrawerId and ReceiptDate are nullable, so each can be left unset;
        ''' Amount is a Decimal, which keeps money values exact.
        ''' </summary>
        Public Property PaymentTypeId As Integer?
        Public Property CashDrawerId As Integer?
        Public Property Amount As Decimal
        Public Property Reference As String
        Public Property ReceiptDate As DateTime?
        Public Property IsVoid As Boolean
    End Class
End Namespace
