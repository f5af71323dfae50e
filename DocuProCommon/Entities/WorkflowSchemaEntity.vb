Imports DocuProCommon.Enums

Namespace Entities
    ''' <summary>
    ''' A named sequence of workflow tasks, for document recording or for eRecording.
    ''' </summary>
    Public Class WorkflowSchemaEntity
        Public Property WorkflowSchemaId As Integer
        Public Property Name As String
        Public Property WorkflowTaskType As WorkflowTaskTypes
    End Class
End Namespace
