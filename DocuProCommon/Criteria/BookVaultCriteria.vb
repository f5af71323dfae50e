Namespace Criteria
    Public Class BookVaultCriteria
        ''' <summary>
        ''' Non-nullable, so an unset value reads as zero.
        ''' </summary>
        Public Property BookVaultId As Integer
    End Class
End Namespace
