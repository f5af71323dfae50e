Namespace POCO
    ''' <summary>The task a document waits at, since when.</summary>
    Public Class DocumentWorkflowState
        Public Property DocumentId As Integer
        Public Property WorkflowTaskId As Integer
        Public Property EnteredOn As DateTime
    End Class
End Namespace
