Namespace Criteria
    ''' <summary>
    ''' Selects the documents waiting in a queue: at one task, or anywhere in one schema.
    ''' </summary>
    Public Class PendingWorkflowTasksCriteria
        Public Property WorkflowTaskId As Integer?
        Public Property WorkflowSchemaId As Integer?
    End Class
End Namespace
