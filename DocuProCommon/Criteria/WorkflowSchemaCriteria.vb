Imports DocuProCommon.Enums

Namespace Criteria
    Public Class WorkflowSchemaCriteria
        ''' <summary>Only schemas of this task type; none is every schema.</summary>
        Public Property WorkflowTaskTypeFilter As WorkflowTaskTypes?
        Public Property AddBlankItem As Boolean
    End Class
End Namespace
