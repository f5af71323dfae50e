Namespace Enums
    Public Enum ReceiptTransactionTypes
        ''' <summary>
        ''' Explicit values start at 1, so an unset zero names no member.
        ''' </summary>
        Payment = 1
        Revenue = 2
    End Enum
End Namespace
