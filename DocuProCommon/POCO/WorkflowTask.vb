Namespace POCO
    ''' <summary>
    ''' A named task in a workflow schema, with its Sequence number.
    ''' </summary>
    Public Class WorkflowTask
        Public Property WorkflowTaskId As Integer
        Public Property WorkflowSchemaId As Integer
        Public Property Name As String
        Public Property Sequence As Integer
    End Class
End Namespace
