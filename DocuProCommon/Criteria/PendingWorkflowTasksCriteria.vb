Namespace Criteria
    Public Class PendingWorkflowTasksCriteria
        ''' <summary>
        ''' Non-nullable, so an unset value reads as zero.
        ''' </summary>
        Public Property WorkflowTaskId As Integer
    End Class
End Namespace
