Namespace Entities
    Public Class BookVaultImageEntity
        Public Property BookVaultId As Integer
        ''' <summary>
        ''' Not nullable, unlike BookVaultEntity.ParentId, so an unset parent reads as zero.
        ''' </summary>
        Public Property ParentId As Integer
        Public Property Name As String
        Public Property FileName As String
        ''' <summary>
        ''' A plain Integer with no default, so it is zero until set.
        ''' </summary>
        Public Property PageNumber As Integer
        Public Property Removed As Boolean
        Public Property Restricted As Boolean
    End Class
End Namespace
