Namespace Criteria
    ''' <summary>Receipt transactions dated from StartDate up to EndDate, optionally of one user or cash drawer.</summary>
    Public Class TransactionCriteria
        Public Property StartDate As DateTime?
        Public Property EndDate As DateTime?
        Public Property UserId As Integer?
    End Class
End Namespace
