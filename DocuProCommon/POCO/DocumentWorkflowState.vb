Namespace POCO
    Public Class DocumentWorkflowState
        Public Property DocumentId As Integer
        Public Property WorkflowTaskId As Integer
        ''' <summary>
        ''' EnteredOn is a non-nullable DateTime, so it is DateTime.MinValue when not set.
        ''' </summary>
        Public Property EnteredOn As DateTime
    End Class
End Namespace
