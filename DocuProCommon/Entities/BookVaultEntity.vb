Namespace Entities
    ''' <summary>A vault of the book vault; ParentId is Nothing at the top.</summary>
    Public Class BookVaultEntity
        Public Property BookVaultId As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property Removed As Boolean
        Public Property Restricted As Boolean
    End Class
End Namespace
