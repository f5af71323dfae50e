Namespace POCO
    Public Class ReceiptAdjustmentType
        Public Property ReceiptAdjustmentTypeId As Integer
        Public Property Name As String
        Public Property AccountId As Integer?
        Public Property PaymentTypeId As Integer?
        ''' <summary>
        ''' Starts True, so a new type is active; AccountId and PaymentTypeId are nullable and may
        ''' be Nothing.
        ''' </summary>
        Public Property IsActive As Boolean = True
    End Class
End Namespace
