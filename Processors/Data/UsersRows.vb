' Rows of the users area that no service passes.
Namespace Data
    Public Class UserDepartment
        Public Property UserDepartmentId As Integer
        Public Property UserId As Integer
        Public Property DepartmentId As Integer
    End Class

    Public Class Checkout
        Public Property CheckoutId As Integer
        Public Property ItemId As Integer
        Public Property ItemType As Integer
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property ApplicationId As String
        Public Property CheckOutDate As DateTime
    End Class
End Namespace
