Namespace Criteria
    ''' <summary>Selects the vault whose images a job works on.</summary>
    Public Class BookVaultCriteria
        Public Property BookVaultId As Integer
    End Class
End Namespace
