Namespace Criteria
    Public Class WorkflowTaskCriteria
        Public Property WorkflowSchemaId As Integer?
    End Class
End Namespace
