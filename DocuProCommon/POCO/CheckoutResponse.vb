Namespace POCO
    ' Whether someone else holds the item, and if so who, where and in which application.
    Public Class CheckoutResponse
        Public Property IsCheckedOut As Boolean
        Public Property UserName As String
        Public Property Workstation As String
        Public Property ApplicationId As String
    End Class
End Namespace
