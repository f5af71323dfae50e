Namespace Enums
    Public Enum WorkflowTaskTypes
        ''' <summary>
        ''' None is 0, and WorkflowSchemaEntity defaults to it until a type is set.
        ''' </summary>
        None
        DocumentRecording
        eRecording
    End Enum
End Namespace
