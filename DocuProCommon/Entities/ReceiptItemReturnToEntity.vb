Namespace Entities
    ''' <summary>
    ''' Where the documents of a receipt item go back to.
    ''' </summary>
    Public Class ReceiptItemReturnToEntity
        Public Property ReceiptItemReturnToId As Integer
        Public Property ReceiptItemId As Integer
        Public Property ReturnMethodId As Integer?
        Public Property Name As String
        Public Property Address As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
    End Class
End Namespace
