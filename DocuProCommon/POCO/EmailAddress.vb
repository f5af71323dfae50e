Namespace POCO
    Public Class EmailAddress
        Public Property EmailAddressId As Integer
        ''' <summary>
        ''' UserId links the address to a user; nothing here checks the format of Address.
        ''' </summary>
        Public Property UserId As Integer
        Public Property Address As String
    End Class
End Namespace
