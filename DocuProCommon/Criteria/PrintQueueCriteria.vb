Namespace Criteria
    ''' <summary>Selects print queues; a filter left Nothing selects all.</summary>
    Public Class PrintQueueCriteria
        Public Property UserId As Integer?
        Public Property Workstation As String
        Public Property IsOpen As Boolean?
        Public Property IsPublic As Boolean?
    End Class
End Namespace
