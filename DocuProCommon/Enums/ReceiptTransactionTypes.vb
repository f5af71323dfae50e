Namespace Enums
    ''' <summary>
    ''' What a receipt transaction is: a payment by payment type into a cash drawer, or an amount posted to a revenue account.
    ''' </summary>
    Public Enum ReceiptTransactionTypes
        Payment = 1
        Revenue = 2
    End Enum
End Namespace
