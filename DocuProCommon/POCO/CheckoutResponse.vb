Namespace POCO
    Public Class CheckoutResponse
        Public Property IsCheckedOut As Boolean
        ''' <summary>
        ''' UserName, Workstation and ApplicationId are Nothing unless they are set, even when
        ''' IsCheckedOut is True.
        ''' </summary>
        Public Property UserName As String
        Public Property Workstation As String
        Public Property ApplicationId As String
    End Class
End Namespace
