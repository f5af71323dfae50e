Namespace Criteria
    ''' <summary>A queue: the documents waiting at one task.</summary>
    Public Class PendingWorkflowTasksCriteria
        Public Property WorkflowTaskId As Integer
    End Class
End Namespace
