Namespace POCO
    Public Class PaymentType
        Public Property PaymentTypeId As Integer
        Public Property Name As String
        Public Property IsCash As Boolean
        Public Property IsReferenceRequired As Boolean
        Public Property IsRefund As Boolean
        ''' <summary>
        ''' Starts True, so a new payment type is active unless set otherwise; the other flags start
        ''' False.
        ''' </summary>
        Public Property IsActive As Boolean = True
    End Class
End Namespace
