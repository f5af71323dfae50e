Namespace POCO
    ''' <summary>
    ''' A user and their roles as value and display pairs; Roles is Nothing until assigned.
    ''' </summary>
    Public Class UserWithRoles
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property FullName As String
        Public Property Roles As List(Of Lookups.StandardComboBoxItem)
    End Class
End Namespace
