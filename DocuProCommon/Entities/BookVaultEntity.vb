Namespace Entities
    ''' <summary>
    ''' A named vault of the book vault tree. Vaults nest through ParentId (Nothing at the top) and
    ''' hold images; vaults and images share one id sequence.
    ''' </summary>
    Public Class BookVaultEntity
        Public Property BookVaultId As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property Removed As Boolean
        Public Property Restricted As Boolean
    End Class
End Namespace
