Namespace Criteria
    Public Class MarriageEndReasonCriteria
        ''' <summary>
        ''' A nullable id beside a description string; either can be left unset.
        ''' </summary>
        Public Property EndReasonId As Integer?
        Public Property EndReasonDescription As String
    End Class
End Namespace
