Namespace POCO
    ''' <summary>
    ''' Where a document stands in the workflow: the task it waits at, since when.
    ''' </summary>
    Public Class DocumentWorkflowState
        Public Property DocumentId As Integer
        Public Property WorkflowTaskId As Integer
        Public Property EnteredOn As DateTime
        ''' <summary>Filled for display.</summary>
        Public Property TaskName As String
    End Class
End Namespace
