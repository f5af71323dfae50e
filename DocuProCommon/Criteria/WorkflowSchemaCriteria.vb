Imports DocuProCommon.Enums

Namespace Criteria
    Public Class WorkflowSchemaCriteria
        ''' <summary>
        ''' Nullable enum, so the task type filter can be left unset.
        ''' </summary>
        Public Property WorkflowTaskTypeFilter As WorkflowTaskTypes?
        Public Property AddBlankItem As Boolean
    End Class
End Namespace
