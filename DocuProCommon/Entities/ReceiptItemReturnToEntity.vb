Namespace Entities
    Public Class ReceiptItemReturnToEntity
        Public Property ReceiptItemReturnToId As Integer
        Public Property ReceiptItemId As Integer
        ''' <summary>
        ''' Nullable, so a return-to row may carry no method; Name and Address are free strings.
        ''' </summary>
        Public Property ReturnMethodId As Integer?
        Public Property Name As String
        Public Property Address As String
    End Class
End Namespace
