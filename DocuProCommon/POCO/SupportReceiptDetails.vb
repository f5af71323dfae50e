Imports DocuProCommon.Entities

Namespace POCO
    ''' <summary>
    ''' Groups receipt grid rows with their transaction and item entities; all three lists are
    ''' Nothing until assigned.
    ''' </summary>
    Public Class SupportReceiptDetails
        Public Property ReceiptDetails As List(Of SupportReceiptDetailsGridItem)
        Public Property Transactions As List(Of ReceiptTransactionEntity)
        Public Property ReceiptDetailItems As List(Of ReceiptItemEntity)
    End Class
End Namespace
