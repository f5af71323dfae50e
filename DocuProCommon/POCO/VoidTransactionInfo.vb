Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>
    ''' One receipt transaction for voiding: its id, type, description, amount and a void flag.
    ''' </summary>
    Public Class VoidTransactionInfo
        Public Property ReceiptTransactionId As Integer
        Public Property TransactionType As ReceiptTransactionTypes
        Public Property Description As String
        Public Property Amount As Decimal
        Public Property IsVoid As Boolean
    End Class
End Namespace
