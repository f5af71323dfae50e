Imports DocuProCommon.POCO

Namespace Entities
    Public Class ReceiptItemEntity
        Public Property ReceiptItemId As Integer
        Public Property ReceiptId As Integer
        ''' <summary>
        ''' The document, instrument and fee structure ids are all nullable, so an item can stand
        ''' without them.
        ''' </summary>
        Public Property DocumentId As Integer?
        Public Property InstrumentId As Integer?
        Public Property FeeStructureId As Integer?
        Public Property Description As String
        Public Property Amount As Decimal
        ''' <summary>
        ''' Both lists start empty; Fees holds POCO FeeItemAsReceiptItem objects, not entities.
        ''' </summary>
        Public Property Inputs As New List(Of ReceiptInputEntity)
        Public Property Fees As New List(Of FeeItemAsReceiptItem)
    End Class
End Namespace
