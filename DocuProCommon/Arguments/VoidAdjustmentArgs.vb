Namespace Arguments
    ''' <summary>
    ''' Takes a receipt id, the acting user id and a free-text reason.
    ''' </summary>
    Public Class VoidAdjustmentArgs
        Public Property ReceiptId As Integer
        Public Property UserId As Integer
        Public Property Reason As String
    End Class
End Namespace
