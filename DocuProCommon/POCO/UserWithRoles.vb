Imports DocuProCommon.POCO.Lookups

Namespace POCO
    ''' <summary>A user and the roles given to them (value: role id, display: role name).</summary>
    Public Class UserWithRoles
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property FullName As String
        Public Property Roles As New List(Of StandardComboBoxItem)
    End Class
End Namespace
