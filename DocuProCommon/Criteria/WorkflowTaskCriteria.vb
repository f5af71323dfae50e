Namespace Criteria
    ''' <summary>
    ''' Declares no members, so every instance carries no values.
    ''' </summary>
    Public Class WorkflowTaskCriteria
    End Class
End Namespace
