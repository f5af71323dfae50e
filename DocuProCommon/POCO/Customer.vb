Imports DocuProCommon.Entities

Namespace POCO
    Public Class Customer
        Inherits CustomerEntity

        Public Property GroupIds As New List(Of Integer)
        ''' <summary>A new password, stored hashed on save; blank keeps the stored one.</summary>
        Public Property Password As String
    End Class
End Namespace
