Namespace Criteria
    Public Class PrintQueueCriteria
        Public Property UserId As Integer?
        Public Property Workstation As String
        ''' <summary>
        ''' Nullable Boolean, so it can be True, False or left unset.
        ''' </summary>
        Public Property IsOpen As Boolean?
    End Class
End Namespace
