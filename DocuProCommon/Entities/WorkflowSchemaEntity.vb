Imports DocuProCommon.Enums

Namespace Entities
    Public Class WorkflowSchemaEntity
        Public Property WorkflowSchemaId As Integer
        Public Property Name As String
        ''' <summary>
        ''' This defaults to WorkflowTaskTypes.None, the enum's zero member, until it is set.
        ''' </summary>
        Public Property WorkflowTaskType As WorkflowTaskTypes
    End Class
End Namespace
