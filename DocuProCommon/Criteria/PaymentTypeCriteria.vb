Namespace Criteria
    Public Class PaymentTypeCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeInitialEntry As Boolean
        ''' <summary>
        ''' Starts as an empty string; the three Boolean flags around it all default to False.
        ''' </summary>
        Public Property InitialEntryText As String = ""
        Public Property OnlyIncludeFlaggedAsRefund As Boolean
    End Class
End Namespace
