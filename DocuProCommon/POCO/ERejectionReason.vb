Namespace POCO
    Public Class ERejectionReason
        Public Property ERejectionReasonId As Integer
        Public Property Reason As String
        ''' <summary>
        ''' This starts True, so a new reason is active until it is cleared.
        ''' </summary>
        Public Property Active As Boolean = True
    End Class
End Namespace
