Namespace Criteria
    Public Class WorkflowTaskCriteria
        Public Property WorkflowSchemaId As Integer?
        ''' <summary>Only the tasks this user has access to.</summary>
        Public Property UserId As Integer?
    End Class
End Namespace
