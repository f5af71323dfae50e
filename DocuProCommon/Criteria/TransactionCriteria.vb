Namespace Criteria
    Public Class TransactionCriteria
        ''' <summary>
        ''' All three filters are nullable and can each be left unset.
        ''' </summary>
        Public Property StartDate As DateTime?
        Public Property EndDate As DateTime?
        Public Property UserId As Integer?
    End Class
End Namespace
