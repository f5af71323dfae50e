Imports DocuProCommon.Enums

Namespace Entities
    Public Class ReceiptEntity
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As String
        ''' <summary>
        ''' Starts as ReceiptTypes.Standard unless set otherwise.
        ''' </summary>
        Public Property ReceiptType As ReceiptTypes = ReceiptTypes.Standard
        Public Property ReceiptDate As DateTime?
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property CustomerId As Integer?
        ''' <summary>
        ''' PoaId, OriginalReceiptId and ReceiptAdjustmentTypeId are nullable and can be left unset.
        ''' </summary>
        Public Property PoaId As Integer?
        Public Property OriginalReceiptId As Integer?
        Public Property ReceiptAdjustmentTypeId As Integer?
        ''' <summary>
        ''' A Decimal that this class does not derive from Items or Transactions.
        ''' </summary>
        Public Property Total As Decimal
        Public Property IsVoid As Boolean
        ''' <summary>
        ''' Both lists start empty with each receipt, so neither is Nothing on a new instance.
        ''' </summary>
        Public Property Items As New List(Of ReceiptItemEntity)
        Public Property Transactions As New List(Of ReceiptTransactionEntity)
    End Class
End Namespace
