Imports DocuProCommon.Enums

Namespace Entities
    ''' <summary>A payment (into a cash drawer) or a revenue posting (to an account); negative amounts give money back.</summary>
    Public Class ReceiptTransactionEntity
        Public Property ReceiptTransactionId As Integer
        Public Property ReceiptId As Integer
        Public Property TransactionType As ReceiptTransactionTypes
        Public Property PaymentTypeId As Integer?
        Public Property CashDrawerId As Integer?
        Public Property AccountId As Integer?
        Public Property FeeItemId As Integer?
        Public Property PoaId As Integer?
        Public Property Amount As Decimal
        Public Property Reference As String
        Public Property TransactionDate As DateTime
        Public Property UserId As Integer
        Public Property IsVoid As Boolean
    End Class
End Namespace
