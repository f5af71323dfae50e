Namespace POCO
    ''' <summary>
    ''' Whether someone else holds an item: another user, or the same user at another workstation or
    ''' in another application. When so, the holder is described.
    ''' </summary>
    Public Class CheckoutResponse
        Public Property IsCheckedOut As Boolean
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property Workstation As String
        Public Property ApplicationId As String
        Public Property CheckOutDate As DateTime?
    End Class
End Namespace
